' Wraps the hardware conversion routines WCV_Encode, WCV_Decode and WCV_GetRange, which translate
' between display strings and raw words. ConvertEx keeps its conversion settings in a structure
' owned by each instance. Convert keeps one set of settings in shared fields for the whole
' process, so a caller must set every field it relies on just before calling Encode, Decode or
' GetRange, because any other caller may have changed them. GetStringValue turns a display string
' into a number without calling the hardware routines.
Imports DorbeRen.HW_DLLS

Namespace Data
Public Class ConvertEx
    ''' <summary>
    ''' A value-type structure holding this instance's settings; each property below reads or writes
    ''' one of its fields directly.
    ''' </summary>
    Private _Conv As HW_DLLS.CONVERT.CV_CONVERSION

    Public Sub New()

    End Sub

    Public Property Sign_Pos() As Integer
        Get
            Return _Conv.sign_pos
        End Get
        Set(ByVal Value As Integer)
            _Conv.sign_pos = Value
        End Set
    End Property

    Public Property MSB_Pos() As Integer
        Get
            Return _Conv.msb_pos
        End Get
        Set(ByVal Value As Integer)
            _Conv.msb_pos = Value
        End Set
    End Property

    Public Property MSB_Weight() As Double
        Get
            Return _Conv.msb_weight
        End Get
        Set(ByVal Value As Double)
            _Conv.msb_weight = Value
        End Set
    End Property

    Public Property Precision() As Integer
        Get
            Return _Conv.precision
        End Get
        Set(ByVal Value As Integer)
            _Conv.precision = Value
        End Set
    End Property

    Public Property Length() As Integer
        Get
            Return _Conv.length
        End Get
        Set(ByVal Value As Integer)
            _Conv.length = Value
        End Set
    End Property

    Public Property Positive() As String
        Get
            Return _Conv.positive
        End Get
        Set(ByVal Value As String)
            _Conv.positive = Value
        End Set
    End Property

    Public Property Negative() As String
        Get
            Return _Conv.negative
        End Get
        Set(ByVal Value As String)
            _Conv.negative = Value
        End Set
    End Property

    Public Property Enum_Text() As String
        Get
            Return _Conv.enum_text
        End Get
        Set(ByVal Value As String)
            _Conv.enum_text = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the status code from WCV_Encode, and the encoded word comes back through Raw; Decode
    ''' and GetRange follow the same pattern.
    ''' </summary>
    Public Function Encode(ByVal Type As CONVERSION_TYPE, ByRef Value As String, ByRef Raw As UInt32) As Integer
        Return HW_DLLS.CONVERT.WCV_Encode(Type, _Conv, Value, Raw)
    End Function

    Public Function Decode(ByVal Type As CONVERSION_TYPE, ByRef Value As String, ByRef Raw As Int64) As Integer
        Return HW_DLLS.CONVERT.WCV_Decode(Type, _Conv, Value, Raw)
    End Function

    Public Function GetRange(ByVal Type As CONVERSION_TYPE, ByRef Min As String, ByRef Max As String) As Integer
        Return HW_DLLS.CONVERT.WCV_GetRange(Type, _Conv, Min, Max)
    End Function
End Class

''' <summary>
''' All Convert members are shared, so setting a field here changes the conversion used by every
''' later shared call.
''' </summary>
Public Class Convert
    Public Shared Sign_Pos As Integer = 0
    Public Shared MSB_Pos As Integer = 0
    Public Shared MSB_Weight As Double = 0
    Public Shared Precision As Integer = 0
    Public Shared Length As Integer = 0
    Public Shared Positive As String = ""
    Public Shared Negative As String = ""
    Public Shared Enum_Text As String = ""

    Public Sub New()

    End Sub

    Public Shared Function Encode(ByVal Type As CONVERSION_TYPE, ByRef Value As String, ByRef Raw As UInt32) As Integer
        Return HW_DLLS.CONVERT.WCV_Encode(Type, Get_HW_DLLS_Convert_Structure(), Value, Raw)
    End Function

    Public Shared Function Decode(ByVal Type As CONVERSION_TYPE, ByRef Value As String, ByRef Raw As Int64) As Integer
        Return HW_DLLS.CONVERT.WCV_Decode(Type, Get_HW_DLLS_Convert_Structure(), Value, Raw)
    End Function

    Public Shared Function GetRange(ByVal Type As CONVERSION_TYPE, ByRef Min As String, ByRef Max As String) As Integer
        Return HW_DLLS.CONVERT.WCV_GetRange(Type, Get_HW_DLLS_Convert_Structure(), Min, Max)
    End Function

    ''' <summary>
    ''' Builds a new structure from the shared fields on each call, so a field set before a call
    ''' takes effect on that call.
    ''' </summary>
    Private Shared Function Get_HW_DLLS_Convert_Structure() As HW_DLLS.CONVERT.CV_CONVERSION
        Dim hw_convert As HW_DLLS.CONVERT.CV_CONVERSION

        hw_convert.enum_text = Enum_Text
        hw_convert.length = Length
        hw_convert.msb_pos = MSB_Pos
        hw_convert.msb_weight = MSB_Weight
        hw_convert.positive = Positive
        hw_convert.negative = Negative
        hw_convert.precision = Precision
        hw_convert.sign_pos = Sign_Pos

        Return hw_convert
    End Function

    ''' <summary>
    ''' Maps a display string to a number according to the item's conversion type. An empty string
    ''' gives 0, and a string that cannot be parsed also gives 0, so 0 alone does not show whether
    ''' parsing succeeded.
    ''' </summary>
    Friend Shared Function GetStringValue(ByRef [DataItem] As Data.BaseDataItem, ByVal DisplayValue As String) As Double
        Dim dValue As Double

        If DisplayValue = "" Then Return 0

        Select Case [DataItem].ConversionType
            Case CONVERSION_TYPE.CV_DISCRETE, CONVERSION_TYPE.CV_ENUM
                ' Returns the string's position in the enum text array, or -1 when it is absent.
                Return Array.IndexOf([DataItem].EnumTextArray, DisplayValue)
            Case CONVERSION_TYPE.CV_HEX
                Try
                    ' The string is read as hexadecimal through the "&H" prefix, so "1F" gives 31.
                    dValue = CType("&H" & DisplayValue, Long)
                Catch ex As Exception
                    dValue = 0
                End Try
            Case CONVERSION_TYPE.CV_BINARY
                ' Binary strings are not parsed; they always give 0.
                Return 0
            Case Else
                Try
                    ' Any other type is parsed as a plain Double, so "12.5" gives 12.5.
                    dValue = CType(DisplayValue, Double)
                Catch ex As Exception
                    dValue = 0
                End Try
        End Select

        Return dValue
    End Function
End Class
End Namespace
