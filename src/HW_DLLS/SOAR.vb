#Region "Imports"
Imports System.Runtime.InteropServices
Imports DorbeRen.A429


#End Region

Namespace HW_DLLS
''' <summary>
''' Shared P/Invoke declarations for soar.dll, their marshalling structures and enums, and thin WAF_
''' wrappers that do the pointer and buffer work the raw calls need. The layout of every structure
''' here must match the native side exactly.
''' </summary>
Friend Class SOAR


#Region "Calls to the driver"

#Region "core interface"

    ''' <summary>
    ''' Sequential Ansi layout: two 64-byte strings, four Integers and three 16-Integer arrays make
    ''' 64 + 64 + 16 + 192 = 336 bytes. Adding, removing or reordering fields breaks the array
    ''' stride used in WAF_EnumDevices.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_DevInfo
        ''' <summary>
        ''' ByValTStr with SizeConst 64 includes the terminating null, so at most 63 characters come
        ''' through.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=64)> Dim descr As String
        ''' <summary>
        ''' serial follows descr at offset 64 and has the same 64-byte ByValTStr limit, so at most
        ''' 63 characters of it reach managed code. WAF_OpenDevice and WAF_UpdateFirmware take
        ''' serial strings, but nothing in this class copies this field into either call.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=64)> Dim serial As String
        ''' <summary>
        ''' The four Integers sit at offsets 128, 132, 136 and 140, right after the two 64-byte
        ''' strings, with no padding. status is a plain Integer here, and nothing in this class
        ''' converts it to an AF_DEVICE_STATUS value.
        ''' </summary>
        Dim status As Integer
        Dim id As Integer
        Dim version As Integer
        Dim reserved1 As Integer
        ''' <summary>
        ''' Each ByValArray of 16 Integers is stored inline as 64 bytes. reserved2 covers offsets
        ''' 144 to 207, reserved3 208 to 271 and reserved4 272 to 335, which closes the 336-byte
        ''' record. PtrToStructure in WAF_EnumDevices gives each of these arrays 16 fresh elements.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=16)> Dim reserved2() As Integer
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=16)> Dim reserved3() As Integer
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=16)> Dim reserved4() As Integer
    End Structure

    ''' <summary>
    ''' Implicit values 0, 1 and 2 in this order; the order must be kept.
    ''' </summary>
    Public Enum AF_DEVICE_STATUS
        ''' <summary>
        ''' OPERATIONAL is 0, IN_USE is 1 and PROBLEM is 2. That is why a zeroed status Integer
        ''' reads as OPERATIONAL when cast to this enum.
        ''' </summary>
        AF_DEVICE_STATUS_OPERATIONAL
        AF_DEVICE_STATUS_IN_USE
        AF_DEVICE_STATUS_PROBLEM
    End Enum
    ''' <summary>
    ''' The structure has separate inline slots for the A429 word, the A717 word and the 1553 fields
    ''' one after another, not an overlapping union. Its native size is therefore the sum of all of
    ''' them plus padding. AF_GetNextMessage fills it through a ByRef argument, so the whole block
    ''' is copied to native memory and back on each call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_GNM
        ''' <summary>
        ''' time_ticks is unsigned, so it counts up to 4294967295 and stays positive in managed
        ''' code. An Integer would have turned the top half of that range negative.
        ''' </summary>
        Dim time_ticks As UInt32
        ''' <summary>
        ''' type is a plain Integer, compared against the AF_GNM_TYPE numbers 0 to 8. A value such
        ''' as 6 corresponds to AF_GNM_TYPE_A717RX.
        ''' </summary>
        Dim type As Integer
        Dim channel As Integer ' The channel on which this event occurred
        ''' <summary>
        ''' a429 is embedded by value, not reached through a pointer, so its 44 bytes follow channel
        ''' directly in the native layout. Any change to AF_A429Word shifts every field after this
        ''' one.
        ''' </summary>
        Dim a429 As AF_A429Word
        ''' <summary>
        ''' a717 is also embedded by value. Its four UInt32 fields (16 bytes) and five UShort fields
        ''' (10 bytes) make 26 bytes, padded to 28 because the structure aligns to 4 bytes.
        ''' </summary>
        Dim a717 As AF_A717Word
        ''' <summary>
        ''' ms1553_rt and ms1553_sa are separate Integers beside the nested ms1553 message. Each
        ''' takes 4 bytes in the sequential layout that follows the A717 slot.
        ''' </summary>
        Dim ms1553_rt As Integer
        Dim ms1553_sa As Integer
        ''' <summary>
        ''' Boolean fields in these structures marshal as a 4-byte Win32 BOOL by default, not as a
        ''' single byte.
        ''' </summary>
        Dim ms1553_mode_dir As Boolean
        ''' <summary>
        ''' ms1553_mode_code comes right after the 4-byte Boolean ms1553_mode_dir. Both are
        ''' Integer-sized, so no padding appears between them.
        ''' </summary>
        Dim ms1553_mode_code As Integer
        ''' <summary>
        ''' ms1553 is the only field whose arrays need sizing. A default AF_GNM leaves its word and
        ''' status arrays as Nothing, while New AF_GNM(35) gives each the 36 elements that SizeConst
        ''' declares for the round trip through AF_GetNextMessage.
        ''' </summary>
        Dim ms1553 As AF_1553Message
        ''' <summary>
        ''' funcno is the last field. It sits after the 152-byte nested AF_1553Message.
        ''' </summary>
        Dim funcno As Integer
        ' maxWord: maximum number of words per message
        Public Sub New(ByVal maxWord As Integer)
            ' Only the nested message is set up here. Every other field keeps the zero or Nothing
            ' default that any structure field starts with.
            ms1553 = New AF_1553Message(maxWord)
        End Sub
    End Structure

    ''' <summary>
    ''' The native size works out as 4 for cw_time, 4 for words and 72 for each 36-Short array, 152
    ''' bytes in all. Both arrays are inline, so none of the data lives behind a pointer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_1553Message
        Dim cw_time As UInt32
        ''' <summary>
        ''' words is an Integer stored beside arrays that always have 36 slots in the native layout.
        ''' Nothing in this class compares the two or clears slots past words.
        ''' </summary>
        Dim words As Integer
        ''' <summary>
        ''' word holds 36 signed 16-bit Shorts, 72 bytes inline. A bus value with the top bit set
        ''' therefore reads as negative here; for example &amp;HFFFF shows up as -1.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=36)> Public word As Short()
        ''' <summary>
        ''' status runs parallel to word, so status(i) belongs to the same slot as word(i). It is
        ''' also 36 Shorts, 72 bytes.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=36)> Public status As Short()
        ' maxWord: maximum number of words per message
        Public Sub New(ByVal maxWord)
            ' ReDim takes an upper bound, not a count, so maxWord = 35 gives the 36 elements that
            ' SizeConst describes.
            ReDim word(maxWord)
            ' status gets the same upper bound as word, so the two arrays always come out the same
            ' length from this constructor.
            ReDim status(maxWord)
        End Sub
    End Structure
    ''' <summary>
    ''' Members take values from 0 upward in declaration order, and these are the numbers compared
    ''' against the type field. Inserting or reordering members changes them.
    ''' </summary>
    Enum AF_GNM_TYPE
        ''' <summary>
        ''' A429RX is 0, A429TX 1, 1553_RX 2, 1553_TX 3, 1553_MODE 4, 1553_UNKNOWN 5, A717RX 6,
        ''' A717TX 7 and FUNCSTEP 8.
        ''' </summary>
        AF_GNM_TYPE_A429RX
        AF_GNM_TYPE_A429TX
        AF_GNM_TYPE_1553_RX
        AF_GNM_TYPE_1553_TX
        AF_GNM_TYPE_1553_MODE
        AF_GNM_TYPE_1553_UNKNOWN
        AF_GNM_TYPE_A717RX
        AF_GNM_TYPE_A717TX
        AF_GNM_TYPE_FUNCSTEP
    End Enum
    ''' <summary>
    ''' Implicit values 0, 1 and 2; the order must be kept.
    ''' </summary>
    Enum AF_LOG
        ''' <summary>
        ''' AF_LOG is taken by every LogFilterAll wrapper. The declarations receive an Integer, so
        ''' DEFAULT sends 0, ALL sends 1 and NONE sends 2. Some wrappers convert with CInt, and the
        ''' rest rely on VB widening the enum implicitly.
        ''' </summary>
        AF_LOG_DEFAULT
        AF_LOG_ALL
        AF_LOG_NONE
    End Enum

    ''' <summary>
    ''' These codes go straight to the driver as the type argument of AF_PropValue and come back
    ''' from the key-info calls. WAF_PropValue selects its marshalling path from them.
    ''' </summary>
    Enum AF_PROP
        AF_PROP_CONTAINER = 1
        AF_PROP_UINT32 = 2
        AF_PROP_DOUBLE = 3
        AF_PROP_STRING = 4
        AF_PROP_INT = 5
        ''' <summary>
        ''' VALUE_ABSOLUTE has the same number as AF_PROP_UINT32. A Select Case on 2 matches the
        ''' AF_PROP_UINT32 branch in WAF_PropValue, whichever name the caller used.
        ''' </summary>
        AF_PROP_VALUE_ABSOLUTE = 2
        ''' <summary>
        ''' A type code carries its base type in the low byte plus AF_PROP_FLAG_ARRAY. An array of
        ''' doubles is &amp;H4003, and And AF_PROP_MASK gives back 3.
        ''' </summary>
        AF_PROP_MASK = &HFF
        ''' <summary>
        ''' FLAG_ARRAY is bit 14, 16384. OR-ing it with a base code keeps the low byte intact, so
        ''' &amp;H4005 is an array of ints and &amp;H4002 an array of UInt32.
        ''' </summary>
        AF_PROP_FLAG_ARRAY = &H4000
    End Enum

    Enum AF_ERROR
        ''' <summary>
        ''' Hex literals with the top bit set are negative Integers in VB, so every code here is
        ''' below zero. For example, &amp;H80000001 is -2147483647.
        ''' </summary>
        AF_ERROR_NOT_ENOUGH_MEMORY = &H80000001
        ''' <summary>
        ''' Each following code is one more than the last, counting up from -2147483647.
        ''' INSUFFICIENT_SPACE is -2147483646, DEVICE is -2147483645, and so on.
        ''' </summary>
        AF_ERROR_INSUFFICIENT_SPACE = &H80000002
        AF_ERROR_DEVICE = &H80000003
        AF_ERROR_INVALID_HANDLE = &H80000004
        AF_ERROR_WRITE_TIMEOUT = &H80000005
        AF_ERROR_INVALID_ARGUMENTS = &H80000006
        AF_ERROR_TEST_RUNNING = &H80000007
        AF_ERROR_TEST_NOT_RUNNING = &H80000008
        AF_ERROR_NO_DATA = &H80000009
        AF_ERROR_NO_NEW_DATA = &H8000000A
        AF_ERROR_NO_TRIGGER_FUNCTION = &H8000000B
        AF_ERROR_BAD_SEQUENCE = &H8000000C
        AF_ERROR_SEQUENCE_FULL = &H8000000D
        AF_ERROR_FILE = &H8000000E
        AF_ERROR_NOT_SUPPORTED = &H8000000F
        AF_ERROR_FILE_FORMAT = &H80000010
        AF_ERROR_EOF = &H80000011
        AF_ERROR_READ_TIMEOUT = &H80000012
        AF_ERROR_UPDATE_FAILED = &H80000013
        AF_ERROR_KEY_NOT_FOUND = &H80000014
        AF_ERROR_TYPE_MISMATCH = &H80000015
        AF_ERROR_ACTIVE_SET = &H80000016
        AF_ERROR_INVALID_CALLBACK = &H80000017
        ''' <summary>
        ''' NO_DEVICE_FOUND breaks the run of consecutive codes. &amp;H80000050 is -2147483648 + 80
        ''' = -2147483568, well past &amp;H80000017.
        ''' </summary>
        AF_ERROR_NO_DEVICE_FOUND = &H80000050
    End Enum

    ''' <summary>
    ''' SOAR_OK is the single success value. The wrappers test results with If Result Then, which
    ''' treats any nonzero value, negative error or positive warning, as a reason to stop.
    ''' </summary>
    Public Const SOAR_OK As Integer = 0

    Enum Errors
        ''' <summary>
        ''' The top bit of &amp;H40000001 is clear, so this warning is the positive number
        ''' 1073741825. The sign alone separates it from every AF_ERROR code.
        ''' </summary>
        AF_WRN_USER_ABORT_PLAYBACK = &H40000001
    End Enum


    ''' <summary>
    ''' SetLastError lets a caller read Marshal.GetLastWin32Error after a failed call. It must be
    ''' read before any other interop call overwrites it.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_ResetDevice(ByVal handle As AF_HANDLE) As Integer
    End Function
    ''' <summary>
    ''' devs is a raw pointer to a caller-allocated block of AF_DevInfo records, and count is a
    ''' ByRef Int32 in both directions. WAF_EnumDevices does the allocation and the copying out.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_EnumDevices(ByVal devs As IntPtr, ByRef count As Int32) As Integer
    End Function
    ''' <summary>
    ''' handle is ByRef, so the driver fills it in; it is the value passed to every later call on
    ''' this device.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_OpenDevice(ByRef handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef serial As String) As Integer
    End Function
    ''' <summary>
    ''' CloseHandle takes the handle ByVal. The caller's AF_HANDLE variable is not cleared by this
    ''' call.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_CloseHandle(ByVal handle As AF_HANDLE) As Integer
    End Function
    ''' <summary>
    ''' logfile is marshalled with VBByRefStr as an ANSI string that the driver may change.
    ''' initial_logging is a Boolean parameter, so it goes across as a 4-byte Win32 BOOL.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_StartTest(ByVal handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef logfile As String, ByVal initial_logging As Boolean) As Integer
    End Function
    ''' <summary>
    ''' running comes back as a UInt32, not a Boolean. WAF_ReconnectTest turns it into a Boolean by
    ''' comparing it with zero.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_ReconnectTest(ByVal handle As AF_HANDLE, ByRef running As UInt32) As Integer
    End Function
    ''' <summary>
    ''' Same shape as AF_ReconnectTest: a handle in and a UInt32 running flag out.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_TestRunStatus(ByVal handle As AF_HANDLE, ByRef running As UInt32) As Integer
    End Function
    ''' <summary>
    ''' LogControl takes a file name and a logging flag in the same form as AF_StartTest, but it
    ''' does not start a test.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_LogControl(ByVal handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef logfile As String, ByVal logging As Boolean) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_StopTest(ByVal handle As AF_HANDLE) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_DisconnectTest(ByVal handle As AF_HANDLE) As Integer
    End Function
    ''' <summary>
    ''' LatestBegin and LatestEnd take only the handle and return a status code. Nothing in this
    ''' class makes their calls pair up.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_LatestBegin(ByVal handle As AF_HANDLE) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_LatestEnd(ByVal handle As AF_HANDLE) As Integer
    End Function
    ''' <summary>
    ''' All four counters are ByRef UInt32 outputs. The wrapper passes the caller's variables
    ''' straight through, so they are written directly.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_ReadCounters(ByVal handle As AF_HANDLE, ByRef ticks As UInt32, ByRef errors As UInt32, ByRef panics As UInt32, ByRef msgs As UInt32) As Integer
    End Function
    ''' <summary>
    ''' gnm is ByRef, so its managed contents, including the nested 36-element arrays, are
    ''' marshalled in before the call and copied back after it.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_GetNextMessage(ByVal handle As AF_HANDLE, ByRef gnm As AF_GNM) As Integer
    End Function
    ''' <summary>
    ''' StartPlayback takes two handles: the device handle and log_handle. log_handle has the
    ''' AF_HANDLE type that AF_OpenLogfile fills in.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_StartPlayback(ByVal handle As AF_HANDLE, ByVal log_handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef filename As String, ByVal logging As Boolean) As Integer
    End Function
    ''' <summary>
    ''' pause is a Boolean parameter, sent as a 4-byte BOOL.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_PausePlayback(ByVal handle As AF_HANDLE, ByVal pause As Boolean) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_StopPlayback(ByVal handle As AF_HANDLE) As Integer
    End Function
    ''' <summary>
    ''' UpdateFirmware takes no handle at all, only a serial string and a file name. It can
    ''' therefore be called without an open device handle.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_UpdateFirmware(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef serial As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef filename As String) As Integer
    End Function
    ''' <summary>
    ''' img is a plain Integer, passed on unchanged by WAF_SetPlaybackIMG.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_SetPlaybackIMG(ByVal handle As AF_HANDLE, ByVal img As Integer) As Integer
    End Function
    ''' <summary>
    ''' AF_Debug takes only a file name through VBByRefStr and no device handle.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_Debug(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef filename As String) As Integer
    End Function
#Region "property calls"


    ''' <summary>
    ''' These four overloads differ only in the type of Value. VB binds by the declared type of the
    ''' variable passed, so the local used in WAF_PropValue decides what the driver writes into, and
    ''' it has to match the type code.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_PropValue(ByVal handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key As String, ByVal type As Integer, ByRef Value As UInt32, ByRef Size As Integer) As Integer
    End Function
    ''' <summary>
    ''' The Double overload gives the driver an 8-byte slot to write into, where the UInt32 and
    ''' Int32 overloads give it 4 bytes.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_PropValue(ByVal handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key As String, ByVal type As Integer, ByRef Value As Double, ByRef Size As Integer) As Integer
    End Function
    ''' <summary>
    ''' This is the only overload that takes Value ByVal. The driver receives the pointer itself,
    ''' and WAF_PropValue uses it for strings, first with a zero pointer and then with an allocated
    ''' buffer.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_PropValue(ByVal handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key As String, ByVal type As Integer, ByVal Value As IntPtr, ByRef Size As Integer) As Integer
    End Function
    ''' <summary>
    ''' The Int32 overload is chosen when the argument is declared Integer, as ret_int32 is in
    ''' WAF_PropValue. The UInt32 overload is chosen for ret_uint32.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_PropValue(ByVal handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key As String, ByVal type As Integer, ByRef Value As Int32, ByRef Size As Integer) As Integer
    End Function
    ''' <summary>
    ''' ArraySize writes an element count back through Size. It does not read any values.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_PropArraySize(ByVal handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key As String, ByRef Size As Integer) As Integer
    End Function
    ''' <summary>
    ''' ContainerSize also writes back a count, here for a container key rather than an array.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_PropContainerSize(ByVal handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key As String, ByRef Size As Integer) As Integer
    End Function
    ''' <summary>
    ''' Name and Desc come back as native pointers, not strings. WAF_PropChildKeyInfo reads the text
    ''' behind them with PtrToStringAnsi. Type is ByRef in both directions.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_PropChildKeyInfo(ByVal handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key As String, ByVal Index As Integer, ByRef Name As IntPtr, ByRef Type As Integer, ByRef Desc As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' KeyInfo is AF_PropChildKeyInfo without the index and name: a type and a description pointer
    ''' for the key itself.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_PropKeyInfo(ByVal handle As AF_HANDLE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key As String, ByRef Type As Integer, ByRef Desc As IntPtr) As Integer
    End Function

#End Region
#Region "playback calls"


    ''' <summary>
    ''' handle is ByRef and comes back filled in, while fn is a pointer to an ANSI string built by
    ''' the caller.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_OpenLogfile(ByRef handle As AF_HANDLE, ByVal fn As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' LogfileGoto takes a UInt32 position named time_ticks. AF_LogfileLength also returns a UInt32
    ''' length for the same log handle.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_LogfileGoto(ByVal handle As AF_HANDLE, ByVal time_ticks As UInt32) As Integer
    End Function
    ''' <summary>
    ''' len is a ByRef UInt32 written by the driver.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_LogfileLength(ByVal handle As AF_HANDLE, ByRef len As UInt32) As Integer
    End Function
#End Region
#End Region
#Region "device modules"

#Region "A429"
    ''' <summary>
    ''' Eleven 4-byte fields give 44 bytes with no padding: age at 0, count 4, last_interval 8,
    ''' received_at 12, label 16, sdi 20, data 24, ssm 28, parity 32, raw 36 and status 40.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Public Structure AF_A429Word
        Dim age As UInt32
        Dim count As UInt32
        Dim last_interval As UInt32
        Dim received_at As UInt32
        Dim label As Integer
        ''' <summary>
        ''' sdi is an Integer. AF_A429_SDI_ANY, which is 4, fits in it as well as the real SDI
        ''' values 0 to 3.
        ''' </summary>
        Dim sdi As Integer
        Dim data As Integer
        Dim ssm As Integer
        ''' <summary>
        ''' parity is an Integer, and the AF_A429PARITY members take the values 0 to 3.
        ''' </summary>
        Dim parity As Integer
        ''' <summary>
        ''' raw is unsigned, so a full 32-bit word with the top bit set, such as &amp;H80000000,
        ''' stays 2147483648 instead of turning negative.
        ''' </summary>
        Dim raw As UInt32
        ''' <summary>
        ''' status takes AF_A429STATUS bits, which combine. A value of 6, for example, has
        ''' BITCOUNT_ERROR and ENCODING_ERROR set together.
        ''' </summary>
        Dim status As Integer
    End Structure

    ''' <summary>
    ''' Seven Integers and a 4-byte Boolean give 32 bytes. There are no strings here, which is why
    ''' no CharSet is set.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure AF_A429TxParams
        Dim interword_gap As Integer
        Dim speed_control As Integer
        Dim channel_speed As Integer
        Dim output_amplitude As Integer
        Dim minor_cycle_period As Integer
        ''' <summary>
        ''' set_flags is a plain Integer. AF_A429SETFLAG defines SAVE = 1 and RESTORE = 2, and the
        ''' two can be OR-ed to 3.
        ''' </summary>
        Dim set_flags As Integer
        Dim new_set As Integer
        ''' <summary>
        ''' parity_control is the only Boolean in the structure. It sits last, at offset 28, as a
        ''' 4-byte field.
        ''' </summary>
        Dim parity_control As Boolean
    End Structure

    ''' <summary>
    ''' Four Integers make 16 bytes. Entries are handed over one at a time through
    ''' AF_A429TxSetSequenceAdd, not as an array.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure AF_A429TxSequenceEntry
        Dim word_index As Integer
        Dim func_ref As Integer
        Dim func_operation As Integer
        Dim reserved3 As Integer
    End Structure

    ''' <summary>
    ''' These are single-bit flags that combine. For example, &amp;H41 is a high-speed word with a
    ''' parity error.
    ''' </summary>
    Public Enum AF_A429STATUS
        ''' <summary>
        ''' The flags OR together, so BITCOUNT_ERROR Or ENCODING_ERROR is 6. Bits &amp;H8 to
        ''' &amp;H20 have no member here.
        ''' </summary>
        AF_A429STATUS_PARITY_ERROR = &H1
        AF_A429STATUS_BITCOUNT_ERROR = &H2
        AF_A429STATUS_ENCODING_ERROR = &H4
        AF_A429STATUS_HIGH_SPEED = &H40
    End Enum
    ''' <summary>
    ''' Implicit values 0 to 3 in this order; the order must be kept.
    ''' </summary>
    Public Enum AF_A429PARITY
        ''' <summary>
        ''' PARITY_0 is 0, PARITY_1 is 1, ODD is 2 and EVEN is 3.
        ''' </summary>
        AF_A429PARITY_0
        AF_A429PARITY_1
        AF_A429PARITY_ODD
        AF_A429PARITY_EVEN
    End Enum
    ''' <summary>
    ''' This enum has one member. It gives SDI filters a value just above the two-bit range.
    ''' </summary>
    Public Enum AF_A429
        ''' <summary>
        ''' ARINC 429 SDI is a two-bit field, 0 to 3, so 4 lies outside the range of any real SDI.
        ''' </summary>
        AF_A429_SDI_ANY = &H4
    End Enum

#Region "A429 transmitter"

    ''' <summary>
    ''' word_array is a pointer to word_count packed AF_A429Word records. use_raw is a 4-byte BOOL
    ''' parameter.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxSetWords(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal word_array As IntPtr, ByVal use_raw As Boolean, ByVal word_count As Integer) As Integer
    End Function
    ''' <summary>
    ''' word is ByRef, so the driver sees the structure by address. WAF_A429TxUpdateWord passes its
    ''' own ByVal copy, though, so nothing the driver writes reaches the caller.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxUpdateWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal word_index As Integer, ByRef word As AF_A429Word, ByVal use_raw As Boolean) As Integer
    End Function
    ''' <summary>
    ''' SequenceBegin, SequenceAdd, SequenceEndMinor and SequenceEnd all take the same handle,
    ''' channel and timingset. The wrappers forward each call separately and impose no order among
    ''' them.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxSetSequenceBegin(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer) As Integer
    End Function
    ''' <summary>
    ''' entry is ByRef and points at a single 16-byte AF_A429TxSequenceEntry.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxSetSequenceAdd(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByRef entry As AF_A429TxSequenceEntry) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxSetSequenceEndMinor(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxSetSequenceEnd(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer) As Integer
    End Function
    ''' <summary>
    ''' params is ByRef. WAF_A429TxSetParams receives it ByVal, so any value the driver writes back
    ''' stays in the wrapper.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxSetParams(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByRef params As AF_A429TxParams) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxForceSet(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer) As Integer
    End Function
    ''' <summary>
    ''' The Tx and Rx LatestWord calls share the same signature and output structure.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxLatestWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A429Word) As Integer
    End Function
    ''' <summary>
    ''' Here timingset comes after enable, unlike the SetWords and UpdateWord calls, where it comes
    ''' straight after channel. Argument order matters because the values are positional.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean, ByVal timingset As Integer) As Integer
    End Function
    ''' <summary>
    ''' The transmit log filter takes log as an Integer, while AF_A429RxLogFilterWord takes a
    ''' Boolean. A True passed here would widen to -1, not 1.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxLogFilterWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A429Word, ByVal log As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxLogFilterAll(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log As Integer) As Integer
    End Function
    ''' <summary>
    ''' one is a 4-byte BOOL parameter selecting one of two output states.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxSetOutput(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal one As Boolean) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxOutputsReset(ByVal handle As AF_HANDLE, ByVal channel As Integer) As Integer
    End Function
#End Region
#Region "A429 Receiver"
    ''' <summary>
    ''' The receive-side latest word is returned through the same 44-byte AF_A429Word.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429RxLatestWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A429Word) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429RxEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean) As Integer
    End Function
    ''' <summary>
    ''' log is a Boolean here, sent as a 4-byte BOOL, unlike the Integer on the transmit side.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429RxLogFilterWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A429Word, ByVal log As Boolean) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429RxLogFilterAll(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log As Integer) As Integer
    End Function
    ''' <summary>
    ''' log_errors and latest_errors are plain Integers. AF_A429RXERROR gives bits that combine into
    ''' such values, for example PARITY Or ENCODING = 5.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429RxPolicy(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log_errors As Integer, ByVal latest_errors As Integer) As Integer
    End Function
    ''' <summary>
    ''' SAVE and RESTORE are distinct bits, 1 and 2. They fit the Integer set_flags field of
    ''' AF_A429TxParams.
    ''' </summary>
    Public Enum AF_A429SETFLAG
        AF_A429SETFLAG_SAVE = 1
        AF_A429SETFLAG_RESTORE = 2
    End Enum
#End Region
#Region "a429 notify callbacks"
    ' rx/tx notify callback
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429RxNotify(ByVal handle As AF_HANDLE, ByVal notify_func As A429WordNotify) As Integer
    End Function
    ''' <summary>
    ''' notify_func is marshalled as a native function pointer built from the delegate.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A429TxNotify(ByVal handle As AF_HANDLE, ByVal notify_func As A429WordNotify) As Integer
    End Function

#End Region

    ''' <summary>
    ''' ALL is the three error bits together, 1 Or 2 Or 4 = 7.
    ''' </summary>
    Public Enum AF_A429RXERROR
        ''' <summary>
        ''' PARITY, BITCOUNT and ENCODING each take one bit, so any subset of them can be OR-ed.
        ''' </summary>
        AF_A429RXERROR_PARITY = &H1
        AF_A429RXERROR_BITCOUNT = &H2
        AF_A429RXERROR_ENCODING = &H4
        AF_A429RXERROR_ALL = (&H1 Or &H2 Or &H4)
    End Enum
    ''' <summary>
    ''' ALL is the five error bits together, &amp;H1F = 31.
    ''' </summary>
    Public Enum AF_1553BMERROR
        ''' <summary>
        ''' Five single-bit flags; for example MANCHESTER Or MSG_ERROR_SET is &amp;HA, which is 10.
        ''' </summary>
        AF_1553BMERROR_PARITY = &H1
        AF_1553BMERROR_MANCHESTER = &H2
        AF_1553BMERROR_MISSING_STATUS_RESP = &H4
        AF_1553BMERROR_MSG_ERROR_SET = &H8
        AF_1553BMERROR_STATUS_RESP_NOT_CLEAR = &H10
        AF_1553BMERROR_ALL = (&H1 Or &H2 Or &H4 Or &H8 Or &H10)
    End Enum
#End Region
#Region "A717"
    ''' <summary>
    ''' Four UInt32 fields (16 bytes) and five UShort fields (10 bytes) make 26 bytes, rounded up to
    ''' 28 for 4-byte alignment. That 28 is the stride WAF_A717TxSetWords packs at.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_A717Word
        Dim age As UInt32
        Dim count As UInt32
        Dim last_interval As UInt32
        Dim received_at As UInt32
        ''' <summary>
        ''' subframe and index are UShort, 0 to 65535, held as 2 bytes each at offsets 16 and 18.
        ''' </summary>
        Dim subframe As UShort
        Dim index As UShort
        ''' <summary>
        ''' raw is a 16-bit unsigned field. status takes AF_A717STATUS bits, and func_ref is the
        ''' last UShort at offset 24.
        ''' </summary>
        Dim raw As UShort
        Dim status As UShort
        Dim func_ref As UShort
    End Structure

    ''' <summary>
    ''' word_rate, a 4-byte Boolean and amplitude make 12 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_A717TxParams
        Dim word_rate As Integer
        Dim external_clock As Boolean
        Dim amplitude As Integer
    End Structure
    ''' <summary>
    ''' Two UShorts make a 4-byte entry, so WAF_A717TxSetSequence packs 8 entries into 32 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_A717TxSequenceEntry
        Dim word_index As UShort
        Dim sync_pattern As UShort
    End Structure

    ''' <summary>
    ''' Four UShort barker codes take 8 bytes, then word_rate 4 and the 4-byte Boolean sync_policy
    ''' 4, for 16 bytes in all.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_A717RxParams
        Dim barker_code1 As UShort
        Dim barker_code2 As UShort
        Dim barker_code3 As UShort
        Dim barker_code4 As UShort
        Dim word_rate As Integer
        Dim sync_policy As Boolean
    End Structure
    Public Enum AF_A717STATUS
        ''' <summary>
        ''' SYNC_FOM spans two bits, values 0 to 3, so it is read with And and not compared for
        ''' equality with the mask.
        ''' </summary>
        AF_A717STATUS_SYNC_FOM = &H3
        ''' <summary>
        ''' With status &amp;H6, status And AF_A717STATUS_SYNC_FOM gives 2 and the &amp;H4 bit marks
        ''' an encoding error. Bit &amp;H8 stands apart as INPUT_SOURCE.
        ''' </summary>
        AF_A717STATUS_ENCODING_ERROR = &H4
        AF_A717STATUS_INPUT_SOURCE = &H8
    End Enum
