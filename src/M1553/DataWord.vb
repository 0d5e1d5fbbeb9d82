' Keeps the data words of one bus message in two layers: fixed arrays of per-position names and
' DataSource objects, sized when the message is built, and a growable list of decoded DataWord
' objects that message code clears and refills. A DataWord reads and writes its name through its
' parent message's collection at its own word number, so names live in the collection arrays and
' not in the word. Words built from raw hardware status bits have no parent message. Both types
' write compact XML for capture output, and DataWord also writes named entries to a settings file.
Option Explicit On

Imports System.Xml
Imports System.Text

Namespace M1553
    Public Class DataWordCollection
        Implements IEnumerable

#Region " Member variables "

        Private _Message As BaseMessage
        Private _WordNames() As String
        Private _WordValues() As DataSource
        Private _ArrayList As New ArrayList

#End Region

#Region " Properties "

        ''' <summary>
        ''' A lookup that is out of range or hits an empty list is caught and gives Nothing instead
        ''' of an exception; ModeMessage.Serialise relies on this when it tests word 0.
        ''' </summary>
        Default Public ReadOnly Property DataWord(ByVal Index As Integer) As DataWord
            Get
                Try
                    Return CType(_ArrayList.Item(Index), DataWord)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _ArrayList.Count
            End Get
        End Property

        Public ReadOnly Property WordNames() As String()
            Get
                Return _WordNames
            End Get
        End Property

        ''' <summary>
        ''' Indexes the fixed name array, not the list of received words, so Index must be below the
        ''' MaxWords given to the constructor.
        ''' </summary>
        Public Property WordName(ByVal Index As Integer) As String
            Get
                Return _WordNames(Index)
            End Get
            Set(ByVal Value As String)
                _WordNames(Index) = Value
            End Set
        End Property

        Public ReadOnly Property WordValue(ByVal Index As Integer) As DataSource
            Get
                Return _WordValues(Index)
            End Get
        End Property

        Public ReadOnly Property Message() As BaseMessage
            Get
                Return _Message
            End Get
        End Property

        ''' <summary>
        ''' For mode messages only attached data items count; for other messages a non-empty name
        ''' also counts. When neither holds, the getter falls through to the default False.
        ''' </summary>
        Public ReadOnly Property DataWordIsModified(ByVal WordNumber As Integer) As Boolean
            Get
                If TypeOf _Message Is ModeMessage Then
                    If Message.DataItems.Count(WordNumber) > 0 Then Return True
                Else
                    If (_WordNames(WordNumber) <> "") Or Message.DataItems.Count(WordNumber) > 0 Then Return True
                End If
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' MaxWords fixes the size of both arrays; with 0 the arrays are empty and the loop does
        ''' not run. Each position starts with an empty name and its own DataSource bound to this
        ''' collection and index.
        ''' </summary>
        Public Sub New(ByRef Message As BaseMessage, ByVal MaxWords As Byte)
            _Message = Message
            ReDim _WordNames(MaxWords - 1)
            ReDim _WordValues(MaxWords - 1)
            For cnt As Integer = 0 To MaxWords - 1
                _WordNames(cnt) = ""
                _WordValues(cnt) = New DataSource(Me, cnt)
            Next
        End Sub

#End Region

#Region " Methods "

        Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New DataWordEnumerator(Me)
        End Function

        ''' <summary>
        ''' Clears only the decoded words; names and DataSource slots keep their values.
        ''' </summary>
        Public Sub RemoveAll()
            _ArrayList.RemoveRange(0, _ArrayList.Count)
        End Sub

        Public Sub Add(ByVal DataWord As DataWord)
            _ArrayList.Add(DataWord)
        End Sub

        ''' <summary>
        ''' Writes one indent, then every word back to back on a single line, then a line break; an
        ''' empty list writes nothing.
        ''' </summary>
        Public Sub Serialise(ByRef xml As System.Text.StringBuilder, ByVal Indent As Integer)
            If _ArrayList.Count > 0 Then
                xml.Append(ControlChars.Tab, Indent)
                For Each dw As DataWord In _ArrayList
                    dw.Serialise(xml)
                Next
                xml.Append(vbCrLf)
            End If
        End Sub

        ''' <summary>
        ''' True as soon as any position has a name; otherwise the default False, which is also the
        ''' result when there are no positions.
        ''' </summary>
        Public Function DataWordNamesAreSet() As Boolean
            For cnt As Integer = 0 To _WordNames.Length - 1
                If _WordNames(cnt) <> "" Then Return True
            Next
        End Function

#End Region

