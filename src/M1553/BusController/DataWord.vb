' Represents one data word of a TransmitItem, identified by its WordNumber. The Parity and Raw
' setters, Update, UpdateDouble and RevertToSaveValue never write _Raw or _Parity here; they all
' pass the word number and new values to the TransmitItem's SetValue or SetDoubleValue. SaveValue
' snapshots the current pair for later reverting. SaveXML writes either the live or the snapshot
' values, chosen by HW.PersistSetValueChangesOnSave.
Imports System.Xml
Namespace M1553.BusController
Public Class DataWord

#Region "Variables"
    Friend _TransmitItem As TransmitItem
    Private _HW As HW
    Private _WordNumber As Integer
    Friend _Parity As PARITY
    Friend _Raw As UInt16
    Private _SavedRaw As UInt16
    Private _SavedParity As PARITY
#End Region

#Region "Properties"
    Public ReadOnly Property WordNumber() As Integer
        Get
            Return Me._WordNumber
        End Get
    End Property
    ''' <summary>
    ''' The name is the destination message's word name at this word's index; with no destination it
    ''' is empty.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            If Not Me._TransmitItem.Destination Is Nothing Then
                Return Me._TransmitItem.Destination.DataWords.WordNames(Me._WordNumber)
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property Parity() As PARITY
        Get
            Return Me._Parity
        End Get
        Set(ByVal Value As PARITY)
            ' A parity change is sent together with the current raw value, and a raw change with
            ' the current parity, so each setter alters one half of the pair.
            Me._TransmitItem.SetValue(Me._WordNumber, Me._Raw, Value)
        End Set
    End Property
    Public Property Raw() As Integer
        Get
            ' _Raw is unsigned 16-bit, so the result lies in 0 to 65535.
            Return Convert.ToInt32(Me._Raw)
        End Get
        Set(ByVal Value As Integer)
            Me._TransmitItem.SetValue(Me._WordNumber, Value, Me._Parity)
        End Set
    End Property
    Public ReadOnly Property TransmitItem() As TransmitItem
        Get
            Return Me._TransmitItem
        End Get
    End Property
#End Region

#Region "Constructors/Destructors"
    Sub New(ByRef TransmitItem As TransmitItem, ByVal WordNumber As Integer)
        Me._TransmitItem = TransmitItem
        ' HW is reached through TransmitItem.Set._Channel, so the TransmitItem must already have
        ' its set and channel when its words are built.
        Me._HW = Me._TransmitItem.Set._Channel._HW
        Me._WordNumber = WordNumber
    End Sub
#End Region

#Region "Methods"
    Public Sub SaveValue()
        Me._SavedRaw = Me._Raw
        Me._SavedParity = Me._Parity
    End Sub
    Public Sub RevertToSaveValue()
        ' Reverting goes through SetValue like any other edit, using the pair stored by SaveValue.
        Me._TransmitItem.SetValue(Me._WordNumber, Me._SavedRaw, Me._SavedParity)
    End Sub
    Public Sub Update(ByVal Raw As UInt16, ByVal Parity As PARITY)
        Me._TransmitItem.SetValue(Me._WordNumber, Raw, Parity)
    End Sub
    Public Sub UpdateDouble(ByVal Raw As UInt32, ByVal Parity As PARITY)
        ' A 32-bit value is handed to SetDoubleValue with this word's number; how it spans words
        ' is decided there.
        Me._TransmitItem.SetDoubleValue(Me._WordNumber, Raw, Parity)
    End Sub
    Public Overrides Function ToString() As String
        Return Me.Name
    End Function
#End Region

#Region "Friend Methods"
    Friend Sub SaveXML(ByRef xmlwr As XmlTextWriter)
        With xmlwr
            ' A word is written only if the chosen pair differs from raw 0 with PARITY.GOOD; e.g.
            ' raw 0 with GOOD writes nothing, raw 5 with GOOD writes number and raw="5" but no
            ' parity attribute.
            If (Me._HW.PersistSetValueChangesOnSave AndAlso (Not CInt(Me._Raw) = 0 Or Not Me._Parity = PARITY.GOOD)) OrElse _
               (Not Me._HW.PersistSetValueChangesOnSave AndAlso (Not CInt(Me._SavedRaw) = 0 Or Not Me._SavedParity = PARITY.GOOD)) Then
                .WriteStartElement("dataword")
                ' The number is always written, since default-valued raw and parity attributes are
                ' left out.
                .WriteAttributeString("number", Me._WordNumber)
                If Me._HW.PersistSetValueChangesOnSave Then
                    If Not Me._Parity = PARITY.GOOD Then .WriteAttributeString("parity", Me._Parity)
                    If Not CInt(Me._Raw) = 0 Then .WriteAttributeString("raw", CStr(Me._Raw))
                Else
                    If Not Me._SavedParity = PARITY.GOOD Then .WriteAttributeString("parity", Me._SavedParity)
                    If Not CInt(Me._SavedRaw) = 0 Then .WriteAttributeString("raw", CStr(Me._SavedRaw))
                End If
                .WriteEndElement()
            End If
        End With
    End Sub
#End Region

End Class
End Namespace