#Region "A717 transmitter"
    ''' <summary>
    ''' Same shape as AF_A429TxSetWords, with a pointer to packed AF_A717Word records and a count.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717TxSetWords(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal word_array As IntPtr, ByVal use_raw As Boolean, ByVal word_count As Integer) As Integer
    End Function
    ''' <summary>
    ''' word is ByRef here, but the wrapper passes its own ByVal copy, so the caller's structure is
    ''' not updated.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717TxUpdateWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal word_index As Integer, ByRef word As AF_A717Word, ByVal use_raw As Boolean) As Integer
    End Function
    ''' <summary>
    ''' Unlike A429, an A717 sequence goes over as one packed array with a count, in a single call.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717TxSetSequence(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal sequence_array As IntPtr, ByVal seq_count As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717TxForceSet(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717TxLatestWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A717Word) As Integer
    End Function
    ''' <summary>
    ''' params is ByRef, and WAF_A717TxChannelParams also takes it ByRef, so anything the driver
    ''' writes reaches the caller.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717TxChannelParams(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef params As AF_A717TxParams) As Integer
    End Function
    ''' <summary>
    ''' As with A429, enable comes before timingset in this call.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717TxEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean, ByVal timingset As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717TxLogFilterWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A717Word, ByVal log As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717TxLogFilterAll(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log As Integer) As Integer
    End Function
    ''' <summary>
    ''' state is an Integer here, where the A429 equivalent takes a Boolean.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717TxSetOutput(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal state As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717TxOutputsReset(ByVal handle As AF_HANDLE, ByVal channel As Integer) As Integer
    End Function
#End Region
#Region "A717 Reciever"
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717RxLatestWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A717Word) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717RxEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean) As Integer
    End Function
    ''' <summary>
    ''' The receive-side word filter takes a Boolean log, the transmit side an Integer.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717RxLogFilterWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A717Word, ByVal log As Boolean) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717RxLogFilterAll(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log As Integer) As Integer
    End Function
    ''' <summary>
    ''' params is ByRef in the declaration. WAF_A717RxChannelParams takes it ByVal, so values
    ''' written back stay in the wrapper.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_A717RxChannelParams(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef params As AF_A717RxParams) As Integer
    End Function
#End Region

#End Region
#Region "ms 1553"

    ''' <summary>
    ''' A UInt32 and a UInt16 make 6 bytes, padded to 8 for 4-byte alignment.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_1553BCParams
        Dim minor_cycle_period As UInt32
        Dim img As UInt16
    End Structure

    ''' <summary>
    ''' dataword0 to dataword31 lay out 32 inline AF_1553DataWord entries, the most a 1553 message
    ''' carries. Their count and order fix the native size, so none may be dropped or reordered.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> Structure AF_1553BCMsg
        ''' <summary>
        ''' rt2rt is a 4-byte BOOL. Together with words (4), two 20-byte command words (40) and 32
        ''' four-byte data words (128), the whole message is 176 bytes.
        ''' </summary>
        Dim rt2rt As Boolean
        ''' <summary>
        ''' words is unsigned and separate from the 32 fixed data-word slots, which are always sent
        ''' in full.
        ''' </summary>
        Dim words As UInt32
        ''' <summary>
        ''' cw1 and cw2 are both inline 20-byte AF_1553CommandWord values. cw2 always takes up
        ''' space, whatever rt2rt holds.
        ''' </summary>
        Dim cw1 As AF_1553CommandWord
        Dim cw2 As AF_1553CommandWord
        Dim dataword0 As AF_1553DataWord
        Dim dataword1 As AF_1553DataWord
        Dim dataword2 As AF_1553DataWord
        Dim dataword3 As AF_1553DataWord
        Dim dataword4 As AF_1553DataWord
        Dim dataword5 As AF_1553DataWord
        Dim dataword6 As AF_1553DataWord
        Dim dataword7 As AF_1553DataWord
        Dim dataword8 As AF_1553DataWord
        Dim dataword9 As AF_1553DataWord
        Dim dataword10 As AF_1553DataWord
        Dim dataword11 As AF_1553DataWord
        Dim dataword12 As AF_1553DataWord
        Dim dataword13 As AF_1553DataWord
        Dim dataword14 As AF_1553DataWord
        Dim dataword15 As AF_1553DataWord
        Dim dataword16 As AF_1553DataWord
        Dim dataword17 As AF_1553DataWord
        Dim dataword18 As AF_1553DataWord
        Dim dataword19 As AF_1553DataWord
        Dim dataword20 As AF_1553DataWord
        Dim dataword21 As AF_1553DataWord
        Dim dataword22 As AF_1553DataWord
        Dim dataword23 As AF_1553DataWord
        Dim dataword24 As AF_1553DataWord
        Dim dataword25 As AF_1553DataWord
        Dim dataword26 As AF_1553DataWord
        Dim dataword27 As AF_1553DataWord
        Dim dataword28 As AF_1553DataWord
        Dim dataword29 As AF_1553DataWord
        Dim dataword30 As AF_1553DataWord
        Dim dataword31 As AF_1553DataWord
    End Structure

    ''' <summary>
    ''' rt, txrx (a 4-byte BOOL), subaddress and dataword_count make 16 bytes, then raw and status
    ''' add 2 each, for 20 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_1553CommandWord
        Dim rt As Integer
        Dim txrx As Boolean
        Dim subaddress As Integer
        Dim dataword_count As Integer
        '__AF_IMPL: ushort
        Dim raw As UInt16
        ''' <summary>
        ''' status follows raw as a second UInt16. The two together fill the last 4 bytes of the
        ''' record.
        ''' </summary>
        Dim status As UInt16
    End Structure

    ''' <summary>
    ''' One data word is a UInt16 and an Int16, 4 bytes in all. The double-word wrappers rely on
    ''' this stride.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_1553DataWord
        '__AF_IMPL: ushort
        Dim word As UInt16
        ''' <summary>
        ''' status is signed, unlike word, so values at or above &amp;H8000 read as negative here.
        ''' </summary>
        Dim status As Int16
    End Structure

    ''' <summary>
    ''' The layout totals 240 bytes: 16 for the four counters, 8 for rt and subaddress, 20 for
    ''' command, 4 for dataword_count, 128 for the data words, 4 for status_info, 56 for status and
    ''' 2 for message_status, plus 2 bytes of padding.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> Structure AF_1553Msg_Receive_Mod
        Dim age As UInt32
        Dim count As UInt32
        Dim last_interval As UInt32
        Dim received_at As UInt32
        Dim rt As Integer
        Dim subaddress As Integer
        Dim command As AF_1553CommandWord
        ''' <summary>
        ''' dataword_count is an Integer held apart from the 32 data-word slots that always follow
        ''' it.
        ''' </summary>
        Dim dataword_count As Integer
        Dim dataword0 As AF_1553DataWord
        Dim dataword1 As AF_1553DataWord
        Dim dataword2 As AF_1553DataWord
        Dim dataword3 As AF_1553DataWord
        Dim dataword4 As AF_1553DataWord
        Dim dataword5 As AF_1553DataWord
        Dim dataword6 As AF_1553DataWord
        Dim dataword7 As AF_1553DataWord
        Dim dataword8 As AF_1553DataWord
        Dim dataword9 As AF_1553DataWord
        Dim dataword10 As AF_1553DataWord
        Dim dataword11 As AF_1553DataWord
        Dim dataword12 As AF_1553DataWord
        Dim dataword13 As AF_1553DataWord
        Dim dataword14 As AF_1553DataWord
        Dim dataword15 As AF_1553DataWord
        Dim dataword16 As AF_1553DataWord
        Dim dataword17 As AF_1553DataWord
        Dim dataword18 As AF_1553DataWord
        Dim dataword19 As AF_1553DataWord
        Dim dataword20 As AF_1553DataWord
        Dim dataword21 As AF_1553DataWord
        Dim dataword22 As AF_1553DataWord
        Dim dataword23 As AF_1553DataWord
        Dim dataword24 As AF_1553DataWord
        Dim dataword25 As AF_1553DataWord
        Dim dataword26 As AF_1553DataWord
        Dim dataword27 As AF_1553DataWord
        Dim dataword28 As AF_1553DataWord
        Dim dataword29 As AF_1553DataWord
        Dim dataword30 As AF_1553DataWord
        Dim dataword31 As AF_1553DataWord
        ''' <summary>
        ''' status_info is an Integer. AF_1553STATUSINFO names the values 0, 1 and 2.
        ''' </summary>
        Dim status_info As Integer
        Dim status As AF_1553StatusWord
        Dim message_status As Short
    End Structure

    ''' <summary>
    ''' The layout totals 320 bytes. Compared with the receive form it adds command_rx_valid (4), a
    ''' second 20-byte command word and a 56-byte status_tx before the data words.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> Structure AF_1553Msg_Transmit_Mod
        Dim age As UInt32
        Dim count As UInt32
        Dim last_interval As UInt32
        Dim received_at As UInt32
        Dim rt As Integer
        Dim subaddress As Integer
        ''' <summary>
        ''' command_rx_valid is a 4-byte BOOL placed before command_rx.
        ''' </summary>
        Dim command_rx_valid As Boolean
        Dim command_rx As AF_1553CommandWord
        Dim command_tx As AF_1553CommandWord
        Dim status_tx As AF_1553StatusWord
        Dim dataword_count As Integer
        Dim dataword0 As AF_1553DataWord
        Dim dataword1 As AF_1553DataWord
        Dim dataword2 As AF_1553DataWord
        Dim dataword3 As AF_1553DataWord
        Dim dataword4 As AF_1553DataWord
        Dim dataword5 As AF_1553DataWord
        Dim dataword6 As AF_1553DataWord
        Dim dataword7 As AF_1553DataWord
        Dim dataword8 As AF_1553DataWord
        Dim dataword9 As AF_1553DataWord
        Dim dataword10 As AF_1553DataWord
        Dim dataword11 As AF_1553DataWord
        Dim dataword12 As AF_1553DataWord
        Dim dataword13 As AF_1553DataWord
        Dim dataword14 As AF_1553DataWord
        Dim dataword15 As AF_1553DataWord
        Dim dataword16 As AF_1553DataWord
        Dim dataword17 As AF_1553DataWord
        Dim dataword18 As AF_1553DataWord
        Dim dataword19 As AF_1553DataWord
        Dim dataword20 As AF_1553DataWord
        Dim dataword21 As AF_1553DataWord
        Dim dataword22 As AF_1553DataWord
        Dim dataword23 As AF_1553DataWord
        Dim dataword24 As AF_1553DataWord
        Dim dataword25 As AF_1553DataWord
        Dim dataword26 As AF_1553DataWord
        Dim dataword27 As AF_1553DataWord
        Dim dataword28 As AF_1553DataWord
        Dim dataword29 As AF_1553DataWord
        Dim dataword30 As AF_1553DataWord
        Dim dataword31 As AF_1553DataWord
        Dim status_rx_info As Integer
        Dim status_rx As AF_1553StatusWord
        Dim message_status As Short
    End Structure

    ''' <summary>
    ''' The mode form carries one data word instead of 32. It totals 116 bytes: 28 before command,
    ''' 20 for command, 4 for dataword, 4 for status_info, 56 for status, 2 for message_status and 2
    ''' of padding.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> Structure AF_1553Msg_Mode
        Dim age As UInt32
        Dim count As UInt32
        Dim last_interval As UInt32
        Dim received_at As UInt32
        Dim rt As Integer
        Dim mode_code As Integer
        ''' <summary>
        ''' direction is a 4-byte BOOL sitting between mode_code and command.
        ''' </summary>
        Dim direction As Boolean
        Dim command As AF_1553CommandWord
        Dim dataword As AF_1553DataWord
        Dim status_info As Integer
        Dim status As AF_1553StatusWord
        Dim message_status As Short
    End Structure

    ''' <summary>
    ''' Each status bit is held as its own Integer field. raw keeps the 16-bit word as it was on the
    ''' bus.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_1553StatusWord
        ''' <summary>
        ''' clear is a 4-byte BOOL, then twelve Integer flag fields and the two UInt16 fields, for 4
        ''' + 48 + 4 = 56 bytes.
        ''' </summary>
        Dim clear As Boolean
        Dim rt As Integer
        Dim message_error As Integer
        Dim instrumentation As Integer
        Dim service_request As Integer
        Dim reserved1 As Integer
        Dim reserved2 As Integer
        Dim reserved3 As Integer
        Dim broadcast_received As Integer
        Dim busy As Integer
        Dim subsystem_flag As Integer
        Dim dbc_acceptance As Integer
        Dim terminal_flag As Integer
        ' __AF_IMPL: ushort
        Dim raw As UInt16
        ''' <summary>
        ''' status is a second UInt16 after raw.
        ''' </summary>
        Dim status As UInt16
    End Structure
    ''' <summary>
    ''' Sixteen UInt32 fields make 64 bytes. The eight a_ fields and the eight b_ fields mirror each
    ''' other in the same order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Ansi)> _
    Structure AF_1553RTInfo
        Dim a_rx_cmd_count As UInt32
        Dim a_rx_cmd_age As UInt32
        Dim a_tx_cmd_count As UInt32
        Dim a_tx_cmd_age As UInt32
        Dim a_status_clear_count As UInt32
        Dim a_status_clear_age As UInt32
        Dim a_status_error_count As UInt32
        Dim a_status_error_age As UInt32
        Dim b_rx_cmd_count As UInt32
        Dim b_rx_cmd_age As UInt32
        Dim b_tx_cmd_count As UInt32
        Dim b_tx_cmd_age As UInt32
        Dim b_status_clear_count As UInt32
        Dim b_status_clear_age As UInt32
        Dim b_status_error_count As UInt32
        Dim b_status_error_age As UInt32
    End Structure

    ''' <summary>
    ''' RX, TX and MODE are 0, 1 and 2, the type codes the BM wrappers pass; the order must be kept.
    ''' </summary>
    Enum AF_1553MSGTYPE
        ''' <summary>
        ''' RX is 0, TX 1 and MODE 2, as the BM wrappers pass them.
        ''' </summary>
        AF_1553MSGTYPE_RX
        AF_1553MSGTYPE_TX
        AF_1553MSGTYPE_MODE
    End Enum
    ''' <summary>
    ''' These share their values with the first members of AF_1553STATUS. Both enums must keep 3 as
    ''' the mask and 0 to 3 as the word kinds.
    ''' </summary>
    Enum AF_1553STATUS_TYPE
        AF_1553STATUS_MASK = 3
        AF_1553STATUS_1STCMD = 0
        AF_1553STATUS_2NDCMD = 1
        AF_1553STATUS_STATUS = 2
        AF_1553STATUS_DATA = 3
    End Enum
    Enum AF_1553STATUSINFO 'Is being taken from the enum AF_1553STATUS
        ''' <summary>
        ''' Only the numbers 0, 1 and 2 carry over from AF_1553STATUS_TYPE. Renumbering that enum
        ''' would silently change these three.
        ''' </summary>
        AF_1553STATUSINFO_PRESENT = AF_1553STATUS_TYPE.AF_1553STATUS_1STCMD
        ''' <summary>
        ''' NA takes 1 from AF_1553STATUS_2NDCMD, and MISSING takes 2 from AF_1553STATUS_STATUS.
        ''' </summary>
        AF_1553STATUSINFO_NA = AF_1553STATUS_TYPE.AF_1553STATUS_2NDCMD
        AF_1553STATUSINFO_MISSING = AF_1553STATUS_TYPE.AF_1553STATUS_STATUS
    End Enum
    Enum AF_1553STATUS
        ''' <summary>
        ''' The low two bits, taken with AF_1553STATUS_TYPE_MASK, say which word this is; the higher
        ''' values are single-bit flags. For example, &amp;H2A And 3 = 2 is a status word, and the
        ''' remaining &amp;H28 is PARITY_ERROR plus BUS_B.
        ''' </summary>
        AF_1553STATUS_TYPE_MASK = 3
        ''' <summary>
        ''' A value such as &amp;H13 gives 3 after And AF_1553STATUS_TYPE_MASK, which is a data
        ''' word, and the remaining &amp;H10 marks a Manchester error.
        ''' </summary>
        AF_1553STATUS_1STCMD = 0
        AF_1553STATUS_2NDCMD = 1
        AF_1553STATUS_STATUS = 2
        AF_1553STATUS_DATA = 3
        ''' <summary>
        ''' SUPERCEDING is bit 2, 4, just above the two-bit type field.
        ''' </summary>
        AF_1553STATUS_SUPERCEDING = 4
        AF_1553STATUS_PARITY_ERROR = 8
        AF_1553STATUS_MANCHESTER_ERROR = &H10
        AF_1553STATUS_BUS_B = &H20
    End Enum

#Region "AF_1553BC"
    ''' <summary>
    ''' [set] is bracketed because Set is a VB keyword. It is a plain Integer argument.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BCEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean, ByVal [set] As Integer) As Integer
    End Function
    ''' <summary>
    ''' ClearMessages clears by channel and set; no message reference is involved.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
   Private Shared Function AF_1553BCClearMessages(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer) As Integer
    End Function
    ''' <summary>
    ''' msg is ByRef in both directions, and reference is written back through ByRef.
    ''' WAF_1553BCCreateMessage passes both straight from its caller.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
  Private Shared Function AF_1553BCCreateMessage(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer, ByRef msg As AF_1553BCMsg, ByRef reference As Integer) As Integer
    End Function
    ''' <summary>
    ''' params is ByRef, and the wrapper also takes it ByRef, so driver changes reach the caller.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
 Private Shared Function AF_1553BCSetParams(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer, ByRef params As AF_1553BCParams) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
