' Static helpers that translate between configuration text and the 1553 and display enums, and
' format values for display. The parsing functions lower-case their input before matching fixed
' keys, and the labelling functions turn enum or integer codes back into text. They share no
' state, so each method can be called on its own in any order.
Imports DorbeRen.M1553
Imports DorbeRen.Display
Imports DorbeRen.HW_DLLS
Imports System.Runtime.InteropServices
Public Class Helper

	''' <summary>
	''' Matching ignores case because the input is lower-cased before each comparison. A string that
	''' matches no key yields -1 cast to CONVERSION_TYPE, which GetConversionText then reports as
	''' "Unknown (-1)".
	''' </summary>
	Public Shared Function GetConversionType(ByVal Conversion As String) As CONVERSION_TYPE
		Dim TempConversion As String
		TempConversion = Conversion.ToLower()
		If TempConversion = "2's comp" Then
			Return CONVERSION_TYPE.CV_TWOSCOMP
		ElseIf TempConversion = "signed binary" Then
			Return CONVERSION_TYPE.CV_SIGNED_BIN
		ElseIf TempConversion = "unsigned binary" Then
			Return CONVERSION_TYPE.CV_UNSIGNED_BIN
		ElseIf TempConversion = "bcd (no sign)" Then
			Return CONVERSION_TYPE.CV_BCD_NO_SIGN
		ElseIf TempConversion = "bcd (ssm sign)" Then
			Return CONVERSION_TYPE.CV_BCD_SSM_SIGN
		ElseIf TempConversion = "discrete" Then
			Return CONVERSION_TYPE.CV_DISCRETE
		ElseIf TempConversion = "enum list" Then
			Return CONVERSION_TYPE.CV_ENUM
		ElseIf TempConversion = "hex" Then
			Return CONVERSION_TYPE.CV_HEX
		ElseIf TempConversion = "decimal" Then
			Return CONVERSION_TYPE.CV_DECIMAL
		ElseIf TempConversion = "raw binary" Then
			Return CONVERSION_TYPE.CV_BINARY
		ElseIf TempConversion = "lat sign" Then
			Return CONVERSION_TYPE.CV_LAT
		ElseIf TempConversion = "long sign" Then
			Return CONVERSION_TYPE.CV_LONG
		ElseIf TempConversion = "bit 18 = 0.05" Then
			Return CONVERSION_TYPE.CV_BIT18_0_05
		ElseIf TempConversion = "bit 14 = 0.5" Then
			Return CONVERSION_TYPE.CV_BIT14_0_5
		ElseIf TempConversion = "+100" Then
			Return CONVERSION_TYPE.CV_PLUS100
		ElseIf TempConversion = "date/flt leg" Then
			Return CONVERSION_TYPE.CV_DATE_FLT_LEG
		ElseIf TempConversion = "bcd time" Then
			Return CONVERSION_TYPE.CV_BCD_TIME
		ElseIf TempConversion = "bin time" Then
			Return CONVERSION_TYPE.CV_BIN_TIME
		ElseIf TempConversion = "date" Then
			Return CONVERSION_TYPE.CV_DATE
		End If
		Return CType(-1, CONVERSION_TYPE)
	End Function

	''' <summary>
	''' Takes an Integer so that unmapped codes, including the -1 from GetConversionType, reach Case
	''' Else. These labels are display text and do not all parse back: "Enumerated List" is not a
	''' key GetConversionType accepts, but "enum list" is.
	''' </summary>
	Public Shared Function GetConversionText(ByVal Type As Integer) As String
		Select Case Type
			Case CONVERSION_TYPE.CV_TWOSCOMP : Return "2's Complement"
			Case CONVERSION_TYPE.CV_SIGNED_BIN : Return "Signed Binary"
			Case CONVERSION_TYPE.CV_UNSIGNED_BIN : Return "Unsigned Binary"
			Case CONVERSION_TYPE.CV_BCD_NO_SIGN : Return "BCD (No Sign)"
			Case CONVERSION_TYPE.CV_BCD_SSM_SIGN : Return "BCD (SSM Sign)"
			Case CONVERSION_TYPE.CV_DISCRETE : Return "Discrete"
			Case CONVERSION_TYPE.CV_ENUM : Return "Enumerated List"
			Case CONVERSION_TYPE.CV_HEX : Return "Hex"
			Case CONVERSION_TYPE.CV_DECIMAL : Return "Decimal"
			Case CONVERSION_TYPE.CV_BINARY : Return "Binary"
			Case CONVERSION_TYPE.CV_LAT : Return "Latitude"
			Case CONVERSION_TYPE.CV_LONG : Return "Longitude"
			Case CONVERSION_TYPE.CV_BIT18_0_05 : Return "Bit 18 = 0.05"
			Case CONVERSION_TYPE.CV_BIT14_0_5 : Return "Bit 14 = 0.5"
			Case CONVERSION_TYPE.CV_PLUS100 : Return "+100"
			Case CONVERSION_TYPE.CV_DATE_FLT_LEG : Return "Date/Flight leg"
			Case CONVERSION_TYPE.CV_BCD_TIME : Return "BCD Time"
			Case CONVERSION_TYPE.CV_BIN_TIME : Return "Binary Time"
			Case CONVERSION_TYPE.CV_DATE : Return "Date"
			Case Else : Return "Unknown (" & Type & ")"
		End Select
	End Function

	''' <summary>
	''' The label is built from the enum member's own name, so renaming a MODE_CODES member changes
	''' the text shown.
	''' </summary>
	Public Shared Function GetModeCodeText(ByVal ModeCode As MODE_CODES) As String
		Return Replace(ModeCode.ToString, "_", " ")
	End Function

	''' <summary>
	''' Matching ignores case, as in GetConversionType, but a string matching none of the five names
	''' reaches End Function without a Return and yields the enum's default value.
	''' </summary>
	Public Shared Function GetControlType(ByVal ControlType As String) As Display.CONTROL_TYPE
		Dim Temp As String
		Temp = ControlType.ToLower
		If Temp = "label" Then
			Return DorbeRen.Display.CONTROL_TYPE.LABEL
		ElseIf Temp = "button" Then
			Return DorbeRen.Display.CONTROL_TYPE.BUTTON
		ElseIf Temp = "textbox" Then
			Return DorbeRen.Display.CONTROL_TYPE.TEXTBOX
		ElseIf Temp = "panel" Then
			Return DorbeRen.Display.CONTROL_TYPE.PANEL
		ElseIf Temp = "shape" Then
			Return DorbeRen.Display.CONTROL_TYPE.SHAPE
		End If
	End Function

	''' <summary>
	''' Splits the time by repeated integer division, carrying each remainder down. For example,
	''' 3723456 gives 3723 seconds and 456 ms, then 62 minutes and 3 seconds, then 1 hour and 2
	''' minutes, so the result is "01:02:03.456". Hours do not wrap at 24.
	''' </summary>
	Public Shared Function ConvertMilliseconds(ByVal Time As Long) As String
		Dim Hours, Minutes, Seconds, Milliseconds As Integer
		Seconds = Int(Time / 1000)
		Milliseconds = Time - Seconds * 1000
		Minutes = Int(Seconds / 60)
		Seconds = Seconds - Minutes * 60
		Hours = Int(Minutes / 60)
		Minutes = Minutes - Hours * 60
		Return Hours.ToString.PadLeft(2, "0"c) & ":" & Minutes.ToString.PadLeft(2, "0"c) & ":" & Seconds.ToString.PadLeft(2, "0"c) & "." & Milliseconds.ToString.PadLeft(3, "0"c)
	End Function

	Public Shared Function SetDebugFile(ByVal FileName As String)
		SOAR.WAF_Debug(FileName)
	End Function

	''' <summary>
	''' Maps codes 0 to 5 onto comparison operators; any other value gives an empty string.
	''' </summary>
	Public Shared Function GetComparitorString(ByVal Value As Integer) As String
		Select Case Value
			Case 0 : Return "="
			Case 1 : Return "!="
			Case 2 : Return ">="
			Case 3 : Return "<="
			Case 4 : Return ">"
			Case 5 : Return "<"
			Case Else : Return ""
		End Select
	End Function

End Class
