Namespace Zeus_Data

    ''' <summary>
    ''' Names of the version-1 package tables that the Package class reads.
    ''' </summary>
    Public Class [Global]

        Public Enum TABLENAME
            M_PACKAGE
            M_DISPLAYDEF
            M_A429_CHANNEL
            M_A429_LABEL
            M_A429_LABELITEM
            M_A429_DIRECTION_RX
            M_BC_SET
            M_BC_MINOR
            M_BC_MINOR_ITEM
            M_BC_MINOR_ITEM_DATA
            M_1553_RT_INDEX
            M_1553_SUBADDR
            M_1553_WORDITEM
            M_1553_DATAITEM
            M_1553_LABEL_RX
            M_1553_XMIT_RT_DEFINITION
            M_RTEMDEF
            M_RTEMSET
            M_RTEMMESSAGE
            M_RTEMMESSAGEITEM
            M_PAGEGROUP
            M_PAGE
            M_PAGEITEM
        End Enum

    End Class

    ''' <summary>
    ''' A version-1 package file: one DataSet of flat tables, read and written as XML. Every table has
    ''' an ID column and a ParentID column that holds the ID of the parent row (for M_BC_SET and
    ''' M_RTEMDEF: the TransmissionDefID / RTemDefID that groups them). New only keeps the name; the
    ''' tables are made by Load.
    ''' </summary>
    Public Class Package

        'Table definitions: "TABLE<PARENT|Column:Type,..." with Type S (String, when omitted), L (Long),
        'I (Integer), F (Double), B (Boolean), D (Date). M_ARINC429 and M_MILSTD1553 hold the single
        'row of the package's ARINC 429 and MIL-STD-1553 definitions (absent when the file has none).
        Private Shared ReadOnly _TableDefs() As String = { _
            "M_PACKAGE|Name,Created:D,Modified:D,Author,Company,Project,Description,MRUPage,Locked:B", _
            "M_ARINC429|IsA717:B", _
            "M_MILSTD1553|BusController:B,RTEmulator:B,TransmissionDefID:L,RTemDefID:L", _
            "M_DISPLAYDEF|", _
            "M_A429_CHANNEL|ChannelNo:I,Flow,Name,Extended,FlowSpeed,Amplitude:F,TransSpeed:F,TransmissionDefID:L", _
            "M_A429_LABEL<M_A429_CHANNEL|Octal,Name,Logged:B,Comment,SDISpecified:B,Name00,Name01,Name10,Name11,SSM", _
            "M_A429_LABELITEM<M_A429_LABEL|Name,MSBPos:I,Sign:I,FieldLength:I,Precision:I,MSBWeight:F,ConvType,ConvForm,Units", _
            "M_A429_DIRECTION_RX<M_A429_LABELITEM|SDI", _
            "M_BC_SET|Name,Active:B,InterwordGap:I,Parity,Period:F,Comment,Index:I", _
            "M_BC_MINOR<M_BC_SET|Name,Index:I", _
            "M_BC_MINOR_ITEM<M_BC_MINOR|Index:I,LabelID:L,SDI,SSM,Parity,Bus,WordCount:I,MsgSourceID:L,MsgDestinationID:L", _
            "M_BC_MINOR_ITEM_DATA<M_BC_MINOR_ITEM|LabelDIReceiveID:L,WordDIReceiveID:L,Value,Parity", _
            "M_1553_RT_INDEX|RTNumber:I,Name,Comment", _
            "M_1553_SUBADDR<M_1553_RT_INDEX|SubAddress:I,Flow,Name,Logged:B", _
            "M_1553_WORDITEM<M_1553_SUBADDR|Index:I,Name,DoubleWord:B", _
            "M_1553_DATAITEM<M_1553_WORDITEM|Name,MSBPos:I,Sign:I,FieldLength:I,Precision:I,MSBWeight:F,ConvType,ConvForm,Units", _
            "M_1553_LABEL_RX<M_1553_DATAITEM|", _
            "M_1553_XMIT_RT_DEFINITION|TransmissionDefID:L", _
            "M_RTEMDEF|RTID:L,BusEmulation:I,Status:I,WrapAroundSA:I,WillAcceptDBC:B", _
            "M_RTEMSET<M_RTEMDEF|Name,Comment,Active:B,Index:I", _
            "M_RTEMMESSAGE<M_RTEMSET|MsgID:L", _
            "M_RTEMMESSAGEITEM<M_RTEMMESSAGE|WordDIReceiveID:L,Value,Parity", _
            "M_PAGEGROUP<M_DISPLAYDEF|Name,Comment,Index:I", _
            "M_PAGE<M_PAGEGROUP|Name,Colour,PICaptionColour,PICaptionFont,Comment,Index:I", _
            "M_PAGEITEM<M_PAGE|ControlType,Name,Label,Font,Comment,Enabled:B,Locked:B,Visible:B,Colour,Position,Border:B,LabelDIReceiveID:L,WordDIReceiveID:L,HeaderVisible:B,Action,Index:I"}

        Private _Name As String
        Private _Data As DataSet

        Public Sub New(ByVal Name As String)
            _Name = Name
        End Sub

        Public ReadOnly Property Locked() As Boolean
            Get
                Dim Row As DataRow = GetPackage()
                If Row Is Nothing OrElse IsDBNull(Row("Locked")) Then Return False
                Return CBool(Row("Locked"))
            End Get
        End Property

        ''' <summary>
        ''' Reads the package tables from the XML file. Returns False when the file cannot be read.
        ''' </summary>
        Public Function Load(ByVal FileName As String) As Boolean
            Dim Data As DataSet

            Try
                Data = CreateDataSet()
                Data.ReadXml(FileName, XmlReadMode.IgnoreSchema)
                _Data = Data
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the package tables to the XML file. Returns False when it cannot be written.
        ''' </summary>
        Public Function Save(ByVal FileName As String, ByVal Overwrite As Boolean) As Boolean
            Try
                If Not Overwrite And System.IO.File.Exists(FileName) Then Return False
                _Data.WriteXml(FileName)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Updates the package row. Notes, FileName, Version and Template are not kept in the file.
        ''' </summary>
        Public Sub Update_Package(ByVal Name As String, ByVal Author As String, ByVal Company As String, ByVal Description As String, ByVal Notes As String, ByVal FileName As String, ByVal Version As Integer, ByVal Locked As Boolean, ByVal Template As Boolean, ByVal Project As String)
            Dim Row As DataRow = GetPackage()

            Row("Name") = Name
            Row("Author") = Author
            Row("Company") = Company
            Row("Description") = Description
            Row("Project") = Project
            Row("Locked") = Locked
            Row("Modified") = Now
        End Sub

        Public Function GetPackage() As DataRow
            Return FirstRow("M_PACKAGE")
        End Function

        Public Function GetARINC429() As DataRow
            Return FirstRow("M_ARINC429")
        End Function

        Public Function GetMILSTD1553() As DataRow
            Return FirstRow("M_MILSTD1553")
        End Function

        Public Function GetDisplayDef() As DataRow
            Return FirstRow("M_DISPLAYDEF")
        End Function

        Public Function GetRows(ByVal Table As [Global].TABLENAME, ByVal Filter As String, ByVal Sort As String) As DataRow()
            Return _Data.Tables(Table.ToString).Select(Filter, Sort)
        End Function

        ''' <summary>
        ''' Rows of ChildTable whose parent is ParentID (ParentTable only names the parent's table).
        ''' </summary>
        Public Function GetChildRows(ByVal ParentTable As [Global].TABLENAME, ByVal ChildTable As [Global].TABLENAME, ByVal ParentID As Long, ByVal Sort As String) As DataRow()
            Return _Data.Tables(ChildTable.ToString).Select("ParentID = " & ParentID, Sort)
        End Function

        Public Function GetRow(ByVal Table As [Global].TABLENAME, ByVal ID As Long) As DataRow
            Return FindRow(Table.ToString, ID)
        End Function

        ''' <summary>
        ''' The parent row of the ChildTable row with ChildID, or Nothing.
        ''' </summary>
        Public Function GetParentRow(ByVal ChildTable As [Global].TABLENAME, ByVal ChildID As Long) As DataRow
            Dim Row As DataRow = FindRow(ChildTable.ToString, ChildID)

            If Row Is Nothing OrElse IsDBNull(Row("ParentID")) Then Return Nothing
            Return FindRow(CStr(_Data.Tables(ChildTable.ToString).ExtendedProperties("Parent")), CLng(Row("ParentID")))
        End Function

        Private Function FindRow(ByVal TableName As String, ByVal ID As Long) As DataRow
            Dim Rows() As DataRow

            If TableName = "" Then Return Nothing
            Rows = _Data.Tables(TableName).Select("ID = " & ID)
            If Rows.Length = 0 Then Return Nothing
            Return Rows(0)
        End Function

        Private Function FirstRow(ByVal TableName As String) As DataRow
            If _Data Is Nothing OrElse _Data.Tables(TableName).Rows.Count = 0 Then Return Nothing
            Return _Data.Tables(TableName).Rows(0)
        End Function

        Private Function CreateDataSet() As DataSet
            Dim Data As New DataSet(_Name)
            Dim Table As DataTable
            Dim Def As String
            Dim Name As String
            Dim Column As String
            Dim Parts() As String

            For Each Def In _TableDefs
                Name = Def.Split("|"c)(0)
                Table = Data.Tables.Add(Name.Split("<"c)(0))
                If Name.Contains("<") Then Table.ExtendedProperties("Parent") = Name.Split("<"c)(1)
                Table.Columns.Add("ID", GetType(Long))
                Table.Columns.Add("ParentID", GetType(Long))

                For Each Column In Def.Split("|"c)(1).Split(","c)
                    If Column <> "" Then
                        Parts = (Column & ":S").Split(":"c)
                        Select Case Parts(1)
                            Case "L" : Table.Columns.Add(Parts(0), GetType(Long))
                            Case "I" : Table.Columns.Add(Parts(0), GetType(Integer))
                            Case "F" : Table.Columns.Add(Parts(0), GetType(Double))
                            Case "B" : Table.Columns.Add(Parts(0), GetType(Boolean))
                            Case "D" : Table.Columns.Add(Parts(0), GetType(Date))
                            Case Else : Table.Columns.Add(Parts(0), GetType(String))
                        End Select
                    End If
                Next
            Next

            Return Data
        End Function

    End Class

End Namespace