Private Shared Function AF_1553BCSequenceBegin(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer) As Integer
    End Function
    ''' <summary>
    ''' SequenceAdd takes a message reference and a bus_b BOOL but no set, unlike SequenceBegin.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
Private Shared Function AF_1553BCSequenceAdd(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal msg_ref As Integer, ByVal bus_b As Boolean) As Integer
    End Function
    ''' <summary>
    ''' SequenceEndMinor and SequenceEnd take only the handle and channel.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BCSequenceEndMinor(ByVal handle As AF_HANDLE, ByVal channel As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BCSequenceEnd(ByVal handle As AF_HANDLE, ByVal channel As Integer) As Integer
    End Function
    ''' <summary>
    ''' dw is one 4-byte AF_1553DataWord passed by address.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BCUpdateWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal reference As Integer, ByVal index As Integer, ByRef dw As AF_1553DataWord) As Integer
    End Function
    ''' <summary>
    ''' dw is a pointer to an 8-byte block holding two data words back to back.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BCUpdateDoubleWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal reference As Integer, ByVal index As Integer, ByVal dw As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' AF_1553BCSet, AF_1553BCSetSequence and AF_1553BCSetMessages share the same handle, channel
    ''' and set signature.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BCSet(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BCSetSequence(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BCSetMessages(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer) As Integer
    End Function
#End Region

#Region "AF_1553BM"
    ''' <summary>
    ''' These three overloads differ only in the structure passed ByRef. The type Integer must match
    ''' the structure the caller picked, which the _Receive, _Transmit and _Mode wrappers keep
    ''' paired.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BMLatestMessage(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal type As Integer, ByRef message As AF_1553Msg_Receive_Mod) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
  Private Shared Function AF_1553BMLatestMessage(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal type As Integer, ByRef message As AF_1553Msg_Transmit_Mod) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
  Private Shared Function AF_1553BMLatestMessage(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal type As Integer, ByRef message As AF_1553Msg_Mode) As Integer
    End Function
    ''' <summary>
    ''' enable is a 4-byte BOOL parameter.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BMEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BMLogFilterAll(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log As Integer) As Integer
    End Function
    ''' <summary>
    ''' The LogFilterMessage overloads repeat the LatestMessage pairing, with a log BOOL added.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BMLogFilterMessage(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal type As Integer, ByRef message As AF_1553Msg_Receive_Mod, ByVal log As Boolean) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
Private Shared Function AF_1553BMLogFilterMessage(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal type As Integer, ByRef message As AF_1553Msg_Transmit_Mod, ByVal log As Boolean) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
Private Shared Function AF_1553BMLogFilterMessage(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal type As Integer, ByRef message As AF_1553Msg_Mode, ByVal log As Boolean) As Integer
    End Function
#End Region

#Region "AF_1553RT"
    ''' <summary>
    ''' resp_time is an 8-byte Double passed by value.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
  Private Shared Function AF_1553RTResponseTime(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal resp_time As Double) As Integer
    End Function
    ''' <summary>
    ''' willacceptDBC is a 4-byte BOOL, and rt and subaddress are Integers.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
  Private Shared Function AF_1553RTParams(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal subaddress As Integer, ByVal willacceptDBC As Boolean) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553RTSet(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal [set] As Integer) As Integer
    End Function
    ''' <summary>
    ''' bus_a and bus_b are separate BOOLs, so the two buses are switched independently in one call.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
Private Shared Function AF_1553RTEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal bus_a As Boolean, ByVal bus_b As Boolean) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
 Private Shared Function AF_1553RTDisableAll(ByVal handle As AF_HANDLE, ByVal channel As Integer) As Integer
    End Function
    ''' <summary>
    ''' RTStatus takes no rt argument, only the channel, and fills a 56-byte AF_1553StatusWord.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
Private Shared Function AF_1553RTStatus(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef sw As AF_1553StatusWord) As Integer
    End Function
    ''' <summary>
    ''' words is a count and dw is a pointer to packed 4-byte data words.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
Private Shared Function AF_1553RTData(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal [set] As Integer, ByVal sa As Integer, ByVal words As Integer, ByVal dw As IntPtr) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
 Private Shared Function AF_1553RTClearData(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal [set] As Integer) As Integer
    End Function
    ''' <summary>
    ''' dw is passed ByRef for a single word, addressed by rt, set, sa and index.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553RTUpdateWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal [set] As Integer, ByVal sa As Integer, ByVal index As Integer, ByRef dw As AF_1553DataWord) As Integer
    End Function
    ''' <summary>
    ''' The double-word form takes a pointer to two packed words, as in the BC version.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553RTUpdateDoubleWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal [set] As Integer, ByVal sa As Integer, ByVal index As Integer, ByVal dw As IntPtr) As Integer
    End Function
#End Region


    ''' <summary>
    ''' rt_info is filled as a 64-byte AF_1553RTInfo.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553BMLatestRTInfo(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByRef rt_info As AF_1553RTInfo) As Integer
    End Function

    ''' <summary>
    ''' value is a ByRef UInt32. WAF_1553GetChannelProperty widens it for its caller.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_1553GetChannelProperty(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal prop As Integer, ByRef value As UInt32) As Integer
    End Function

#End Region
#End Region

#Region "Function control"
    ' Function control - these functions are available to be called from a trigger function as defined by the device ASW
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_FuncParameters(ByVal handle As AF_HANDLE, ByVal func_no As Integer, ByVal mask As Integer, ByVal enabled As Boolean, ByVal Logged As Boolean) As Integer
    End Function
    ''' <summary>
    ''' data_array is a pointer to length packed Int32 values.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
   Private Shared Function AF_FuncData(ByVal handle As AF_HANDLE, ByVal func_no As Integer, ByVal data_array As IntPtr, ByVal length As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
   Private Shared Function AF_ClearFuncData(ByVal handle As AF_HANDLE, ByVal func_no As Integer) As Integer
    End Function
    ''' <summary>
    ''' func_repetition is a plain Integer passed with the function number.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
   Private Shared Function AF_FuncNudge(ByVal handle As AF_HANDLE, ByVal func_no As Integer, ByVal func_repetition As Integer) As Integer
    End Function
    ' Notify
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_FuncNotify(ByVal handle As AF_HANDLE, ByVal notify_func As FuncNotify) As Integer
    End Function
#End Region

#Region "USB"
    ''' <summary>
    ''' buf is a raw pointer and length a byte count. The wrappers copy managed bytes into unmanaged
    ''' memory first.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_USB_WriteLocked(ByVal handle As AF_HANDLE, ByVal buf As IntPtr, ByVal length As Integer) As Integer
    End Function
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_USB_WriteBuffered(ByVal handle As AF_HANDLE, ByVal buf As IntPtr, ByVal length As Integer) As Integer
    End Function
    ''' <summary>
    ''' WriteFlush takes only the handle.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_USB_WriteFlush(ByVal handle As AF_HANDLE) As Integer
    End Function
    ''' <summary>
    ''' buf is a raw pointer. WAF_USB_Read passes the address of the pinned managed array, so the
    ''' driver writes into that array directly.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_USB_Read(ByVal handle As AF_HANDLE, ByVal buf As IntPtr, ByVal length As Integer) As Integer
    End Function
#End Region



#End Region


#Region "Extended functions"
    ''' <summary>
    ''' start is a 4-byte BOOL parameter.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_EXT_TrafficGenerator(ByVal handle As AF_HANDLE, ByVal start As Boolean) As Integer
    End Function

    ''' <summary>
    ''' tickdivide is a Byte, so only 0 to 255 can be passed.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_EXT_SetTimerResolution(ByVal handle As AF_HANDLE, ByVal granularity As Double, ByVal tickdivide As Byte) As Integer
    End Function

    ''' <summary>
    ''' mode is an Int16, a 2-byte value, in both the Rx and Tx high-speed calls.
    ''' </summary>
    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_EXT_SetARINCRxHiSpeed(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal mode As Int16) As Integer
    End Function

    <DllImport("soar.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function AF_EXT_SetARINCTxHiSpeed(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal mode As Int16) As Integer
    End Function
#End Region

#Region "Wrapper functions"
    ''' <summary>
    ''' Most wrappers below forward to the native call unchanged. Callers in this class treat a
    ''' nonzero result as failure, such as one of the negative AF_ERROR codes.
    ''' </summary>
    Shared Function WAF_ResetDevice(ByVal handle As AF_HANDLE) As Integer
        ' Result is declared without a value, so it holds 0 until the call returns.
        Dim Result As Integer
        Result = AF_ResetDevice(handle)
        Return Result
    End Function

    ''' <summary>
    ''' Copies a native array of AF_DevInfo records into devs. count is ByRef both ways: on entry it
    ''' sizes the buffer, and on return it is the number of records copied.
    ''' </summary>
    Shared Function WAF_EnumDevices(ByRef devs() As AF_DevInfo, ByRef count As Int32) As Integer
        ' d walks through the records while p keeps the start of the block, so the block can still
        ' be freed after d has moved.
        Dim i As Integer
        Dim d As IntPtr
        Dim p As IntPtr
        Dim Result As Integer
        ' With a zero count no buffer is allocated and a null pointer is passed, so the call only
        ' reports back through count.
        If count = 0 Then
            ' New IntPtr(0) is the zero pointer.
            d = New IntPtr(0)
            p = d
        Else
            ' The block is count records of Marshal.SizeOf bytes each, so a count of 4 allocates 4
            ' × 336 = 1344 bytes. devs must already have an element 0, because it is read for the
            ' size.
            p = Marshal.AllocCoTaskMem(count * Marshal.SizeOf(devs(0)))
            d = p
        End If
        ' Any exception from the native call, such as DllNotFoundException when soar.dll cannot be
        ' loaded, is turned into a return of -1 and nothing is copied.
        Try
            ' count is passed ByRef, so the value the driver writes back replaces the caller's
            ' count and drives the copy loop below.
            Result = AF_EnumDevices(p, count)
        Catch ex As Exception
            ' With a zero count, p is the zero pointer, and FreeCoTaskMem does nothing for it.
            Marshal.FreeCoTaskMem(p)
            Return -1
        End Try
        ' And evaluates both sides, with no short-circuit; neither side can throw here. devs must
        ' hold at least count elements for the loop to stay in range.
        If count > 0 And devs Is Nothing = False Then
            For i = 0 To count - 1
                ' blank is a default record. It is overwritten on the next line by the copied one.
                Dim blank As New AF_DevInfo
                devs(i) = blank
                ' PtrToStructure copies the fixed-size strings and arrays out into managed memory,
                ' so the native record is no longer needed after this line.
                devs(i) = Marshal.PtrToStructure(d, GetType(AF_DevInfo))
                ' DestroyStructure releases anything the marshaller allocated for this record
                ' before the pointer moves on to the next one.
                Marshal.DestroyStructure(d, GetType(AF_DevInfo))
                ' Records sit back to back at Marshal.SizeOf intervals, 336 bytes each for this
                ' layout.
                d = IntPtr.Add(d, Marshal.SizeOf(devs(i)))
            Next
        End If
        ' p is freed rather than d, because d has been advanced past the last record by now.
        Marshal.FreeCoTaskMem(p)
        Return Result
    End Function
    ''' <summary>
    ''' Both arguments are ByRef, so the handle the driver writes reaches the caller's variable
    ''' directly.
    ''' </summary>
    Shared Function WAF_OpenDevice(ByRef handle As AF_HANDLE, ByRef serial As String) As Integer
        Dim Result As Integer
        ' serial is ByRef here and in the declaration, so a change the driver makes through
        ' VBByRefStr reaches the caller's string.
        Result = AF_OpenDevice(handle, serial)
        Return Result
    End Function
    ''' <summary>
    ''' The handle is passed ByVal, so the caller's copy keeps its value after closing.
    ''' </summary>
    Shared Function WAF_CloseHandle(ByVal handle As AF_HANDLE) As Integer
        Dim Result As Integer
        Result = AF_CloseHandle(handle)
        Return Result
    End Function
    Shared Function WAF_StartTest(ByVal handle As AF_HANDLE, ByVal logfile As String, ByVal initial_logging As Boolean) As Integer
        Dim Result As Integer
        ' logfile reaches the driver through VBByRefStr, but the wrapper takes it ByVal, so any
        ' change the driver makes stays in this local copy.
        Result = AF_StartTest(handle, logfile, initial_logging)
        Return Result
    End Function
    ''' <summary>
    ''' The Boolean running is produced from the driver's UInt32 in the If below.
    ''' </summary>
    Shared Function WAF_ReconnectTest(ByVal handle As AF_HANDLE, ByRef running As Boolean) As Integer
        Dim temp As UInt32
        Dim Result As Integer
        ' temp is preset to 0, so any nonzero value written back means running and a call that
        ' writes nothing reports not running.
        temp = 0
        Result = AF_ReconnectTest(handle, temp)
        If temp = 0 Then
            running = False
        Else
            running = True
        End If
        Return Result
    End Function
    ''' <summary>
    ''' TestRunStatus reports through the same UInt32-to-Boolean mapping as reconnecting.
    ''' </summary>
    Shared Function WAF_TestRunStatus(ByVal handle As AF_HANDLE, ByRef running As Boolean) As Integer
        Dim temp As UInt32
        Dim Result As Integer
        ' Same mapping as WAF_ReconnectTest: zero is not running and anything else is running.
        temp = 0
        Result = AF_TestRunStatus(handle, temp)
        If temp = 0 Then
            running = False
        Else
            running = True
        End If
        Return Result
    End Function
    ''' <summary>
    ''' StopTest, DisconnectTest, LatestBegin and LatestEnd forward the handle and return the code
    ''' unchanged.
    ''' </summary>
    Shared Function WAF_StopTest(ByVal handle As AF_HANDLE) As Integer
        Dim Result As Integer
        Result = AF_StopTest(handle)
        Return Result
    End Function
    Shared Function WAF_DisconnectTest(ByVal handle As AF_HANDLE) As Integer
        Dim Result As Integer
        Result = AF_DisconnectTest(handle)
        Return Result
    End Function
    ''' <summary>
    ''' logfile is taken ByVal, so the VBByRefStr copy the driver may change stays inside this
    ''' wrapper.
    ''' </summary>
    Shared Function WAF_LogControl(ByVal handle As AF_HANDLE, ByVal logfile As String, ByVal logging As Boolean) As Integer
        Dim Result As Integer
        Result = AF_LogControl(handle, logfile, logging)
        Return Result
    End Function
    Shared Function WAF_LatestBegin(ByVal handle As AF_HANDLE) As Integer
        Dim Result As Integer
        Result = AF_LatestBegin(handle)
        Return Result
    End Function
    Shared Function WAF_LatestEnd(ByVal handle As AF_HANDLE) As Integer
        Dim Result As Integer
        Result = AF_LatestEnd(handle)
        Return Result
    End Function
    ''' <summary>
    ''' All four counters are ByRef at both levels, so the driver writes into the caller's
    ''' variables.
    ''' </summary>
    Shared Function WAF_ReadCounters(ByVal handle As AF_HANDLE, ByRef ticks As UInt32, ByRef errors As UInt32, ByRef panics As UInt32, ByRef msgs As UInt32) As Integer
        Dim Result As Integer
        Result = AF_ReadCounters(handle, ticks, errors, panics, msgs)
        Return Result
    End Function
    ''' <summary>
    ''' A gnm built with New AF_GNM(35) carries 36-element arrays, matching the declared SizeConst
    ''' for the round trip.
    ''' </summary>
    Shared Function WAF_GetNextMessage(ByVal Handle As AF_HANDLE, ByRef gnm As AF_GNM) As Integer
        Dim Result As Integer
        Result = AF_GetNextMessage(Handle, gnm)
        Return Result
    End Function
    ''' <summary>
    ''' FileName is ByVal, so changes the driver makes through VBByRefStr are not returned.
    ''' </summary>
    Shared Function WAF_Debug(ByVal FileName As String) As Integer
        Dim Result As Integer
        Result = AF_Debug(FileName)
        Return Result
    End Function
#Region "Playback calls"
    ''' <summary>
    ''' FileName is ByVal, while both handles are passed through unchanged.
    ''' </summary>
    Shared Function WAF_StartPlayback(ByVal Handle As AF_HANDLE, ByVal Log_Handle As AF_HANDLE, ByVal FileName As String, ByVal Logging As Boolean) As Integer
        Dim Result As Integer
        Result = AF_StartPlayback(Handle, Log_Handle, FileName, Logging)
        Return Result
    End Function
    Shared Function WAF_PausePlayback(ByVal handle As AF_HANDLE, ByVal pause As Boolean) As Integer
        Dim Result As Integer
        Result = AF_PausePlayback(handle, pause)
        Return Result
    End Function
    Shared Function WAF_StopPlayback(ByVal handle As AF_HANDLE) As Integer
        Dim Result As Integer
        Result = AF_StopPlayback(handle)
        Return Result
    End Function
    ''' <summary>
    ''' serial and FileName are both ByVal, so neither returns any change the driver makes.
    ''' </summary>
    Shared Function WAF_UpdateFirmware(ByVal serial As String, ByVal FileName As String) As Integer
        Dim Result As Integer
        Result = AF_UpdateFirmware(serial, FileName)
        Return Result
    End Function
    Shared Function WAF_SetPlaybackIMG(ByVal handle As AF_HANDLE, ByVal img As Integer) As Integer
        Dim Result As Integer
        Result = AF_SetPlaybackIMG(handle, img)
        Return Result
    End Function
#End Region
#Region "Property Calls Wrapper Function"
    ''' <summary>
    ''' Value is an Object whose boxed type follows the branch taken: Double, Integer, Long or
    ''' String. Size is ByVal, so the size the driver writes stays in this wrapper.
    ''' </summary>
    Shared Function WAF_PropValue(ByVal handle As AF_HANDLE, ByVal Key As String, ByVal type As AF_PROP, ByRef Value As Object, Optional ByVal Size As Int32 = 0) As Integer

        ' buf starts as the zero pointer, which is what the first string call sends.
        Dim buf As IntPtr
        Dim ret_dbl As Double
        Dim ret_int32 As Integer
        Dim ret_uint32 As UInt32
        ' Result stays 0 for any type that matches no case.
        Dim Result As Int32
        ' Any other type matches no case, including AF_PROP_CONTAINER and any value with
        ' AF_PROP_FLAG_ARRAY set. Then nothing is called, Value is left untouched and 0 is
        ' returned.
        Select Case type
            ' ret_dbl is a Double, so VB binds the Double overload and the driver writes 8 bytes.
            Case AF_PROP.AF_PROP_DOUBLE
                Result = AF_PropValue(handle, Key, CInt(type), ret_dbl, Size)
                Value = ret_dbl
            Case AF_PROP.AF_PROP_INT
                ' ret_int32 binds the Int32 overload, and the boxed Integer is stored in Value.
                Result = AF_PropValue(handle, Key, CInt(type), ret_int32, Size)
                Value = ret_int32
            Case AF_PROP.AF_PROP_UINT32
                Result = AF_PropValue(handle, Key, CInt(type), ret_uint32, Size)
                ' The value is widened to Long so results above Int32.MaxValue stay positive
                ' inside the Object; for example 4294967295 stays 4294967295 instead of becoming
                ' -1.
                Value = CLng(ret_uint32)
            Case AF_PROP.AF_PROP_STRING
                ' This first call passes a zero pointer and its result is discarded. Only the Size
                ' it writes back is used, to allocate the buffer for the second call.
                AF_PropValue(handle, Key, CInt(type), buf, Size)
                ' The buffer is exactly the Size the driver reported, so a reported size of 16
                ' allocates 16 bytes for the second call to write into.
                buf = Marshal.AllocCoTaskMem(Size)
                Result = AF_PropValue(handle, Key, CInt(type), buf, Size)
                ' PtrToStringAnsi reads up to the first null byte in the buffer.
                Value = Marshal.PtrToStringAnsi(buf)
                ' The buffer is freed before returning; Value already holds a managed copy of the
                ' text.
                Marshal.FreeCoTaskMem(buf)

        End Select
        Return Result
    End Function

    ''' <summary>
    ''' key is ByVal here, so any change the driver makes to it stays in the wrapper; Size goes back
    ''' to the caller.
    ''' </summary>
    Shared Function WAF_PropArraySize(ByVal handle As AF_HANDLE, ByVal key As String, ByRef Size As Integer) As Integer
        Dim Result As Integer
        Result = AF_PropArraySize(handle, key, Size)
        Return Result
    End Function
    ''' <summary>
    ''' Same pattern as WAF_PropArraySize, with a container count instead of an array length.
    ''' </summary>
    Shared Function WAF_PropContainerSize(ByVal handle As AF_HANDLE, ByVal key As String, ByRef Size As Integer) As Integer
        Dim Result As Integer
        Result = AF_PropContainerSize(handle, key, Size)
        Return Result
    End Function
    ''' <summary>
    ''' Index picks which child of key is described. Name and Desc come back as managed strings.
    ''' </summary>
    Shared Function WAF_PropChildKeyInfo(ByVal handle As AF_HANDLE, ByVal key As String, ByVal Index As Integer, ByRef Name As String, ByRef Type As AF_PROP, ByRef Desc As String) As Integer
        Dim tmp_name As IntPtr
        Dim tmp_desc As IntPtr
        Dim Result As Integer
        Dim tmp_type As Integer
        ' Type goes in and comes back out; the driver's value replaces the caller's even when the
        ' call fails.
        tmp_type = CInt(Type)
        ' tmp_name and tmp_desc are ByRef IntPtrs that the driver sets to its own strings.
        Result = AF_PropChildKeyInfo(handle, key, Index, tmp_name, tmp_type, tmp_desc)
        Type = CType(tmp_type, AF_PROP)
        ' Any nonzero result returns at once, leaving Name and Desc as the caller passed them.
        If Result Then Return Result
        ' The driver's pointers are only read here and not freed by this wrapper.
        Name = Marshal.PtrToStringAnsi(tmp_name)
        ' PtrToStringAnsi copies each string into managed memory, up to its null terminator.
        Desc = Marshal.PtrToStringAnsi(tmp_desc)

        Return Result
    End Function
    ''' <summary>
    ''' Same flow as WAF_PropChildKeyInfo, but for the key itself, so there is no Index or Name.
    ''' </summary>
    Shared Function WAF_PropKeyInfo(ByVal handle As AF_HANDLE, ByVal key As String, ByRef Type As AF_PROP, ByRef Desc As String) As Integer
        Dim tmp_desc As IntPtr
        Dim Result As Integer
        Dim tmp_type As Integer
        tmp_type = CInt(Type)
        Result = AF_PropKeyInfo(handle, key, tmp_type, tmp_desc)
        ' The type the driver writes is cast back to AF_PROP before Result is checked.
        Type = CType(tmp_type, AF_PROP)
        ' As in WAF_PropChildKeyInfo, a nonzero result leaves Desc unchanged while Type is still
        ' updated.
        If Result Then Return Result
        Desc = Marshal.PtrToStringAnsi(tmp_desc)

        Return Result
    End Function
#End Region


    ''' <summary>
    ''' The function has no As clause and Result is an Object, so the driver's Integer code is
    ''' returned boxed as Object.
    ''' </summary>
    Shared Function WAF_OpenLogFile(ByRef DeviceHandle As AF_HANDLE, ByVal fn As String)
        Dim tmp As IntPtr
        Dim Result As Object
        ' The path is copied into unmanaged ANSI memory and freed right after the call, so it
        ' lives only for the call.
        tmp = Marshal.StringToCoTaskMemAnsi(fn)
        ' DeviceHandle is ByRef here and in the declaration, so the handle the driver fills in
        ' reaches the caller.
        Result = AF_OpenLogfile(DeviceHandle, tmp)
        Marshal.FreeCoTaskMem(tmp)
        Return Result
    End Function
    ''' <summary>
    ''' The position is passed straight through as a UInt32.
    ''' </summary>
    Shared Function WAF_LogfileGoto(ByVal DeviceHandle As AF_HANDLE, ByVal time_ticks As UInt32) As Integer
        Dim Result As Integer
        Result = AF_LogfileGoto(DeviceHandle, time_ticks)
        Return Result
    End Function
    ''' <summary>
    ''' length is ByRef at both levels and written by the driver.
    ''' </summary>
    Shared Function WAF_LogfileLength(ByVal DeviceHandle As AF_HANDLE, ByRef length As UInt32) As Integer
        Dim Result As Integer
        Result = AF_LogfileLength(DeviceHandle, length)
        Return Result
    End Function
#Region "A429"
#Region "a429 transmitter wrappers"

    ''' <summary>
    ''' Packs word_array into one unmanaged block in element order and hands the driver a pointer
    ''' plus the element count.
    ''' </summary>
    Shared Function WAF_A429TxSetWords(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal word_array() As AF_A429Word, ByVal use_raw As Boolean) As Integer
        Dim mem As IntPtr
        Dim p As IntPtr
        Dim wsize As Integer
        Dim i As Integer
        Dim length As Integer
        Dim Result As Integer
        ' Nothing returns 0, the same code as success, without calling the driver.
        If word_array Is Nothing Then Return 0
        ' length is both the block size in elements and the word_count handed to the driver.
        length = word_array.Length
        ' Element 0 is read to size the block, so the array must hold at least one word.
        wsize = Marshal.SizeOf(word_array(0))
        ' At 44 bytes per AF_A429Word, ten words take a 440-byte block.
        mem = Marshal.AllocCoTaskMem(length * wsize)
        p = mem
        ' Each record is written at p, and p then advances by the 44-byte stride, so record i
        ' lands at offset 44 × i.
        For i = 0 To length - 1
            ' fDeleteOld is False because freshly allocated memory holds no earlier structure to
            ' release.
            Marshal.StructureToPtr(word_array(i), p, False)
            p = IntPtr.Add(p, wsize)
        Next
        Result = AF_A429TxSetWords(handle, channel, timingset, mem, use_raw, length)
        ' The block is freed as soon as the call returns, so the pointer is valid only for the
        ' duration of the call.
        Marshal.FreeCoTaskMem(mem)
        Return Result
    End Function
    ''' <summary>
    ''' word is ByVal, so the ByRef declaration works on this local copy.
    ''' </summary>
    Shared Function WAF_A429TxUpdateWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal word_index As Integer, ByVal word As AF_A429Word, ByVal use_raw As Boolean) As Integer
        Dim Result As Integer
        Result = AF_A429TxUpdateWord(handle, channel, timingset, word_index, word, use_raw)
        Return Result
    End Function
    ''' <summary>
    ''' Begin, Add, EndMinor and End are each forwarded separately, and the caller sets the order.
    ''' </summary>
    Shared Function WAF_A429TxSetSequenceBegin(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer) As Integer
        Dim Result As Integer
        Result = AF_A429TxSetSequenceBegin(handle, channel, timingset)
        Return Result
    End Function
    ''' <summary>
    ''' entry is a ByVal copy handed ByRef to the driver.
    ''' </summary>
    Shared Function WAF_A429TxSetSequenceAdd(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal entry As AF_A429TxSequenceEntry) As Integer
        Dim Result As Integer
        Result = AF_A429TxSetSequenceAdd(handle, channel, timingset, entry)
        Return Result
    End Function
    Shared Function WAF_A429TxSetSequenceEndMinor(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer) As Integer
        Dim Result As Integer
        Result = AF_A429TxSetSequenceEndMinor(handle, channel, timingset)
        Return Result
    End Function
    Shared Function WAF_A429TxSetSequenceEnd(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer) As Integer
        Dim Result As Integer
        Result = AF_A429TxSetSequenceEnd(handle, channel, timingset)
        Return Result
    End Function
    ''' <summary>
    ''' params is a ByVal copy, so driver changes do not return.
    ''' </summary>
    Shared Function WAF_A429TxSetParams(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal params As AF_A429TxParams) As Integer
        Dim Result As Integer
        Result = AF_A429TxSetParams(handle, channel, timingset, params)
        Return Result
    End Function
    Shared Function WAF_A429TxForceSet(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer) As Integer
        Dim Result As Integer
        Result = AF_A429TxForceSet(handle, channel, timingset)
        Return Result
    End Function
    ''' <summary>
    ''' word is ByRef end to end, so the latest transmitted word reaches the caller.
    ''' </summary>
    Shared Function WAF_A429TxLatestWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A429Word) As Integer
        Dim Result As Integer
        Result = AF_A429TxLatestWord(handle, channel, word)
        Return Result
    End Function
    Shared Function WAF_A429TxEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean, ByVal timingset As Integer) As Integer
        Dim Result As Integer
        Result = AF_A429TxEnable(handle, channel, enable, timingset)
        Return Result
    End Function
    ''' <summary>
    ''' log is passed as an Integer here, unlike the receive filter.
    ''' </summary>
    Shared Function WAF_A429TxLogFilterWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal word As AF_A429Word, ByVal log As Integer) As Integer
        Dim Result As Integer
        Result = AF_A429TxLogFilterWord(handle, channel, word, log)
        Return Result
    End Function
    ''' <summary>
    ''' AF_LOG widens implicitly to the Integer parameter.
    ''' </summary>
    Shared Function WAF_A429TxLogFilterAll(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log As AF_LOG) As Integer
        Dim Result As Integer
        Result = AF_A429TxLogFilterAll(handle, channel, log)
        Return Result
    End Function
    Shared Function WAF_A429TxSetOutput(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal one As Boolean) As Integer
        Dim Result As Integer
        Result = AF_A429TxSetOutput(handle, channel, one)
        Return Result
    End Function
    Shared Function WAF_A429TxOutputsReset(ByVal handle As AF_HANDLE, ByVal channel As Integer) As Integer
        Dim Result As Integer
        Result = AF_A429TxOutputsReset(handle, channel)
        Return Result
    End Function

