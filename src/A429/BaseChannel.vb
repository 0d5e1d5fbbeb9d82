Imports System.Collections.ObjectModel
Imports System.Xml
Imports System.ComponentModel

Namespace A429
''' <summary>
''' Base for receive and transmit channels. It holds the label collection, passes per-label
''' operations on to every label, and raises WordNotify for raw words.
''' </summary>
Public MustInherit Class BaseChannel
    Implements IDisposable

#Region "Events"

    ''' <summary>
    ''' Word is a Long here. OnWordNotify widens the UInt32 it receives, so the top bit never turns
    ''' into a sign.
    ''' </summary>
    Public Event WordNotify(ByRef Channel As BaseChannel, ByVal Word As Long, ByVal Status As Integer)

#End Region

#Region "Members"

    ''' <summary>Hardware class that this belongs to</summary>
    ''' <remarks></remarks>
    Friend _HW As HW

    ''' <summary>A name for this channel</summary>
    ''' <remarks></remarks>
    Protected _Name As String

    ''' <summary>List of labels on the channel</summary>
    ''' <remarks></remarks>
    Protected _LabelCollection As LabelCollection

    ''' <summary>Field to store extended properties of this channel</summary>
    ''' <remarks></remarks>
    Protected _ExtendedProperties As Integer = 0

    ''' <summary>Comment property</summary>
    ''' <remarks></remarks>
    Protected _Comment As String

    ''' <summary>The threshold at which to report bus errors</summary>
    ''' <remarks></remarks>
    Protected _LabelStatusThreshold As Integer

    ''' <summary>Has this channel been filtered by the user in the GUI</summary>
    ''' <remarks></remarks>
    Protected _Filtered As Boolean = False

#End Region

    ''' <summary>
    ''' Friend, so channel persistence can only be run from inside this assembly.
    ''' </summary>
    Friend MustOverride Sub SaveXML(ByRef xmlwr As XmlTextWriter)
    Friend MustOverride Sub LoadXML(ByRef xmlrd As XmlTextReader)

#Region "Public Properties"

    ''' <summary>Returns the index of this channel in the collection</summary>
    ''' <remarks></remarks>
    <Category("General")> _
    Public ReadOnly Property Number() As Integer
        Get
            ' The number is not stored. It is worked out on each call from the position in the
            ' hardware's receive or transmit list, so it shifts when an earlier channel is
            ' removed. Anything that is not an RxChannel is cast to TxChannel. Needs _HW, which
            ' Dispose clears.
            If TypeOf Me Is RxChannel Then
                Return _HW.A429_RxChannels.IndexOf(DirectCast(Me, RxChannel))
            Else
                Return _HW.A429_TxChannels.IndexOf(DirectCast(Me, TxChannel))
            End If

        End Get
    End Property

    ''' <summary>Name for this channel</summary>
    ''' <remarks></remarks>
    <Category("General")> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    ''' <summary>Comment for this channel</summary>
    ''' <remarks></remarks>
    <Category("General")> _
   Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set(ByVal Value As String)
            _Comment = Value
        End Set
    End Property

    ''' <summary>User filtered state of the channel</summary>
    ''' <remarks>This is for GUI use only. The end user uses this value to specify whether the channel has been included or not included in
    ''' the device filtering</remarks>
    Public Property Filtered() As Boolean
        Get
            Return _Filtered
        End Get
        Set(ByVal Value As Boolean)
            _Filtered = Value
        End Set
    End Property

    ''' <summary>Returns the labels for this channel as a collection</summary>
    ''' <remarks></remarks>
    <Browsable(False)> _
   Public Overloads ReadOnly Property Labels() As LabelCollection
        Get
            Return _LabelCollection
        End Get
    End Property

    ''' <summary>Returns the label on the channel at the given index</summary>
    ''' <param name="Index">The index of the label</param>
    ''' <returns>LabelData for the range selected</returns>
    ''' <remarks>Will overload if an octal value is given as a string</remarks>
    <Browsable(False)> _
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Label
        Get
            ' Lookup by collection index. The String overload below looks a label up by its octal
            ' text instead.
            Return _LabelCollection(Index)
        End Get
    End Property

    ''' <summary>Returns the label on the channel at the given octal</summary>
    ''' <param name="Octal">The octal of the label as a string</param>
    ''' <returns>LabelData for the range selected</returns>
    ''' <remarks>Will not overload if an integer value is given</remarks>
    <Browsable(False)> _
    Default Public Overloads ReadOnly Property Item(ByVal Octal As String) As Label
        Get
            Return _LabelCollection(Octal)
        End Get
    End Property

    ''' <summary>The threshold at which to report bus errors</summary>
    ''' <remarks></remarks>
    <Category("Thresholds")> _
  Public Property LabelStatusThreshold() As Integer
        Get
            Return _LabelStatusThreshold
        End Get
        Set(ByVal Value As Integer)
            _LabelStatusThreshold = Value
        End Set
    End Property

    ''' <summary>Property to map extended properties of this channel</summary>
    ''' <remarks></remarks>
    <Category("General")> _
    Public Property ExtendedProperties() As Integer
        Get
            Return _ExtendedProperties
        End Get
        Set(ByVal Value As Integer)
            _ExtendedProperties = Value
        End Set
    End Property

    ''' <summary>Returns a collection of messages that have triggers associated with them</summary>
    ''' <remarks></remarks>
    Public ReadOnly Property TriggerMessages() As ArrayList
        Get
            ' A new list is built on every call. Later changes to labels or triggers are not
            ' reflected in a list already returned.
            Dim col As New ArrayList
            For Each Lbl As Label In _LabelCollection
                If Lbl.DataItems.HasTriggers Then
                    col.Add(Lbl)
                End If
            Next

            Return col
        End Get
    End Property

    