#Region " DataWordEnumerator "

        Protected Class DataWordEnumerator
            Implements IEnumerator

            Private _Pos As Integer = -1
            Private _DataWords As DataWordCollection

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Current = _DataWords.DataWord(_Pos)
                End Get
            End Property

            Public Sub New(ByVal DataWords As DataWordCollection)
                _DataWords = DataWords
            End Sub

            ''' <summary>
            ''' Count is read afresh on each call, so words added during enumeration are still
            ''' visited; at the last index the default False is returned and _Pos stays where it is.
            ''' </summary>
            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                If _Pos < _DataWords.Count - 1 Then
                    _Pos += 1
                    Return True
                End If
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub

        End Class

#End Region

    End Class

    Public Class DataWord
        Inherits BaseWord

#Region " Member variables "

        Private _Message As BaseMessage
        Friend _WordNumber As Integer

#End Region

#Region " Properties "

        ''' <summary>
        ''' Routes to the owning Rx or Tx message's name array. Words of mode messages report "" and
        ''' ignore writes, and a word with no parent matches no case, so it reads as Nothing and
        ''' writes are dropped.
        ''' </summary>
        Public Property Name() As String
            Get
                Select Case True
                    Case TypeOf _Message Is RxMessage
                        Return CType(_Message, RxMessage).DataWords.WordName(_WordNumber)
                    Case TypeOf _Message Is TxMessage
                        Return CType(_Message, TxMessage).DataWords.WordName(_WordNumber)
                    Case TypeOf _Message Is ModeMessage
                        Return ""
                End Select
            End Get
            Set(ByVal Value As String)
                Select Case True
                    Case TypeOf _Message Is RxMessage
                        CType(_Message, RxMessage).DataWords.WordName(_WordNumber) = Value
                    Case TypeOf _Message Is TxMessage
                        CType(_Message, TxMessage).DataWords.WordName(_WordNumber) = Value
                    Case TypeOf _Message Is ModeMessage
                End Select
            End Set
        End Property

        Public ReadOnly Property WordNumber() As Integer
            Get
                Return _WordNumber
            End Get
        End Property

        Public ReadOnly Property Message() As BaseMessage
            Get
                Return _Message
            End Get
        End Property

#End Region

#Region " Constructors "

        Public Sub New(ByRef Message As BaseMessage)
            _Message = Message
        End Sub

        ''' <summary>
        ''' Builds a word from a raw value and its hardware status bits: &amp;H10 sets a Manchester
        ''' error, &amp;H8 bad parity and &amp;H4 lost sync. The parent message stays Nothing.
        ''' </summary>
        Public Sub New(ByVal word As Short, ByVal status As Short)
            _WordNumber = 0
            _Raw = word

            If (status And &H10) <> 0 Then
                _ManchesterError = True
            Else
                _ManchesterError = False
            End If

            If (status And &H8) <> 0 Then
                _Parity = PARITY.BAD
            Else
                _Parity = PARITY.GOOD
            End If

            If (status And &H4) <> 0 Then
                _LostSync = True
            Else
                _LostSync = False
            End If
        End Sub

#End Region

#Region " Methods "

        Public Overrides Sub Serialise(ByRef xml As System.Text.StringBuilder)
            ' Forces exactly four hex digits: longer text keeps its last four and shorter text is
            ' zero-padded, so a raw value of &H1A gives "001A". Only faults that are present add
            ' attributes.
            Dim hex_raw As String = New String(Hex(_Raw))
            If hex_raw.Length > 4 Then
                hex_raw = hex_raw.Substring(hex_raw.Length - 4)
            ElseIf hex_raw.Length < 4 Then
                hex_raw = hex_raw.PadLeft(4, "0")
            End If
            xml.AppendFormat("<DW R='{0}'", hex_raw)
            If _Parity = PARITY.BAD Then xml.Append(" P='BAD'")
            If _ManchesterError = True Then xml.Append(" E='1'")
            If _LostSync = True Then xml.Append(" L='1'")
            xml.Append("/>")
        End Sub

        Public Overrides Function ToString() As String
            ' A Nothing name also equals "" here, so an unnamed word at position 0 shows as "Word
            ' 0".
            If Me.Name = "" Then Return "Word " & _WordNumber

            Return Me.Name
        End Function

        Friend Sub SaveXML(ByRef xmlwr As XmlTextWriter)
            With xmlwr
                ' Only named words are saved, as a number and name pair.
                If Me.Name <> "" Then
                    .WriteStartElement("dataword")
                    .WriteAttributeString("number", _WordNumber)
                    .WriteAttributeString("name", Me.Name)
                    .WriteEndElement()
                End If
            End With
        End Sub

#End Region

    End Class

End Namespace