#End Region
#Region "a429 receiver wrappers"
    ''' <summary>
    ''' word is ByRef end to end, so the latest received word reaches the caller.
    ''' </summary>
    Shared Function WAF_A429RxLatestWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A429Word) As Integer
        Dim Result As Integer
        Result = AF_A429RxLatestWord(handle, channel, word)
        Return Result
    End Function
    Shared Function WAF_A429RxEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean) As Integer
        Dim Result As Integer
        Result = AF_A429RxEnable(handle, channel, enable)
        Return Result
    End Function
    ''' <summary>
    ''' log is a Boolean here, sent as a 4-byte BOOL.
    ''' </summary>
    Shared Function WAF_A429RxLogFilterWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal word As AF_A429Word, ByVal log As Boolean) As Integer
        Dim Result As Integer
        Result = AF_A429RxLogFilterWord(handle, channel, word, log)
        Return Result
    End Function
    ''' <summary>
    ''' CInt converts AF_LOG explicitly, so DEFAULT, ALL and NONE send 0, 1 and 2.
    ''' </summary>
    Shared Function WAF_A429RxLogFilterAll(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log As AF_LOG) As Integer
        Dim Result As Integer
        Result = AF_A429RxLogFilterAll(handle, channel, CInt(log))
        Return Result
    End Function
    ''' <summary>
    ''' Both error arguments pass through unchanged as Integers.
    ''' </summary>
    Shared Function WAF_A429RxPolicy(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log_errors As Integer, ByVal latest_errors As Integer) As Integer
        Dim Result As Integer
        Result = AF_A429RxPolicy(handle, channel, log_errors, latest_errors)
        Return Result
    End Function
