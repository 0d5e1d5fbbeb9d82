' Wraps a bus transfer that the hardware reported as malformed and keeps every received word in
' arrival order instead of fitting it to a command, data and status layout. The constructor sorts
' each raw word by the low two bits of its status entry into command, status or data word objects,
' and Serialise writes them inside an IN element. The message has no remote terminal, always
' reports itself modified, and its settings save and load do nothing.
Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Text

Namespace M1553
    Public Class MalformedMessage
        Inherits BaseMessage

#Region " Member variables "

        Friend _Channel As Channel
        Private _Words As New ArrayList

#End Region

#Region " Properties "

        ''' <summary>
        ''' An index out of range gives Nothing instead of throwing.
        ''' </summary>
        <System.ComponentModel.BrowsableAttribute(False)> _
            Default Public ReadOnly Property Words(ByVal Index As Integer) As BaseWord
            Get
                Try
                    Return CType(_Words(Index), BaseWord)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Public Overrides ReadOnly Property IsModified() As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' The bus half comes only from bit &amp;H20 of the first word's status. Both first and
        ''' second command types become CommandWord, and status values that match none of the listed
        ''' cases are skipped, so the list can be shorter than msg.words.
        ''' </summary>
        Friend Sub New(ByRef Channel As Channel, ByVal msg As HW_DLLS.SOAR.AF_1553Message)
            _RT = Nothing
            _Channel = Channel

            If (msg.status(0) And &H20) <> 0 Then
                _Bus = BUS_HALF.B
            Else
                _Bus = BUS_HALF.A
            End If

            For cnt As Integer = 0 To msg.words - 1
                Select Case CType(msg.status(cnt) And &H3, HW_DLLS.SOAR.AF_1553STATUS_TYPE)
                    Case HW_DLLS.SOAR.AF_1553STATUS_TYPE.AF_1553STATUS_1STCMD, HW_DLLS.SOAR.AF_1553STATUS_TYPE.AF_1553STATUS_2NDCMD
                        _Words.Add(New CommandWord(msg.word(cnt), msg.status(cnt)))
                    Case HW_DLLS.SOAR.AF_1553STATUS_TYPE.AF_1553STATUS_STATUS
                        _Words.Add(New StatusWord(msg.word(cnt), msg.status(cnt)))
                    Case HW_DLLS.SOAR.AF_1553STATUS_TYPE.AF_1553STATUS_MASK
                        _Words.Add(New DataWord(msg.word(cnt), msg.status(cnt)))
                End Select
            Next
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' The optional attributes follow the flags in params, and the bus is always written by its
        ''' enum name. Each word goes on its own line, one tab deeper than the element.
        ''' </summary>
        Public Overrides Sub Serialise(ByRef xml As System.Text.StringBuilder, ByRef params As SerialisationParams)
            xml.Append(ControlChars.Tab, params.Indent)
            xml.Append("<IN")
            If params.IncludeMessageNo Then xml.AppendFormat(" N='{0}'", params.MessageNo)
            If params.IncludeTime Then xml.AppendFormat(" T='{0}'", Format(params.Time, "0.000"))
            If params.IncludeChannelNo Then xml.AppendFormat(" C='{0}'", _Channel.Number)
            xml.AppendFormat(" B='{0}'", CType(_Bus, System.Enum).ToString)
            xml.Append(">")
            xml.Append(vbCrLf)

            For Each w As BaseWord In _Words
                xml.Append(ControlChars.Tab, params.Indent + 1)
                w.Serialise(xml)
                xml.Append(vbCrLf)
            Next

            xml.Append(ControlChars.Tab, params.Indent)
            xml.Append("</IN>")
            xml.Append(vbCrLf)
        End Sub

#End Region

#Region " Private methods "

        Friend Overrides Sub SaveXML(ByRef xmlwr As XmlTextWriter)
            'Not needed!
        End Sub

        Friend Overrides Sub LoadXML(ByRef xmlrd As XmlTextReader)
            'Not needed!
        End Sub

#End Region

    End Class

End Namespace
