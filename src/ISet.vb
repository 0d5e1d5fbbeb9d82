''' <summary>
''' Contract for a numbered, named set on one bus type that can be made active, saved, reverted to
''' its saved values, or deleted.
''' </summary>
Public Interface ISet

    Property Name() As String
    ReadOnly Property Number() As Integer
    Property Comment() As String
    ReadOnly Property Active() As Boolean
    ReadOnly Property BusType() As BUS_TYPE
    ReadOnly Property XMLRepresentation() As String

    Function MakeActive() As Integer
    Sub SaveValues()
    Sub RevertToSaveValues()
    Sub Delete()


End Interface