#End Region
#Region "notify function wrappers"
    ''' <summary>
    ''' The driver gets a function pointer for notify_func. The caller must keep the delegate
    ''' referenced for as long as it stays registered, because nothing here holds on to it.
    ''' </summary>
    Shared Function WAF_A429RxNotify(ByVal handle As AF_HANDLE, ByVal notify_func As A429WordNotify) As Integer
        Dim Result As Integer
        Result = AF_A429RxNotify(handle, notify_func)
        Return Result
    End Function
    ''' <summary>
    ''' The transmit notify has the same shape as the receive one and the same delegate type.
    ''' </summary>
    Shared Function WAF_A429TxNotify(ByVal handle As AF_HANDLE, ByVal notify_func As A429WordNotify) As Integer
        Dim Result As Integer
        Result = AF_A429TxNotify(handle, notify_func)
        Return Result
    End Function
#End Region
#End Region
#Region "A717 stuff"
#Region "transmitter"
    ''' <summary>
    ''' Same packing as WAF_A429TxSetWords at the 28-byte A717 stride, so ten words take 280 bytes.
    ''' </summary>
    Shared Function WAF_A717TxSetWords(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal word_array() As AF_A717Word, ByVal use_raw As Boolean) As Integer
        Dim mem As IntPtr
        Dim p As IntPtr
        Dim wsize As Integer
        Dim i As Integer
        Dim length As Integer
        Dim Result As Integer
        ' Nothing returns 0 without calling the driver; an empty array fails on element 0.
        If word_array Is Nothing Then Return 0
        length = word_array.Length
        wsize = Marshal.SizeOf(word_array(0))
        mem = Marshal.AllocCoTaskMem(length * wsize)
        p = mem
        For i = 0 To length - 1
            Marshal.StructureToPtr(word_array(i), p, False)
            p = IntPtr.Add(p, wsize)
        Next
        Result = AF_A717TxSetWords(handle, channel, timingset, mem, use_raw, length)
        Marshal.FreeCoTaskMem(mem)
        Return Result
    End Function
    Shared Function WAF_A717TxUpdateWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal word_index As Integer, ByVal word As AF_A717Word, ByVal use_raw As Boolean) As Integer
        ' This one returns the driver's code directly, with no Result local.
        Return AF_A717TxUpdateWord(handle, channel, timingset, word_index, word, use_raw)
    End Function
    ''' <summary>
    ''' Each entry is 4 bytes, so eight entries go over as a 32-byte block with seq_count 8. A
    ''' non-Nothing array must not be empty, because element 0 sizes the block.
    ''' </summary>
    Shared Function WAF_A717TxSetSequence(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer, ByVal sequence_array() As AF_A717TxSequenceEntry) As Integer
        Dim mem As IntPtr
        Dim p As IntPtr
        Dim wsize As Integer
        Dim i As Integer
        Dim length As Integer
        Dim Result As Integer
        ' With Nothing no call is made and Result keeps its default of 0.
        If sequence_array IsNot Nothing Then
            length = sequence_array.Length
            wsize = Marshal.SizeOf(sequence_array(0))
            mem = Marshal.AllocCoTaskMem(length * wsize)
            p = mem
            For i = 0 To length - 1
                Marshal.StructureToPtr(sequence_array(i), p, False)
                p = IntPtr.Add(p, wsize)
            Next
            Result = AF_A717TxSetSequence(handle, channel, timingset, mem, length)
            Marshal.FreeCoTaskMem(mem)
        End If

        Return Result
    End Function
    ''' <summary>
    ''' ForceSet is forwarded with its code returned unchanged.
    ''' </summary>
    Shared Function WAF_A717TxForceSet(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal timingset As Integer) As Integer
        Return AF_A717TxForceSet(handle, channel, timingset)
    End Function
    Shared Function WAF_A717TxLatestWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A717Word) As Integer
        Dim Result As Integer
        Result = AF_A717TxLatestWord(handle, channel, word)
        Return Result
    End Function
    ''' <summary>
    ''' params is ByRef at both levels, so driver output reaches the caller.
    ''' </summary>
    Shared Function WAF_A717TxChannelParams(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef params As AF_A717TxParams) As Integer
        Dim Result As Integer
        Result = AF_A717TxChannelParams(handle, channel, params)
        Return Result
    End Function
    Shared Function WAF_A717TxEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean, ByVal timingset As Integer) As Integer
        Dim Result As Integer
        Result = AF_A717TxEnable(handle, channel, enable, timingset)
        Return Result
    End Function
    Shared Function WAF_A717TxLogFilterWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal word As AF_A717Word, ByVal log As Integer) As Integer
        Return AF_A717TxLogFilterWord(handle, channel, word, log)
    End Function
    ''' <summary>
    ''' AF_LOG widens implicitly to the Integer parameter.
    ''' </summary>
    Shared Function WAF_A717TxLogFilterAll(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log As AF_LOG) As Integer
        Dim Result As Integer
        Result = AF_A717TxLogFilterAll(handle, channel, log)
        Return Result
    End Function
    ''' <summary>
    ''' state is a plain Integer, passed unchanged.
    ''' </summary>
    Shared Function WAF_A717TxSetOutput(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal state As Integer) As Integer
        Return AF_A717TxSetOutput(handle, channel, state)
    End Function
    Shared Function WAF_A717TxOutputsReset(ByVal handle As AF_HANDLE, ByVal channel As Integer) As Integer
        Return AF_A717TxOutputsReset(handle, channel)
    End Function
