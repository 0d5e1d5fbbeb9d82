' Wraps the bus controller of one Channel: an enabled flag plus a SetCollection of [Set] objects
' built for that channel. Changing Enabled while the channel's HW is in TEST_RUNNING sends the new
' flag to the device at once through SOAR.WAF_1553BCEnable. LoadBusController resets the set
' bookkeeping, loads the active set, then sends the enable state, returning the first nonzero SOAR
' result. SaveValues and RevertToSaveValues pass down to every set, so edits can be snapshotted
' and rolled back as a whole.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports DorbeRen.HW_DLLS
Namespace M1553.BusController
Public Class BusController

#Region "Variables"
    Friend _Channel As Channel
    Private _Enabled As Boolean = True
    Private _SetCollection As SetCollection
#End Region

#Region "Properties"
    Public Property Enabled() As Boolean
        Get
            Return Me._Enabled
        End Get
        Set(ByVal Value As Boolean)
            ' The field is stored whatever the state; outside TEST_RUNNING only the field changes,
            ' and LoadBusController later sends the stored value.
            Me._Enabled = Value
            'Check if the HW is running atm. If it is, update the instrument...
            If Me._Channel._HW.State = HW_STATE.TEST_RUNNING Then
                SOAR.WAF_1553BCEnable(Me._Channel._HW.GetActiveHandle(True), Me._Channel.Number, Me._Enabled, 0)
            End If
        End Set
    End Property
    <Browsable(False)> _
    Public ReadOnly Property Sets() As SetCollection
        Get
            Return Me._SetCollection
        End Get
    End Property
    <Browsable(False)> _
    Default Public ReadOnly Property Item(ByVal Index As Integer) As [Set]
        Get
            ' With no set collection the getter returns Nothing; range handling is left to the
            ' SetCollection indexer.
            If Not Me._SetCollection Is Nothing Then
                Return Me._SetCollection(Index)
            End If
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property ActiveSet() As [Set]
        Get
            If Not Me._SetCollection Is Nothing Then
                Return Me._SetCollection.ActiveSet
            End If
        End Get
    End Property
#End Region

#Region "Constructors/Destructors"
    Sub New(ByRef Channel As Channel, ByVal Enabled As Boolean)
        Me._Channel = Channel
        Me._Enabled = Enabled
        Me._SetCollection = New SetCollection(Channel)
    End Sub
#End Region

#Region "Methods"
    Public Sub SaveValues()
        For Each busControllerSet As [Set] In Me._SetCollection
            busControllerSet.SaveValues()
        Next
    End Sub
    Public Sub RevertToSaveValues()
        For Each busControllerSet As [Set] In Me._SetCollection
            busControllerSet.RevertToSaveValues()
        Next
    End Sub
    Public Overrides Function ToString() As String
        Return "Bus Controller"
    End Function
#End Region

#Region "Friend Methods"
    ''' <summary>
    ''' An index at or past Count is ignored. The nonzero result of MakeActive is returned;
    ''' otherwise the function falls through and returns 0, e.g. Index 5 with 3 sets returns 0
    ''' without doing anything.
    ''' </summary>
    Public Function MakeActiveSet(ByVal Index As Integer) As Integer
        If Index < Me._SetCollection.Count Then
            Dim res As Integer = Me._SetCollection(Index).MakeActive()
            If Not res = 0 Then Return res
        End If
    End Function
    ''' <summary>
    ''' Sets are appended, not replaced: existing sets stay, and for each source set a blank set
    ''' (name "", 0) is added and then filled by [Set].Copy.
    ''' </summary>
    Public Sub Copy(ByVal Source As BusController)
        With Source
            Me._Enabled = .Enabled
            For Each bccset As [Set] In Source.Sets
                Dim newset As [Set] = Me._SetCollection.Add("", 0)
                newset.Copy(bccset)
            Next
        End With
    End Sub
    Friend Function LoadBusController() As Integer
        Dim handle As AF_HANDLE = Me._Channel._HW.GetActiveHandle(True)
        Dim res_set As Integer
        Dim params As New SOAR.AF_1553BCParams
        'Make sure that the hardware set is set to 0 
        Me._SetCollection._LastActiveSet = -1
        Me._SetCollection._CurrentHWSet = 0
        ' res_set captures 0 before _CurrentHWSet is moved to 1 below, so both WAF_1553BCSet and
        ' the enable call use set 0.
        res_set = Me._SetCollection._CurrentHWSet
        Dim res As Integer
        'Init the active set!
        Dim active_set As [Set] = Me.ActiveSet
        ' The active set's LoadSet runs before WAF_1553BCSet selects hardware set res_set.
        If Not active_set Is Nothing Then
            'Valid Set, load it!
            active_set.LoadSet()
            'Load the active set in to the device...
            res = SOAR.WAF_1553BCSet(handle, Me._Channel.Number, res_set)
            If Not res = 0 Then Return res
            'Set current hw set to 1
            Me._SetCollection._CurrentHWSet = 1
        End If
        'Load enable disable
        res = SOAR.WAF_1553BCEnable(handle, Me._Channel.Number, Me._Enabled, res_set)
        ' When both SOAR calls return 0 the function falls through and returns 0.
        If Not res = 0 Then Return res
    End Function
#End Region

End Class
End Namespace
