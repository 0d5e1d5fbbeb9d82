/* convert.dll replacement (placeholder) */