#End Region
#Region "reciever"
    ''' <summary>
    ''' The latest received A717 word is written into the caller's structure.
    ''' </summary>
    Shared Function WAF_A717RxLatestWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef word As AF_A717Word) As Integer
        Dim Result As Integer
        Result = AF_A717RxLatestWord(handle, channel, word)
        Return Result
    End Function
    Shared Function WAF_A717RxEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean) As Integer
        Dim Result As Integer
        Result = AF_A717RxEnable(handle, channel, enable)
        Return Result
    End Function

    ''' <summary>
    ''' log is a Boolean on the receive side.
    ''' </summary>
    Shared Function WAF_A717RxLogFilterWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal word As AF_A717Word, ByVal log As Boolean) As Integer
        Return AF_A717RxLogFilterWord(handle, channel, word, log)
    End Function
    ''' <summary>
    ''' CInt gives 0, 1 or 2 for AF_LOG.
    ''' </summary>
    Shared Function WAF_A717RxLogFilterAll(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log As AF_LOG) As Integer
        Dim Result As Integer
        Result = AF_A717RxLogFilterAll(handle, channel, CInt(log))
        Return Result
    End Function
    ''' <summary>
    ''' params is ByVal, so any driver write-back stays in this wrapper.
    ''' </summary>
    Shared Function WAF_A717RxChannelParams(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal params As AF_A717RxParams) As Integer
        Dim Result As Integer
        Result = AF_A717RxChannelParams(handle, channel, params)
        Return Result
    End Function

