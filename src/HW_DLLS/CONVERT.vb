' Exposes functions of the native convert.dll to managed code as shared wrappers. Some set fields
' or parity in a 32-bit word directly, while Encode, Decode and GetRange convert between text and
' a word under a CV_TYPE and a CV_CONVERSION description. For those three, each wrapper allocates
' an unmanaged ANSI buffer of STR_SZ bytes and passes its address and size to the native call. It
' then copies the text back into the managed string and frees the buffer before returning the
' native result code.
Namespace HW_DLLS
Public Class CONVERT
    ''' <summary>
    ''' Passed to the native calls as a plain Integer, so these numeric values, counted up from 0,
    ''' must match what convert.dll expects.
    ''' </summary>
    Public Enum CV_TYPE
        CV_TWOSCOMP = 0
        CV_SIGNED_BIN
        CV_UNSIGNED_BIN
        CV_BCD_NO_SIGN
        CV_BCD_SSM_SIGN
        CV_DISCRETE
        CV_ENUM
        CV_HEX
        CV_LAT
        CV_LONG
        CV_BIT18_0_05
        CV_BIT14_0_5
        CV_PLUS100
        CV_DATE_FLT_LEG
        CV_BCD_TIME
        CV_BIN_TIME
        CV_DATE
        CV_DECIMAL
        CV_BINARY
    End Enum

    ''' <summary>
    ''' Values start at 1, so no error code is 0.
    ''' </summary>
    Public Enum CV_ERROR
        CV_ERROR_TYPE = 1
        CV_ERROR_FORMAT
        CV_ERROR_RANGE
        CV_ERROR_DEFINITION
        CV_ERROR_SSM
        CV_ERROR_DATA
        CV_ERROR_SSM_AND_DATA
        CV_INTERNAL_ERROR
    End Enum

    ''' <summary>
    ''' Passed by reference to native code, so the fields must keep this order and these types to
    ''' line up with the native structure.
    ''' </summary>
    Public Structure CV_CONVERSION
        Public sign_pos As Integer
        Public msb_pos As Integer
        Public msb_weight As Double
        Public precision As Integer
        Public length As Integer
        Public positive As String
        Public negative As String
        Public enum_text As String
    End Structure

    ''' <summary>
    ''' Size in bytes of every text buffer shared with the native side, and the length each native
    ''' call is told.
    ''' </summary>
    Private Const STR_SZ As Integer = 128

    Private Declare Function CV_SetLabel Lib "convert.dll" Alias "Convert_SetLabel" (ByVal word As UInt32, ByVal Label As Integer) As UInt32
    Private Declare Function CV_SetSDI Lib "convert.dll" Alias "Convert_SetSDI" (ByVal word As UInt32, ByVal SDI As Integer) As UInt32
    Private Declare Function CV_SetSSM Lib "convert.dll" Alias "Convert_SetSSM" (ByVal word As UInt32, ByVal SSM As Integer) As UInt32
    Private Declare Function CV_CalcOddParity Lib "convert.dll" Alias "Convert_CalcOddParity" (ByVal word As UInt32) As UInt32
    Private Declare Function CV_CalcEvenParity Lib "convert.dll" Alias "Convert_CalcEvenParity" (ByVal word As UInt32) As UInt32
    Private Declare Function CV_Encode Lib "convert.dll" Alias "Convert_Encode" (ByVal type As Integer, ByRef conv As CV_CONVERSION, ByVal value As IntPtr, _
                                                                ByVal length As Integer, ByRef word As UInt32) As Integer
    ''' <summary>
    ''' Three declarations share one entry point and differ only in the word type. The wrappers pass
    ''' a UInt32, so the first one is called.
    ''' </summary>
    Private Declare Function CV_Decode Lib "convert.dll" Alias "Convert_Decode" (ByVal type As Integer, ByRef conv As CV_CONVERSION, ByVal value As IntPtr, _
                                                                ByVal length As Integer, ByVal word As UInt32) As Integer
    Private Declare Function CV_Decode Lib "convert.dll" Alias "Convert_Decode" (ByVal type As Integer, ByRef conv As CV_CONVERSION, ByVal value As IntPtr, _
                                                                ByVal length As Integer, ByVal word As Int32) As Integer
    Private Declare Function CV_Decode Lib "convert.dll" Alias "Convert_Decode" (ByVal type As Integer, ByRef conv As CV_CONVERSION, ByVal value As IntPtr, _
                                                                ByVal length As Integer, ByVal word As Int64) As Integer
    Private Declare Function CV_GetRange Lib "convert.dll" Alias "Convert_GetRange" (ByVal type As Integer, ByRef conv As CV_CONVERSION, ByVal min As IntPtr, _
                                                                ByVal max As IntPtr, ByVal length As Integer) As Integer

    Public Shared Function WCV_SetLabel(ByVal word As UInt32, ByVal Label As Integer) As UInt32
        WCV_SetLabel = CV_SetLabel(word, Label)
    End Function
    Public Shared Function WCV_SetSDI(ByVal word As UInt32, ByVal SDI As Integer) As UInt32
        WCV_SetSDI = CV_SetSDI(word, SDI)
    End Function
    Public Shared Function WCV_SetSSM(ByVal word As UInt32, ByVal SSM As Integer) As UInt32
        WCV_SetSSM = CV_SetSSM(word, SSM)
    End Function
    Public Shared Function WCV_CalcOddParity(ByVal word As UInt32) As UInt32
        WCV_CalcOddParity = CV_CalcOddParity(word)
    End Function
    Public Shared Function WCV_CalcEvenParity(ByVal word As UInt32) As UInt32
        WCV_CalcEvenParity = CV_CalcEvenParity(word)
    End Function
    ''' <summary>
    ''' Parity 0 selects odd parity; any other value selects even.
    ''' </summary>
    Public Shared Function WCV_SetParity(ByVal word As UInt32, ByVal parity As Integer) As UInt32
        If parity = 0 Then
            Return CV_CalcOddParity(word)
        Else
            Return CV_CalcEvenParity(word)
        End If
    End Function


    ''' <summary>
    ''' value goes in as text and comes back as whatever the buffer holds after the native call, and
    ''' word receives the encoded word. When value is Nothing, no native call is made and 0 is
    ''' returned.
    ''' </summary>
    Public Shared Function WCV_Encode(ByVal type As Integer, ByVal conv As CV_CONVERSION, ByRef value As String, _
                                      ByRef word As UInt32) As Integer
        Dim ptr_value As IntPtr
        Dim result As Integer

        If value IsNot Nothing Then
            ' Padded with nulls so the buffer holds at least STR_SZ bytes, the length passed below.
            ptr_value = Runtime.InteropServices.Marshal.StringToCoTaskMemAnsi(value.PadRight(STR_SZ - 1, ChrW(0)))
            result = CV_Encode(type, conv, ptr_value, STR_SZ, word)
            value = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptr_value)
            Runtime.InteropServices.Marshal.FreeCoTaskMem(ptr_value)
        End If
        Return result
    End Function

    Public Shared Function WCV_Decode(ByVal type As Integer, ByVal conv As CV_CONVERSION, ByRef value As String, ByVal word As Int64) As Integer
        Dim ptr_value As IntPtr
        Dim int_word As UInt32
        Dim result As Integer

        ' Convert.ToUInt32 throws OverflowException for a negative word or one above 4294967295,
        ' before any buffer is allocated.
        int_word = System.Convert.ToUInt32(word)

        ptr_value = Runtime.InteropServices.Marshal.AllocCoTaskMem(STR_SZ)
        result = CV_Decode(type, conv, ptr_value, STR_SZ, int_word)
        ' Copies the text up to the first null byte in the buffer.
        value = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptr_value)
        Runtime.InteropServices.Marshal.FreeCoTaskMem(ptr_value)
        Return result
    End Function

    ''' <summary>
    ''' Works like the Int64 overload. Negative values throw on conversion, so only 0 to 32767
    ''' decode.
    ''' </summary>
    Public Shared Function WCV_Decode(ByVal type As Integer, ByVal conv As CV_CONVERSION, ByRef value As String, ByVal word As Int16) As Integer
        Dim ptr_value As IntPtr
        Dim int_word As UInt32
        Dim result As Integer

        int_word = System.Convert.ToUInt32(word)

        ptr_value = Runtime.InteropServices.Marshal.AllocCoTaskMem(STR_SZ)
        result = CV_Decode(type, conv, ptr_value, STR_SZ, int_word)
        value = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptr_value)
        Runtime.InteropServices.Marshal.FreeCoTaskMem(ptr_value)
        Return result
    End Function

    ''' <summary>
    ''' Two separate buffers receive the lower and upper bounds as text. Both are STR_SZ bytes, and
    ''' that size is passed once for both.
    ''' </summary>
    Public Shared Function WCV_GetRange(ByVal type As Integer, ByVal conv As CV_CONVERSION, _
                                        ByRef min As String, ByRef max As String) As Integer
        Dim ptr_min As IntPtr
        Dim ptr_max As IntPtr
        Dim result As Integer

        ptr_min = Runtime.InteropServices.Marshal.AllocCoTaskMem(STR_SZ)
        ptr_max = Runtime.InteropServices.Marshal.AllocCoTaskMem(STR_SZ)

        result = CV_GetRange(type, conv, ptr_min, ptr_max, STR_SZ)
        min = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptr_min)
        max = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptr_max)
        Runtime.InteropServices.Marshal.FreeCoTaskMem(ptr_min)
        Runtime.InteropServices.Marshal.FreeCoTaskMem(ptr_max)
        Return result
    End Function

End Class

End Namespace
