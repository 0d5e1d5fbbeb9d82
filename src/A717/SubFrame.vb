Namespace A717
''' <summary>
''' One of the four subframes of an Rx or Tx channel, holding the channel's words for that
''' subframe. Not to be confused with TxSubFrame, which is a set's subframe.
''' </summary>
Public Class SubFrame

    ''' <summary>The channel to which this subframe belongs.</summary>
    Friend _Channel As BaseChannel
    ''' <summary>The SubFrame number - 0 to 3</summary>
    Private _Number As Integer
    Private _WordCollection As WordCollection

    Public ReadOnly Property Channel() As BaseChannel
        Get
            Return _Channel
        End Get
    End Property

    Public ReadOnly Property Number() As Integer
        Get
            Return _Number
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property Words() As WordCollection
        Get
            Return _WordCollection
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Word
        Get
            Return _WordCollection(Index)
        End Get
    End Property

    Public Sub New(ByRef Channel As BaseChannel, ByVal Number As Integer, Optional ByVal Refreshable As Boolean = False)
        ' The words read the channel from this subframe, so it is set before they are built.
        _Channel = Channel
        _Number = Number
        _WordCollection = New WordCollection(Me, Refreshable)
    End Sub

    ''' <summary>Saves the subframe element with each modified word.</summary>
    Friend Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
        With xmlwr
            .WriteStartElement("subframe")
            .WriteAttributeString("number", CStr(_Number))
            For Each Word As Word In _WordCollection
                Word.SaveXML(xmlwr)
            Next
            .WriteEndElement()
        End With
    End Sub

    ''' <summary>Loads the words of a subframe element; the word's index attribute selects the word.</summary>
    Friend Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
        With xmlrd
            If Not .IsEmptyElement And .IsStartElement Then
                .Read()
                Do Until .LocalName = "subframe"
                    If .LocalName = "word" Then _WordCollection(CInt(.GetAttribute("index"))).LoadXML(xmlrd)
                    .Read()
                Loop
            End If
        End With
    End Sub

End Class
End Namespace