#End Region
#End Region
#Region "1553"
#Region "1553BC wrapper"
    ''' <summary>
    ''' [set] and enable pass through unchanged.
    ''' </summary>
    Shared Function WAF_1553BCEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean, ByVal [set] As Integer) As Integer
        Dim Result As Integer
        Result = AF_1553BCEnable(handle, channel, enable, [set])
        Return Result
    End Function
    Shared Function WAF_1553BCClearMessages(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer) As Integer
        Dim Result As Integer
        Result = AF_1553BCClearMessages(handle, channel, [set])
        Return Result
    End Function
    ''' <summary>
    ''' msg and reference are both ByRef, so the driver's output reaches the caller.
    ''' </summary>
    Shared Function WAF_1553BCCreateMessage(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer, ByRef msg As AF_1553BCMsg, ByRef reference As Integer) As Integer
        Dim Result As Integer
        Result = AF_1553BCCreateMessage(handle, channel, [set], msg, reference)
        Return Result
    End Function
    ''' <summary>
    ''' params is ByRef, so the driver can update the caller's copy.
    ''' </summary>
    Shared Function WAF_1553BCSetParams(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer, ByRef params As AF_1553BCParams) As Integer
        Dim Result As Integer
        Result = AF_1553BCSetParams(handle, channel, [set], params)
        Return Result
    End Function
    Shared Function WAF_1553BCSequenceBegin(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer) As Integer
        Dim Result As Integer
        Result = AF_1553BCSequenceBegin(handle, channel, [set])
        Return Result
    End Function
    ''' <summary>
    ''' msg_ref is an Integer of the same type that reference returns from CreateMessage.
    ''' </summary>
    Shared Function WAF_1553BCSequenceAdd(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal msg_ref As Integer, ByVal bus_b As Boolean) As Integer
        Dim Result As Integer
        Result = AF_1553BCSequenceAdd(handle, channel, msg_ref, bus_b)
        Return Result
    End Function
    Shared Function WAF_1553BCSequenceEndMinor(ByVal handle As AF_HANDLE, ByVal channel As Integer) As Integer
        Dim Result As Integer
        Result = AF_1553BCSequenceEndMinor(handle, channel)
        Return Result
    End Function
    Shared Function WAF_1553BCSequenceEnd(ByVal handle As AF_HANDLE, ByVal channel As Integer) As Integer
        Dim Result As Integer
        Result = AF_1553BCSequenceEnd(handle, channel)
        Return Result
    End Function
    ''' <summary>
    ''' dw is ByRef end to end, so the caller's word is passed by address.
    ''' </summary>
    Shared Function WAF_1553BCUpdateWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal reference As Integer, ByVal index As Integer, ByRef dw As AF_1553DataWord) As Integer
        Dim Result As Integer
        Result = AF_1553BCUpdateWord(handle, channel, reference, index, dw)
        Return Result
    End Function
    Shared Function WAF_1553BCUpdateDoubleWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal reference As Integer, ByVal index As Integer, ByRef dw1 As AF_1553DataWord, ByRef dw2 As AF_1553DataWord) As Integer
        Dim mem As IntPtr
        Dim p As IntPtr
        Dim wsize As Integer
        Dim i As Integer
        Dim length As Integer
        Dim Result As Integer
        ' Two words of 4 bytes each give an 8-byte buffer, with dw1 at offset 0 and dw2 at offset
        ' 4. The driver receives a pointer to this pair, not two separate arguments.
        Dim dws() As AF_1553DataWord = New AF_1553DataWord(1) {}
        ' dw1 goes first in the packed pair, so swapping the arguments swaps the two words.
        dws(0) = dw1
        dws(1) = dw2
        length = dws.Length
        wsize = Marshal.SizeOf(dws(0))
        mem = Marshal.AllocCoTaskMem(length * wsize)
        p = mem
        For i = 0 To length - 1
            Marshal.StructureToPtr(dws(i), p, False)
            p = IntPtr.Add(p, wsize)
        Next
        Result = AF_1553BCUpdateDoubleWord(handle, channel, reference, index, mem)
        ' The block is freed right after the call; the driver cannot keep the pointer.
        Marshal.FreeCoTaskMem(mem)
        Return Result
    End Function
    Shared Function WAF_1553BCSet(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer) As Integer
        Dim Result As Integer
        Result = AF_1553BCSet(handle, channel, [set])
        Return Result
    End Function
    Shared Function WAF_1553BCSetSequence(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer) As Integer
        Dim Result As Integer
        Result = AF_1553BCSetSequence(handle, channel, [set])
        Return Result
    End Function
    ''' <summary>
    ''' The function has no As clause and Result is an Object, so the code returns boxed.
    ''' </summary>
    Shared Function WAF_1553BCSetMessages(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal [set] As Integer)
        Dim Result As Object
        Result = AF_1553BCSetMessages(handle, channel, [set])
        Return Result
    End Function
#End Region

