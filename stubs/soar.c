/* soar.dll stand-in (placeholder) */
