Imports System.ComponentModel

Namespace A717
''' <summary>
''' One of the four transmit subframes of a Set. It owns its sequence items and saves and loads them
''' inside a subframe element.
''' </summary>
Public Class TxSubFrame

#Region "Private Variables"
    ''' <summary>The Set object to which this subframe belongs.</summary>
    Friend _Set As [Set]
    ''' <summary>The SubFrame number as used in the user interface - 0 to 3</summary>
    Private _Number As Integer
    Private _SequenceItemCollection As SequenceItemCollection
#End Region

#Region "Public Properties"
    ''' <summary>The SubFrame number as used in the user interface - 0 to 3.</summary>
    <Category("Set")> _
    Public ReadOnly Property Number() As Integer
        Get
            Return _Number
        End Get
    End Property

    ''' <summary>The display name for this subframe.</summary>
    <Category("General")> _
    Public ReadOnly Property Name() As String
        Get
            ' The display name is one-based, so subframe 0 shows as Sub Frame 1.
            Return "Sub Frame " & _Number + 1
        End Get
    End Property


    ''' <summary>
    ''' The sequence items in this subframe.
    ''' </summary>
    ''' <value>SequenceItemCollection.</value>
    ''' <remarks></remarks>
    <Browsable(False)> _
    Public ReadOnly Property SequenceItems() As SequenceItemCollection
        Get
            Return _SequenceItemCollection
        End Get
    End Property

    ''' <summary>
    ''' The sequence items in this subframe.
    ''' </summary>
    ''' <param name="Index">The array index.</param>
    ''' <value>SequenceItem.</value>
    ''' <remarks></remarks>
    <Browsable(False)> _
    Default Public ReadOnly Property Item(ByVal Index As Integer) As SequenceItem
        Get
            ' Returns Nothing for an index at or beyond Count.
            If Index < _SequenceItemCollection.Count Then
                Return _SequenceItemCollection.Item(Index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the Set object to which this subframe object belongs
    ''' </summary>
    ''' <value>Set.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property [Set]() As [Set]
        Get
            Return _Set
        End Get
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Our constructor
    ''' </summary>
    ''' <param name="Set">Set object to which this Subframe object belongs.</param>
    ''' <param name="Number">The SubFrame number for this subframe.</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef [Set] As [Set], ByVal Number As Integer)

        _Set = [Set]
        _Number = Number

        'Create and initialise the SequenceItemCollection
        _SequenceItemCollection = New SequenceItemCollection(Me)

    End Sub


#End Region

#Region "Overides"
    ''' <summary>
    ''' Overridden ToString to display name.
    ''' </summary>
    ''' <returns>Name.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return "Sub Frame " & _Number + 1
    End Function
#End Region

#Region "XML Methods (Load and Save)"

#Region "Save"
    ''' <summary>Save this subframe's settings to an XML file by looping through each of the sequence item's settings.</summary>
    ''' <param name="xmlwr">Reference to the open XmlTextWriter.</param>
    ''' <remarks>This is called from channel.save which in turn is called from channels.save.</remarks>
    Friend Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

        With xmlwr

            'Start subframe element and write name
            .WriteStartElement("subframe")
            ' The number attribute holds the zero-based value, not the one-based display name.
            .WriteAttributeString("number", CStr(_Number))

            'Save sequence item data
            Dim SequenceItem As SequenceItem
            ' Every sequence item is written, whether or not it has changed.
            For Each SequenceItem In _SequenceItemCollection
                SequenceItem.SaveXML(xmlwr)
            Next

            'End subframe
            xmlwr.WriteEndElement()
        End With
    End Sub
#End Region

#Region "Load"
    ''' <summary>Load this subframe's settings from an XML file.</summary>
    ''' <param name="xmlrd">Reference to the open XmlTextReader.</param>
    ''' <remarks>This is called from channel.load.</remarks>
    Friend Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)

        With xmlrd
            'This reader will be position at the subframe start:

            If Not .IsEmptyElement And .IsStartElement Then
                .Read()
                ' Reading continues until the next node named subframe, normally the end tag.
                Do Until .LocalName = "subframe"
                    Select Case .LocalName
                        ' The n attribute selects an existing sequence item by position, and
                        ' nothing is added here.
                        Case "si"
                            'The xmlrd will be positioned at the sequence item start element here.

                            _SequenceItemCollection.Item(CInt(.GetAttribute("n"))).LoadXML(xmlrd)
                    End Select
                    .Read()
                Loop
            End If


        End With

    End Sub
#End Region

#End Region

End Class
End Namespace