#Region "1553 BM wrapper"
    ''' <summary>
    ''' resp_time passes straight through as a Double.
    ''' </summary>
    Shared Function WAF_1553RTResponseTime(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal resp_time As Double) As Integer
        Dim Result As Integer
        Result = AF_1553RTResponseTime(handle, channel, resp_time)
        Return Result
    End Function
    Shared Function WAF_1553RTParams(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal subaddress As Integer, ByVal willacceptDBC As Boolean) As Integer
        Dim Result As Integer
        Result = AF_1553RTParams(handle, channel, rt, subaddress, willacceptDBC)
        Return Result
    End Function
    Shared Function WAF_1553RTSet(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal [set] As Integer) As Integer
        Dim Result As Integer
        Result = AF_1553RTSet(handle, channel, rt, [set])
        Return Result
    End Function
    ''' <summary>
    ''' bus_a and bus_b pass through unchanged as two BOOLs.
    ''' </summary>
    Shared Function WAF_1553RTEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal bus_a As Boolean, ByVal bus_b As Boolean) As Integer
        Dim Result As Integer
        Result = AF_1553RTEnable(handle, channel, rt, bus_a, bus_b)
        Return Result
    End Function
    Shared Function WAF_1553RTDisableAll(ByVal handle As AF_HANDLE, ByVal channel As Integer) As Integer
        Dim Result As Integer
        Result = AF_1553RTDisableAll(handle, channel)
        Return Result
    End Function
    ''' <summary>
    ''' sw is ByRef, so the 56-byte status word is written into the caller's structure.
    ''' </summary>
    Shared Function WAF_1553RTStatus(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef sw As AF_1553StatusWord) As Integer
        Dim Result As Integer
        Result = AF_1553RTStatus(handle, channel, sw)
        Return Result
    End Function
    Shared Function WAF_1553RTData(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal [set] As Integer, ByVal sa As Integer, ByVal words As Integer, ByVal dws() As AF_1553DataWord) As Integer
        Dim mem As IntPtr
        Dim p As IntPtr
        Dim wsize As Integer
        Dim i As Integer
        Dim length As Integer
        Dim Result As Integer
        ' dws must be non-empty, since element 0 sizes the block.
        length = dws.Length
        ' At 4 bytes per word, 32 words need a 128-byte block.
        wsize = Marshal.SizeOf(dws(0))
        mem = Marshal.AllocCoTaskMem(length * wsize)
        p = mem
        For i = 0 To length - 1
            Marshal.StructureToPtr(dws(i), p, False)
            p = IntPtr.Add(p, wsize)
        Next
        ' words is passed as given and is not compared with dws.Length; the block holds exactly
        ' dws.Length entries.
        Result = AF_1553RTData(handle, channel, rt, [set], sa, words, mem)
        Marshal.FreeCoTaskMem(mem)
        Return Result
    End Function
    Shared Function WAF_1553RTClearData(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal [set] As Integer) As Integer
        Dim Result As Integer
        Result = AF_1553RTClearData(handle, channel, rt, [set])
        Return Result
    End Function
    ''' <summary>
    ''' dw is ByRef end to end, addressed by rt, set, sa and index.
    ''' </summary>
    Shared Function WAF_1553RTUpdateWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal [set] As Integer, ByVal sa As Integer, ByVal index As Integer, ByRef dw As AF_1553DataWord) As Integer
        Dim Result As Integer
        Result = AF_1553RTUpdateWord(handle, channel, rt, [set], sa, index, dw)
        Return Result
    End Function
    Shared Function WAF_1553RTUpdateDoubleWord(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByVal [set] As Integer, ByVal sa As Integer, ByVal index As Integer, ByRef dw1 As AF_1553DataWord, ByRef dw2 As AF_1553DataWord) As Integer
        Dim mem As IntPtr
        Dim p As IntPtr
        Dim wsize As Integer
        Dim i As Integer
        Dim length As Integer
        Dim Result As Integer
        ' Same 8-byte pair layout as WAF_1553BCUpdateDoubleWord, dw1 first.
        Dim dws As AF_1553DataWord() = New SOAR.AF_1553DataWord(1) {}
        ' dw1 lands at offset 0 and dw2 at offset 4 in the block.
        dws(0) = dw1
        dws(1) = dw2
        length = dws.Length
        wsize = Marshal.SizeOf(dws(0))
        mem = Marshal.AllocCoTaskMem(length * wsize)
        p = mem
        For i = 0 To length - 1
            Marshal.StructureToPtr(dws(i), p, False)
            p = IntPtr.Add(p, wsize)
        Next
        Result = AF_1553RTUpdateDoubleWord(handle, channel, rt, [set], sa, index, mem)
        Marshal.FreeCoTaskMem(mem)
        Return Result
    End Function
#End Region
    ''' <summary>
    ''' Each of these wrappers pairs one AF_1553MSGTYPE value with its matching structure, so the
    ''' type code and the buffer layout cannot be mixed up.
    ''' </summary>
    Shared Function WAF_1553BMLatestMessage_Receive(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef message As AF_1553Msg_Receive_Mod) As Integer
        ' The enum value 0 widens to the Integer type argument, and the RX overload is chosen by
        ' the structure type.
        Return AF_1553BMLatestMessage(handle, channel, SOAR.AF_1553MSGTYPE.AF_1553MSGTYPE_RX, message)
    End Function
    Shared Function WAF_1553BMLatestMessage_Transmit(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef message As AF_1553Msg_Transmit_Mod) As Integer
        ' TX is 1 and picks the 320-byte transmit layout.
        Return AF_1553BMLatestMessage(handle, channel, SOAR.AF_1553MSGTYPE.AF_1553MSGTYPE_TX, message)
    End Function
    Shared Function WAF_1553BMLatestMessage_Mode(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByRef message As AF_1553Msg_Mode) As Integer
        ' MODE is 2 and picks the 116-byte mode layout.
        Return AF_1553BMLatestMessage(handle, channel, SOAR.AF_1553MSGTYPE.AF_1553MSGTYPE_MODE, message)
    End Function
    Shared Function WAF_1553GetChannelProperty(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal prop As Integer, ByRef value As Long) As Integer
        Dim result As Integer
        Dim ret As UInt32
        result = AF_1553GetChannelProperty(handle, channel, prop, ret)
        ' The UInt32 is widened into a Long, so values above Int32.MaxValue arrive positive.
        value = ret
        Return result
    End Function
    ''' <summary>
    ''' rtinfo is ByRef, so the 64-byte record reaches the caller.
    ''' </summary>
    Shared Function WAF_1553BMLatestRTInfo(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal rt As Integer, ByRef rtinfo As AF_1553RTInfo) As Integer
        Return AF_1553BMLatestRTInfo(handle, channel, rt, rtinfo)
    End Function
    ''' <summary>
    ''' enable is forwarded unchanged as a BOOL.
    ''' </summary>
    Shared Function WAF_1553BMEnable(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal enable As Boolean) As Integer
        Return AF_1553BMEnable(handle, channel, enable)
    End Function
    ''' <summary>
    ''' AF_LOG widens implicitly to Integer.
    ''' </summary>
    Shared Function WAF_1553BMLogFilterAll(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal log As AF_LOG) As Integer
        Return AF_1553BMLogFilterAll(handle, channel, log)
    End Function
    ''' <summary>
    ''' message is ByVal, so the driver reads a copy.
    ''' </summary>
    Shared Function WAF_1553BMLogFilterMessage_Receive(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal message As AF_1553Msg_Receive_Mod, ByVal log As Boolean) As Integer
        Return AF_1553BMLogFilterMessage(handle, channel, SOAR.AF_1553MSGTYPE.AF_1553MSGTYPE_RX, message, log)
    End Function
    Shared Function WAF_1553BMLogFilterMessage_Transmit(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal message As AF_1553Msg_Transmit_Mod, ByVal log As Boolean) As Integer
        Return AF_1553BMLogFilterMessage(handle, channel, SOAR.AF_1553MSGTYPE.AF_1553MSGTYPE_TX, message, log)
    End Function
    Shared Function WAF_1553BMLogFilterMessage_Mode(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal message As AF_1553Msg_Mode, ByVal log As Boolean) As Integer
        Return AF_1553BMLogFilterMessage(handle, channel, SOAR.AF_1553MSGTYPE.AF_1553MSGTYPE_MODE, message, log)
    End Function
#End Region
#Region "Function control wrappers"
    ''' <summary>
    ''' func_no and mask pass through unchanged. enabled and logged are converted before they reach
    ''' the BOOL parameters.
    ''' </summary>
    Shared Function WAF_FuncParameters(ByVal handle As AF_HANDLE, ByVal func_no As Integer, ByVal mask As Integer, ByVal enabled As Boolean, ByVal logged As Boolean) As Integer
        Dim Result As Integer
        Result = AF_FuncParameters(handle, func_no, mask, Val(enabled), Val(logged))
        Return Result
    End Function
    ''' <summary>
    ''' When data_array is Nothing, no call is made and 0 is returned, whatever length was given.
    ''' </summary>
    Shared Function WAF_FuncData(ByVal handle As AF_HANDLE, ByVal func_no As Integer, ByVal data_array() As Int32, ByVal length As Integer) As Integer
        Dim mem As IntPtr
        Dim p As IntPtr
        Dim wsize As Integer
        Dim i As Integer
        Dim Result As Integer
        If data_array IsNot Nothing Then
            ' When an array is given, the length argument is replaced by the array's own length.
            ' For example, five Int32 values send a 20-byte block with length 5.
            length = data_array.Length
            ' Each Int32 takes 4 bytes, which sets the stride.
            wsize = Marshal.SizeOf(data_array(0))
            mem = Marshal.AllocCoTaskMem(length * wsize)
            p = mem
            For i = 0 To length - 1
                Marshal.StructureToPtr(data_array(i), p, False)
                p = IntPtr.Add(p, wsize)
            Next
            Result = AF_FuncData(handle, func_no, mem, length)
            Marshal.FreeCoTaskMem(mem)
        End If

        Return Result
    End Function
    ''' <summary>
    ''' ClearFuncData and FuncNudge forward their arguments unchanged.
    ''' </summary>
    Shared Function WAF_ClearFuncData(ByVal handle As AF_HANDLE, ByVal func_no As Integer) As Integer
        Return AF_ClearFuncData(handle, func_no)
    End Function
    Shared Function WAF_FuncNudge(ByVal handle As AF_HANDLE, ByVal func_no As Integer, ByVal func_repetition As Integer) As Integer
        Return AF_FuncNudge(handle, func_no, func_repetition)
    End Function
#End Region

    ''' <summary>
    ''' Same lifetime rule as the A429 notify wrappers: the delegate must stay referenced while the
    ''' driver can call it.
    ''' </summary>
    Shared Function WAF_FuncNotify(ByVal handle As AF_HANDLE, ByVal notify_func As FuncNotify) As Integer
        ' The delegate goes across as a native function pointer.
        Dim Result As Integer
        Result = AF_FuncNotify(handle, notify_func)
        Return Result
    End Function
#End Region


#Region "USB Wrappers"
    ''' <summary>
    ''' The block holds exactly len bytes, so a len of 64 copies and sends 64 bytes.
    ''' </summary>
    Shared Function WAF_USB_WriteLocked(ByVal handle As AF_HANDLE, ByVal buf() As Byte, ByVal len As Integer) As Integer
        Dim Result As Integer
        Dim ptr As IntPtr = Marshal.AllocCoTaskMem(len)
        ' len must not exceed buf.Length, or Marshal.Copy throws before the driver is called.
        Marshal.Copy(buf, 0, ptr, len)
        Result = AF_USB_WriteLocked(handle, ptr, len)
        ' The copy is freed once the call returns, so the driver's pointer is valid only during
        ' the call.
        Marshal.FreeCoTaskMem(ptr)
        Return Result
    End Function

    Shared Function WAF_USB_WriteBuffered(ByVal handle As AF_HANDLE, ByVal buf() As Byte, ByVal len As Integer) As Integer
        Dim Result As Integer
        Dim ptr As IntPtr = Marshal.AllocCoTaskMem(len)
        ' Same rule as WAF_USB_WriteLocked: only the first len bytes of buf are sent.
        Marshal.Copy(buf, 0, ptr, len)
        Result = AF_USB_WriteBuffered(handle, ptr, len)
        Marshal.FreeCoTaskMem(ptr)
        Return Result
    End Function

    ''' <summary>
    ''' WriteFlush forwards the handle alone.
    ''' </summary>
    Shared Function WAF_USB_WriteFlush(ByVal handle As AF_HANDLE) As Integer
        Return AF_USB_WriteFlush(handle)
    End Function

    Shared Function WAF_USB_Read(ByVal handle As AF_HANDLE, ByVal buf() As Byte, ByVal len As Integer) As Integer
        ' Pinning keeps buf in place, so the driver writes straight into the managed array. len
        ' should be at most buf.Length.
        Dim hand As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
        Try
            Dim ptr As IntPtr = hand.AddrOfPinnedObject()
            ' The Finally runs after this Return, so the pin is released on success and on
            ' exception alike.
            Return AF_USB_Read(handle, ptr, len)
        Finally
            hand.Free()
        End Try

    End Function

#End Region
#Region "EXT Wrapper"
    ''' <summary>
    ''' start is forwarded as a BOOL.
    ''' </summary>
    Shared Function WAF_EXT_TrafficGenerator(ByVal handle As AF_HANDLE, ByVal start As Boolean) As Integer
        Return AF_EXT_TrafficGenerator(handle, start)
    End Function

    ''' <summary>
    ''' tickdivide is a Byte, so values above 255 fail to convert before this point.
    ''' </summary>
    Shared Function WAF_EXT_SetTimerResolution(ByVal handle As AF_HANDLE, ByVal granularity As Double, ByVal tickdivide As Byte) As Integer
        Return AF_EXT_SetTimerResolution(handle, granularity, tickdivide)
    End Function

    ''' <summary>
    ''' mode is a 2-byte Int16, in the Rx and Tx versions alike.
    ''' </summary>
    Shared Function WAF_EXT_SetARINCRxHiSpeed(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal mode As Int16) As Integer
        Return AF_EXT_SetARINCRxHiSpeed(handle, channel, mode)
    End Function

    Shared Function WAF_EXT_SetARINCTxHiSpeed(ByVal handle As AF_HANDLE, ByVal channel As Integer, ByVal mode As Int16) As Integer
        Return AF_EXT_SetARINCTxHiSpeed(handle, channel, mode)
    End Function
#End Region

End Class

End Namespace
