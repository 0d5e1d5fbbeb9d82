Imports DorbeRen
Imports Cv = DorbeRen.Data.Convert

' Value conversion through Data.Convert / ConvertEx and Helper, with the convert.dll replacement.
<Collection("HW")>
Public Class ConvertTests

  ' Shared settings, as Device.vb and BaseDataItem.GetRange set them before each call.
  Private Sub SetShared(ByVal SignPos As Integer, ByVal MSBPos As Integer, ByVal Length As Integer, ByVal Weight As Double, ByVal Precision As Integer, ByVal EnumText As String)
    Cv.Sign_Pos = SignPos : Cv.MSB_Pos = MSBPos : Cv.Length = Length : Cv.MSB_Weight = Weight
    Cv.Precision = Precision : Cv.Positive = "" : Cv.Negative = "-" : Cv.Enum_Text = EnumText
  End Sub

  <Fact>
  Public Sub TwosComplementRoundTripRangeAndErrors()
    ' Sign bit 29, field bits 28..21, MSB 64 -> LSB 0.5. Label 310 and SSM 11 must stay.
    SetShared(29, 28, 8, 64, 1, "")
    Dim raw As UInt32 = &H600002C8UI
    Dim text As String = Nothing
    Assert.Equal(0, Cv.Encode(CONVERSION_TYPE.CV_TWOSCOMP, "-12.5", raw))
    Assert.Equal(&H7E7002C8UI, raw)
    Assert.Equal(0, Cv.Decode(CONVERSION_TYPE.CV_TWOSCOMP, text, CLng(raw)))
    Assert.Equal("-12.5", text)
    ' Out of range and unparsable text fail and leave the word alone; GetRange gives the bounds.
    Assert.NotEqual(0, Cv.Encode(CONVERSION_TYPE.CV_TWOSCOMP, "128", raw))
    Assert.NotEqual(0, Cv.Encode(CONVERSION_TYPE.CV_TWOSCOMP, "1,5", raw))
    Assert.Equal(&H7E7002C8UI, raw)
    Dim mn As String = Nothing, mx As String = Nothing
    Assert.Equal(0, Cv.GetRange(CONVERSION_TYPE.CV_TWOSCOMP, mn, mx))
    Assert.Equal("-128.0", mn) : Assert.Equal("127.5", mx)
    ' A field that does not fit the word is a bad definition.
    SetShared(0, 5, 8, 1, 0, "")
    Assert.NotEqual(0, Cv.Encode(CONVERSION_TYPE.CV_UNSIGNED_BIN, "1", raw))
    Assert.NotEqual(0, Cv.Decode(CONVERSION_TYPE.CV_UNSIGNED_BIN, text, 0L))
  End Sub

  <Fact>
  Public Sub BcdEnumHexThroughConvertEx()
    Dim c As New DorbeRen.Data.ConvertEx()
    Dim raw As UInt32 = 0, text As String = Nothing, mn As String = Nothing, mx As String = Nothing
    ' BCD bits 29..11 (top digit 3 bits), one decimal.
    c.MSB_Pos = 29 : c.Length = 19 : c.Precision = 1
    Assert.Equal(0, c.Encode(CONVERSION_TYPE.CV_BCD_NO_SIGN, "1234.5", raw))
    Assert.Equal(&H48D1400UI, raw)
    Assert.Equal(0, c.Decode(CONVERSION_TYPE.CV_BCD_NO_SIGN, text, CLng(raw)))
    Assert.Equal("1234.5", text)
    Assert.NotEqual(0, c.Encode(CONVERSION_TYPE.CV_BCD_NO_SIGN, "8000", raw))
    Assert.NotEqual(0, c.Decode(CONVERSION_TYPE.CV_BCD_NO_SIGN, text, CLng(&H2800)))   ' digit 10
    ' Enum, bits 12..11: the text must be exactly one of the list.
    c.MSB_Pos = 12 : c.Length = 2 : c.Precision = 0 : c.Enum_Text = "OFF;ON;FAIL" : raw = 0
    Assert.Equal(0, c.Encode(CONVERSION_TYPE.CV_ENUM, "FAIL", raw))
    Assert.Equal(&H800UI, raw)
    Assert.Equal(0, c.Decode(CONVERSION_TYPE.CV_ENUM, text, CLng(raw)))
    Assert.Equal("FAIL", text)
    Assert.NotEqual(0, c.Encode(CONVERSION_TYPE.CV_ENUM, "on", raw))
    Assert.NotEqual(0, c.Decode(CONVERSION_TYPE.CV_ENUM, text, CLng(&HC00)))           ' index 3
    Assert.Equal(0, c.GetRange(CONVERSION_TYPE.CV_ENUM, mn, mx))
    Assert.Equal("OFF", mn) : Assert.Equal("FAIL", mx)
    ' Hex, bits 16..7: upper case, no prefix.
    c.MSB_Pos = 16 : c.Length = 10 : c.Enum_Text = "" : raw = 0
    Assert.Equal(0, c.Encode(CONVERSION_TYPE.CV_HEX, "3fF", raw))
    Assert.Equal(&HFFC0UI, raw)
    Assert.Equal(0, c.Decode(CONVERSION_TYPE.CV_HEX, text, CLng(raw)))
    Assert.Equal("3FF", text)
    Assert.NotEqual(0, c.Encode(CONVERSION_TYPE.CV_HEX, "400", raw))
    Assert.NotEqual(0, c.Encode(CONVERSION_TYPE.CV_HEX, "0x1", raw))
  End Sub

  <Fact>
  Public Sub FixedFormatTypesRoundTrip()
    ' type, msb, length, text, decoded text, min, max
    Dim cases(,) As Object = { _
      {CONVERSION_TYPE.CV_BCD_SSM_SIGN, 29, 17, "-12345", "-12345", "-19999", "19999"}, _
      {CONVERSION_TYPE.CV_LAT, 28, 20, "S45", "S45.000000", "S90.000000", "N90.000000"}, _
      {CONVERSION_TYPE.CV_BIN_TIME, 28, 17, "13:45:07", "13:45:07", "00:00:00", "23:59:59"}, _
      {CONVERSION_TYPE.CV_DATE, 29, 19, "24/12/07", "24/12/07", "01/01/00", "31/12/99"}, _
      {CONVERSION_TYPE.CV_PLUS100, 8, 8, "-40", "-40", "-100", "155"}, _
      {CONVERSION_TYPE.CV_BIT14_0_5, 28, 15, "100.5", "100.5", "0.0", "16383.5"}, _
      {CONVERSION_TYPE.CV_BINARY, 8, 8, "10100101", "10100101", "00000000", "11111111"}}
    For i As Integer = 0 To cases.GetUpperBound(0)
      SetShared(0, cases(i, 1), cases(i, 2), 0, 0, "")
      Dim t As CONVERSION_TYPE = cases(i, 0)
      Dim raw As UInt32 = 0, text As String = Nothing, mn As String = Nothing, mx As String = Nothing
      Assert.Equal(0, Cv.Encode(t, CStr(cases(i, 3)), raw))
      Assert.Equal(0, Cv.Decode(t, text, CLng(raw)))
      Assert.Equal(0, Cv.GetRange(t, mn, mx))
      Assert.Equal(cases(i, 4) & "|" & cases(i, 5) & "|" & cases(i, 6), text & "|" & mn & "|" & mx)
    Next
    ' BCD SSM sign puts the sign in bits 30-31; invalid times and dates fail.
    SetShared(0, 29, 17, 0, 0, "")
    Dim w As UInt32 = 0
    Assert.Equal(0, Cv.Encode(CONVERSION_TYPE.CV_BCD_SSM_SIGN, "-1", w))
    Assert.Equal(&H60001000UI, w)
    Assert.NotEqual(0, Cv.Encode(CONVERSION_TYPE.CV_BCD_TIME, "24:00:00", w))
    Assert.NotEqual(0, Cv.Encode(CONVERSION_TYPE.CV_DATE, "32/12/07", w))
  End Sub

  <Fact>
  Public Sub A429WordBits()
    ' Label bits 1-8, SDI 9-10, SSM 30-31; parity 0 = odd, else even (bit 32).
    Dim w As UInt32 = DorbeRen.HW_DLLS.CONVERT.WCV_SetLabel(&HFFFFFF00UI, &O310)
    w = DorbeRen.HW_DLLS.CONVERT.WCV_SetSSM(DorbeRen.HW_DLLS.CONVERT.WCV_SetSDI(w And &H1FFUI, 2), 3)
    Assert.Equal(&H600002C8UI, w)
    Assert.Equal(&HE00002C8UI, DorbeRen.HW_DLLS.CONVERT.WCV_SetParity(w, 0))
    Assert.Equal(&H600002C8UI, DorbeRen.HW_DLLS.CONVERT.WCV_SetParity(w Or &H80000000UI, 1))
  End Sub

  <Fact>
  Public Sub HelperConversionNames()
    Assert.Equal(CONVERSION_TYPE.CV_TWOSCOMP, Helper.GetConversionType("2's Comp"))
    Assert.Equal(CONVERSION_TYPE.CV_BCD_SSM_SIGN, Helper.GetConversionType("BCD (SSM Sign)"))
    Assert.Equal(CONVERSION_TYPE.CV_LAT, Helper.GetConversionType("Lat Sign"))
    Assert.Equal(-1, CInt(Helper.GetConversionType("none")))
    Assert.Equal("Hex", Helper.GetConversionText(CONVERSION_TYPE.CV_HEX))
    Assert.Equal("Date/Flight leg", Helper.GetConversionText(CONVERSION_TYPE.CV_DATE_FLT_LEG))
    Assert.Equal("Unknown (99)", Helper.GetConversionText(99))
  End Sub
End Class