#End Region

#Region "Public Methods"

    ''' <summary>Sets logging for all labels on this channel</summary>
    ''' <param name="Logging">True to turn on logging for all labels, False if turning off logging for all labels</param>
    ''' <remarks>Sets only labels as logged or not logged. This is not designed for setting specific data item logs.</remarks>
    Public Sub SetLogging(ByVal Logging As Boolean)

        For Each Label As Label In _LabelCollection
            Label.Logged = Logging
        Next

    End Sub

    ''' <summary>Call the refresh method for all labels in this channel</summary>
    ''' <remarks></remarks>
    Public Sub Refresh()

        Dim refreshchanged As Boolean = False
        Dim label As Label
        ' While the hardware is idle nothing is refreshed and RefreshEnabled is left as it is.
        If _HW.State = HW_STATE.IDLE Then Exit Sub
        ' Refresh is switched on just for this loop, and only when it was off before. A setting
        ' the caller turned on stays on.
        If Not _HW.RefreshEnabled Then
            _HW.RefreshEnabled = True
            refreshchanged = True
        End If

        For Each label In _LabelCollection

            label.Refresh()

        Next

        ' Puts back the off state that was found on entry.
        If refreshchanged Then _HW.RefreshEnabled = False

    End Sub

#Region "Counter Methods"

    ''' <summary>Reset Message counters</summary>
    ''' <remarks></remarks>
    Public Sub ResetCounters()

        For Each Label As Label In _LabelCollection
            Label.ResetCounters()
        Next

    End Sub

#End Region

#Region "Initialisation Methods"

    ''' <summary>Reinitialises channel and all labels to default mode</summary>
    ''' <remarks></remarks>
    Public Overridable Sub Reinitialise()
        For Each lbl As Label In _LabelCollection
            lbl.Reinitialise()
        Next
    End Sub

    ''' <summary>
    ''' Applies the same flag to every label. There is no per-label choice here.
    ''' </summary>
    Public Sub SetRefreshable(ByVal Refreshable As Boolean)

        For Each Lbl As Label In _LabelCollection
            Lbl.Refreshable = Refreshable
        Next

    End Sub

#End Region

#Region "Channel Methods"

    ''' <summary>Deletes the Channel</summary>
    ''' <remarks></remarks>
    Public Sub Delete()

        ' Only takes the channel out of the hardware's list. It is not disposed, and Number no
        ' longer finds it.
        If TypeOf Me Is RxChannel Then
            _HW.A429_RxChannels.Remove(DirectCast(Me, RxChannel))
        Else
            _HW.A429_TxChannels.Remove(DirectCast(Me, TxChannel))
        End If

    End Sub

#End Region

#End Region

#Region "IDISPOSABLE"

    ''' <summary>Release channel resources</summary>
    ''' <remarks></remarks>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose

        ' Only the references are dropped; the labels are not disposed. After this, Number,
        ' Delete, Refresh and the label loops cannot be used.
        _HW = Nothing
        _LabelCollection = Nothing

    End Sub

#End Region

#Region "Message Notify Methods"

    ''' <summary>
    ''' Friend, so only code inside the assembly can raise WordNotify. The raw word is widened from
    ''' UInt32 to Long.
    ''' </summary>
    Friend Sub OnWordNotify(ByVal Word As UInt32, ByVal Status As Integer)
        RaiseEvent WordNotify(Me, Word, Status)
    End Sub

#End Region

End Class
End Namespace
