Imports DorbeRen
Imports Cv = DorbeRen.Data.Convert

' Value conversion through Data.Convert / ConvertEx, with the convert.dll replacement.
<Collection("HW")>
Public Class ConvertTests

  ' Shared settings, as Device.vb and BaseDataItem.GetRange set them before each call.
  Private Sub SetShared(ByVal SignPos As Integer, ByVal MSBPos As Integer, ByVal Length As Integer, ByVal Weight As Double, ByVal Precision As Integer, ByVal EnumText As String)
    Cv.Sign_Pos = SignPos : Cv.MSB_Pos = MSBPos : Cv.Length = Length : Cv.MSB_Weight = Weight
    Cv.Precision = Precision : Cv.Positive = "" : Cv.Negative = "-" : Cv.Enum_Text = EnumText
  End Sub

  <Fact>
  Public Sub ConvertAndConvertExRoundTripRangeAndError()
    ' Sign bit 29, field bits 28..21, MSB 64 -> LSB 0.5. Label 310 and SSM 11 must stay.
    SetShared(29, 28, 8, 64, 1, "")
    Dim raw As UInt32 = &H600002C8UI
    Dim text As String = Nothing
    Assert.Equal(0, Cv.Encode(CONVERSION_TYPE.CV_TWOSCOMP, "-12.5", raw))
    Assert.Equal(&H7E7002C8UI, raw)
    Assert.Equal(0, Cv.Decode(CONVERSION_TYPE.CV_TWOSCOMP, text, CLng(raw)))
    Assert.Equal("-12.5", text)
    ' Out of range fails and leaves the word alone; GetRange gives the bounds.
    Assert.NotEqual(0, Cv.Encode(CONVERSION_TYPE.CV_TWOSCOMP, "128", raw))
    Assert.Equal(&H7E7002C8UI, raw)
    Dim mn As String = Nothing, mx As String = Nothing
    Assert.Equal(0, Cv.GetRange(CONVERSION_TYPE.CV_TWOSCOMP, mn, mx))
    Assert.Equal("-128.0", mn) : Assert.Equal("127.5", mx)
    ' ConvertEx keeps its own settings: hex, bits 16..7.
    Dim c As New DorbeRen.Data.ConvertEx()
    c.MSB_Pos = 16 : c.Length = 10 : raw = 0
    Assert.Equal(0, c.Encode(CONVERSION_TYPE.CV_HEX, "3fF", raw))
    Assert.Equal(&HFFC0UI, raw)
    Assert.Equal(0, c.Decode(CONVERSION_TYPE.CV_HEX, text, CLng(raw)))
    Assert.Equal("3FF", text)
  End Sub

End Class
