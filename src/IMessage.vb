' Common contract for bus messages: BaseLabel implements it for A429, returns BUS_TYPE.A429, and
' leaves Refresh, Serialise and ResetTriggers abstract.
Imports System.Text

Public Interface IMessage

    Property Name() As String
    ReadOnly Property Age() As Long
    ReadOnly Property MsgCount() As Long
    ReadOnly Property LastInterval() As Long
    ReadOnly Property ReceivedAt() As Long
    Property Refreshable() As Boolean
    ReadOnly Property BusType() As BUS_TYPE
    ReadOnly Property Parity() As PARITY

    Sub ResetCounters()
    Sub Reinitialise()
    Sub Refresh()
    Sub Serialise(ByRef xml As StringBuilder, ByRef params As SerialisationParams)
    Sub ResetTriggers()

    Function ToString() As String


End Interface
