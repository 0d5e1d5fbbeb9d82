Imports System.Math
Imports System.Xml
Imports DorbeRen.HW_DLLS.CONVERT
Imports DorbeRen.HW_DLLS.SOAR
Imports DorbeRen.HW_DLLS
Namespace M1553.BusController


    ' The TransmitItems collection contains all the transmititems that would be started
    ' for a given hardware channel. These transmititems can then be attached to
    ' logical sets of which the same set can be running at the same time as a different
    ' set. This allows a user to initiate the same message on different logical channels
    ' (A and B for example).

    Public Class TransmitItemCollection
        Implements System.Collections.IEnumerable

        Friend _Set As [Set]
        ' Containers for the collection
        Private _ArrayList As New ArrayList

#Region "TransmitItems"
        ' Browsing the collection
        Default Public ReadOnly Property TransmitItem(ByVal Index As Integer) As TransmitItem
            Get
                ' An index out of range gives Nothing instead of throwing. The enumerator depends
                ' on this indexer.
                Try
                    Return CType(_ArrayList.Item(Index), TransmitItem)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property
        ''' <summary>
        ''' For a BC-to-mode transfer, Index is ignored. For other transfers, an item matches only
        ''' if it has a word at Index (WordCount &gt; Index).
        ''' </summary>
        Public ReadOnly Property MatchingTransmitItems(ByVal Source As BaseMessage, ByVal Destination As BaseMessage, ByVal Index As Integer) As TransmitItem()
            Get
                Dim I As Integer
                Dim TI As TransmitItem
                Dim _TransmitItems() As TransmitItem
                For Each TI In _ArrayList
                    If Source Is Nothing And TypeOf Destination Is ModeMessage Then
                        If TI.Source Is Source And TI.Destination Is Destination Then
                            ReDim Preserve _TransmitItems(I)
                            _TransmitItems(_TransmitItems.Length - 1) = TI
                            I += 1
                        End If
                    Else
                        If TI.Source Is Source And TI.Destination Is Destination And TI.WordCount > Index Then
                            ReDim Preserve _TransmitItems(I)
                            _TransmitItems(_TransmitItems.Length - 1) = TI
                            I += 1
                        End If
                    End If
                Next
                ' The result is Nothing, not an empty array, when nothing matches.
                If Not _TransmitItems Is Nothing Then
                    If _TransmitItems.Length > 0 Then
                        Return _TransmitItems
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Count = _ArrayList.Count
            End Get
        End Property
#End Region


        Public Sub New(ByRef [Set] As [Set])
            _Set = [Set]
        End Sub

#Region "Adding and Removing Elements from the collection"
        Public Function Add(ByRef Source As BaseMessage, ByRef Destination As BaseMessage, ByVal Parity As PARITY, Optional ByVal WordCount As Integer = 0) As TransmitItem

            ' WordCount is passed ByRef here, so for mode messages the count set by the mode code
            ' (0 or 1) replaces the caller's value before the item is built.
            If Not ValidTransmitItem(Source, Destination, WordCount) Then
                Return Nothing
            End If

            Dim NewTransmitItem As New TransmitItem(_Set, Source, Destination, Parity, WordCount)
            ' Make sure the transmititem hasn't already been added with the exact
            ' same parameters.
            Dim TI As TransmitItem
            For Each TI In _ArrayList
                ' Duplicates are found by reference identity of both messages and by word count.
                ' The existing item is returned and the new item's parity is discarded, so callers
                ' cannot tell a new item from an old one except by reference.
                If TI.Source Is NewTransmitItem.Source And TI.Destination Is NewTransmitItem.Destination And TI.WordCount = NewTransmitItem.WordCount Then
                    Return TI
                End If
            Next

            _ArrayList.Add(NewTransmitItem)
            Return NewTransmitItem
        End Function
        Public Function Add(ByRef ti As TransmitItem) As TransmitItem
            ' ti.WordCount is a property, so ByRef passes a copy: the 0 or 1 set for mode messages
            ' is not written back, and ti keeps its own count.
            If Not ValidTransmitItem(ti.Source, ti.Destination, ti.WordCount) Then
                Return Nothing
            End If

            ' Make sure the transmititem hasn't already been added with the exact
            ' same parameters.
            Dim Existing As TransmitItem
            For Each Existing In _ArrayList
                If Existing.Source Is ti.Source And Existing.Destination Is ti.Destination And Existing.WordCount = ti.WordCount Then
                    Return Existing
                End If
            Next

            _ArrayList.Add(ti)
            Return ti
        End Function
        Public Sub Remove(ByRef TransmitItem As TransmitItem)
            ' Removes by reference. An item that is not in the list is ignored.
            _ArrayList.Remove(TransmitItem)
        End Sub
        Public Sub Remove(ByVal Index As Integer)
            _ArrayList.RemoveAt(Index)
        End Sub
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New TransmitItemEnumerator(Me)
        End Function
        Public Sub ClearAll()
            ' The list is replaced, not cleared, so items still held elsewhere keep their _Set.
            _ArrayList = New ArrayList
        End Sub
        ''' <summary>
        ''' WordIndex -1 matches every word count. Any other value must equal WordCount exactly.
        ''' </summary>
        Public Function Contains(ByRef Source As BaseMessage, ByRef Destination As BaseMessage, Optional ByVal WordIndex As Integer = -1) As TransmitItem()
            Dim TransmitItems() As TransmitItem
            Dim TI As TransmitItem
            Dim Pos As Integer

            For Each TI In _ArrayList
                If TI.Source Is Source And TI.Destination Is Destination Then
                    ' It checks to see if WordIndex equals the wordcount, otherwise (when wordindex = -1 for example) it'll just
                    ' add the transmititems to the list.
                    If TI.WordCount = WordIndex Or WordIndex = -1 Then
                        ReDim Preserve TransmitItems(Pos)
                        TransmitItems(Pos) = TI
                        Pos += 1
                    End If
                End If
            Next
            ' Stays Nothing when no item matches.
            Return TransmitItems
        End Function
        Public Sub SaveValues()
            Dim TI As TransmitItem

            For Each TI In _ArrayList
                TI.SaveValue()
            Next
        End Sub
        Public Sub RevertToSaveValues()
            Dim TI As TransmitItem

            For Each TI In _ArrayList
                TI.RevertToSaveValue()
            Next
        End Sub
        Public Function IndexOf(ByRef TransmitItem As TransmitItem) As Integer
            Return _ArrayList.IndexOf(TransmitItem)
        End Function
        ''' <summary>
        ''' Rules for a valid pair: a Nothing source means the BC sends and a Nothing destination
        ''' means the BC receives. Both ends must sit on this set's channel. BC-to-RT needs an Rx
        ''' destination, RT-to-BC needs a Tx source, and RT-to-RT needs a Tx source and an Rx
        ''' destination on different RTs. Non-mode transfers need 1 to 32 words. Every path that
        ''' reaches End Function without a Return yields the Boolean default, False.
        ''' </summary>
        Private Function ValidTransmitItem(ByRef Source As BaseMessage, ByRef Destination As BaseMessage, Optional ByRef WordCount As Integer = 0) As Boolean

            ' Make sure Source and Destination are from the same channel.
            If Not Source Is Nothing Then
                ' The set's channel number is the one both ends must match.
                If Source._RT._Channel.Number <> _Set._Channel.Number Then
                    Return False
                End If
            End If

            If Not Destination Is Nothing Then
                If Destination._RT._Channel.Number <> _Set._Channel.Number Then
                    Return False
                End If
            End If

            Select Case True
                Case Source Is Nothing And Destination Is Nothing
                    ' Make sure we have one or the other
                    Return False
                Case Source Is Nothing And Not Destination Is Nothing
                    ' BC to RT, check the message type
                    Select Case True
                        Case TypeOf Destination Is RxMessage
                            ' Check the word count
                            If WordCount < 1 Or WordCount > 32 Then
                                Return False
                            End If
                            Return True
                        Case TypeOf Destination Is TxMessage
                            ' A RxMessage is required
                            Return False
                        Case TypeOf Destination Is ModeMessage
                            ' Check the mode code
                            Dim Moding As Integer = CType(Destination, ModeMessage).ModeCode
                            ' Set the word count
                            If Moding < 16 Then
                                ' Mode codes 0 to 15 carry no data word, and 16 and up carry one.
                                WordCount = 0
                            Else
                                WordCount = 1
                            End If
                            Return True
                    End Select
                Case Not Source Is Nothing And Destination Is Nothing
                    ' RT to BC, check the message type
                    Select Case True
                        Case TypeOf Source Is RxMessage
                            ' A TxMessage is required
                            Return False
                        Case TypeOf Source Is TxMessage
                            ' If the RT is channel 31 it is not valid
                            If Source.RT.Number = 31 Then
                                Return False
                            End If
                            ' Check the word count
                            If WordCount < 1 Or WordCount > 32 Then
                                Return False
                            End If
                            Return True
                        Case TypeOf Source Is ModeMessage
                            ' Check whether mode code has a data word
                            Dim Moding As Integer = CType(Source, ModeMessage).ModeCode
                            ' Set the word count
                            If Moding < 16 Then
                                WordCount = 0
                            Else
                                WordCount = 1
                            End If
                            Return True
                    End Select
                Case Not Source Is Nothing And Not Destination Is Nothing
                    ' Make sure the first is TX and is RT to RT first
                    ' Second the RT can't be the same, obviosly for RT to RT to function
                    If TypeOf Source Is TxMessage And TypeOf Destination Is RxMessage Then
                        ' If the RT is channel 31 it is not valid
                        If Source.RT.Number = 31 Then
                            Return False
                        End If
                        ' Check the word count
                        If WordCount < 1 Or WordCount > 32 Then
                            Return False
                        End If
                        ' When both ends use the same RT number, no Return runs and the function
                        ' ends with False.
                        If Source.RT.Number <> Destination.RT.Number Then
                            Return True
                        End If
                    Else
                        Return False
                    End If
            End Select
        End Function
        Protected Class TransmitItemEnumerator
            Implements System.Collections.IEnumerator

            Private _Pos As Integer = -1
            Private _TransmitItems As TransmitItemCollection

            Public Sub New(ByVal TransmitItems As TransmitItemCollection)
                _TransmitItems = TransmitItems
            End Sub
            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Count is read on every step, so items added or removed during a loop change what
                ' the loop visits.
                If _Pos < (_TransmitItems.Count - 1) Then
                    _Pos += 1
                    Return True
                End If
                Return False
            End Function
            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return _TransmitItems(_Pos)
                End Get
            End Property
            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub
        End Class

#End Region

    End Class
    ''' <summary>
    ''' One transfer in a set. A Nothing source means the BC supplies the data and a Nothing
    ''' destination means the BC receives it. Both Nothing is rejected by the collection.
    ''' </summary>
    Public Class TransmitItem
        ' Container for a transmit item consisting of a source and destination message for
        ' a particular set

        ' Have room to save values
        Friend _Set As [Set]
        Private _HW As HW

        ' Definition variables
        Private _Source As BaseMessage
        Private _Destination As BaseMessage
        Private _Parity As PARITY = PARITY.GOOD
        Private _WordCount As Integer
        ''' <summary>
        ''' Passed to the driver update calls as the message reference and saved as "ref".
        ''' </summary>
        Friend _Reference As Integer ' A temporary reference to a word
        Private _DataWords As DataWordCollection
        Private _SavedParity As PARITY

#Region "Properties"
        Public ReadOnly Property Name() As String
            Get
                Dim tName As String
                ' The third bracket field shows the word count unless a mode message replaces it
                ' with its mode code. The value carries over from the source to the destination
                ' part.
                Dim Moding As Object = _WordCount
                If _Source Is Nothing Then
                    ' BC -> RT type
                    tName = "BC" & " -> "
                Else
                    If _Source.Name = "" Then
                        ' Name serves as a scratch variable here. The Return below sets the
                        ' result.
                        Name = _Source.GetDefaultMessageName
                    Else
                        Name = _Source.Name
                    End If
                    ' Check for a moding message...
                    If TypeOf _Source Is ModeMessage Then Moding = CType(_Source, ModeMessage).ModeCode
                    tName = Name & " (" & _Source.RT.Number & "\" & _Source.SubAddress & "\" & Moding & ") -> "
                End If
                If _Destination Is Nothing Then
                    ' RT -> BC type
                    tName &= "BC"
                Else
                    If _Destination.Name = "" Then
                        Name = _Destination.GetDefaultMessageName
                    Else
                        Name = _Destination.Name
                    End If
                    ' Check for a moding message...
                    If TypeOf _Destination Is ModeMessage Then Moding = CType(_Destination, ModeMessage).ModeCode
                    tName &= Name & " (" & _Destination.RT.Number & "\" & _Destination.SubAddress & "\" & Moding & ")"
                End If

                Return tName
            End Get
        End Property

        Public ReadOnly Property Number() As Integer
            Get
                ' -1 when the item is not in its set's collection.
                Number = _Set.TransmitItems.IndexOf(Me)
            End Get
        End Property
        Public ReadOnly Property Type() As TRANSMIT_TYPE
            Get
                ' The type is a BC to RT type if the source doesn't exist...
                If _Source Is Nothing Then
                    Return TRANSMIT_TYPE.BC_RT
                Else
                    ' or an RT to BC type if the _Destination doesn't exist
                    If _Destination Is Nothing Then
                        Return TRANSMIT_TYPE.RT_BC
                    Else
                        ' Otherwise it's a standard RT to RT type
                        Return TRANSMIT_TYPE.RT_RT
                    End If
                End If
            End Get
        End Property
        Public ReadOnly Property Source() As BaseMessage
            Get
                Return _Source
            End Get
        End Property
        Public ReadOnly Property Destination() As BaseMessage
            Get
                Return _Destination
            End Get
        End Property
        Public ReadOnly Property WordCount() As Integer
            Get
                Return _WordCount
            End Get
        End Property
        Public Property Parity() As PARITY
            Get
                Return _Parity
            End Get
            Set(ByVal Value As PARITY)
                _Parity = Value
            End Set
        End Property
        Public ReadOnly Property DataWords() As DataWordCollection
            Get
                Return _DataWords
            End Get
        End Property
        Default Public ReadOnly Property DataWord(ByVal Index As Integer) As DataWord
            Get
                Try
                    Return _DataWords(Index)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property
        ''' <summary>
        ''' The sum is in word times of 20 per word, and the result is that sum divided by 1000. For
        ''' example, RT 3 to RT 5 with 4 words, a response time of 10 and a gap of 4 gives 50 + 50 +
        ''' 80 + 4 = 184, returned as 0.184.
        ''' </summary>
        Public ReadOnly Property TransmitTime(Optional ByVal RTResponseTime As Integer = 10) As Double
            Get
                Dim tt As Integer = 0

                ' Add for command word(s)
                If Not _Source Is Nothing Then
                    If _Source.RT.Number = 31 Then
                        ' Address 31 is the 1553 broadcast address. A broadcast end sends no
                        ' status word, so only its 20 is added and no response time.
                        tt += 20
                    Else
                        tt += 40 + RTResponseTime
                    End If
                End If
                If Not _Destination Is Nothing Then
                    If _Destination.RT.Number = 31 Then
                        tt += 20
                    Else
                        tt += 40 + RTResponseTime
                    End If
                End If

                ' Get transmit time for words
                tt += (_WordCount * 20)

                ' Add the intermessage gap at the end
                tt += _Set.IntermessageGap

                ' In VB, / always divides as Double, so 184 / 1000 gives 0.184 and the fraction is
                ' not cut off.
                Return tt / 1000
            End Get
        End Property
        Public ReadOnly Property [Set]() As [Set]
            Get
                Return _Set
            End Get
        End Property
#End Region

#Region "Public Methods"
        Public Sub New(ByRef [Set] As [Set], ByRef Source As BaseMessage, ByRef Destination As BaseMessage, ByVal Parity As PARITY, Optional ByVal WordCount As Integer = 0)
            _Set = [Set] : _HW = [Set]._Channel._HW
            _Source = Source : _Destination = Destination
            _WordCount = WordCount : _Parity = Parity
            ' Only BC-sourced transfers hold data words, because an RT source supplies its own
            ' data.
            If _Source Is Nothing Then
                ' BC -> RT message, use word count to define values
                _DataWords = New DataWordCollection(Me, _WordCount)
            Else
                ' RT -> BC message
                _DataWords = New DataWordCollection(Me, 0)
            End If
        End Sub
        ''' <summary>
        ''' Leaves source, destination and words unset. LoadXML fills them, and _Parity starts as
        ''' GOOD.
        ''' </summary>
        Public Sub New(ByRef [Set] As [Set])
            _Set = [Set] : _HW = _Set._Channel._HW
        End Sub
        ''' <summary>
        ''' Returns -1 when the item has a source (only BC-to-RT data is set here) or when Index has
        ''' no word. Otherwise it returns the driver error code, or 0.
        ''' </summary>
        Public Function SetValue(ByVal Index As Integer, ByVal RawValue As UShort, ByVal Parity As PARITY) As Integer
            ' For BC -> RT messages only

            ' Set the value in memory
            If Not Me._Source Is Nothing Then
                Return -1
            End If
            Dim tDW As DataWord = _DataWords(Index)
            If tDW Is Nothing Then
                Return -1
            Else
                ' Memory is written before the hardware check, so the value is kept even when the
                ' test is not running.
                tDW._Raw = RawValue : tDW._Parity = Parity
                ' Set the value in hardware, if required
                If _Set._Channel.AllowBusControl And _HW.State = HW_STATE.TEST_RUNNING Then
                    ' Our channels are always forced to be active, we need to define
                    ' which set it should be active on. This decision is made to ensure
                    ' that the channel require(s) the the set is not stopped unless necessary.
                    Dim ActiveSet As Integer
                    ' Abs(_CurrentHWSet - 1) maps 0 to 1 and 1 to 0. The hardware word is updated
                    ' only for the active set or for the last active set. Any other set changes
                    ' only in memory.
                    If _Set.Active Then
                        ' Work out which half of memory the set is defined in
                        ActiveSet = Abs(_Set._Channel.BusController.Sets._CurrentHWSet - 1)
                    Else
                        ' The current set has number has been picked up, update its words
                        If _Set.Number = _Set._Channel.BusController.Sets._LastActiveSet Then
                            ActiveSet = _Set._Channel.BusController.Sets._CurrentHWSet
                        Else
                            ' In this case LastActiveSet is still required, so we just break. It's 
                            ' a useless value to set.
                            GoTo NotActive
                        End If
                    End If
                    ' Define the AF_1553DataWord
                    Dim DataWord As AF_1553DataWord
                    DataWord.word = RawValue
                    If tDW.Parity = PARITY.BAD Then
                        ' A BAD parity word goes to the driver with status 8 and any other word
                        ' with 0. tDW.Parity is read after _Parity was set above, so it reflects
                        ' the new parity.
                        DataWord.status = 8
                    Else
                        DataWord.status = 0
                    End If
                    ' Actually set the word
                    Dim re As Integer = WAF_1553BCUpdateWord(_HW.GetActiveHandle(False), _Set._Channel.Number, _Reference, Index, DataWord)
                    ' If there was an error, return the error.
                    If re Then Return re
                End If
            End If
' Reaching this label ends the function with the Integer default 0. That means 0 comes back both
' after a hardware update and when only memory was changed.
NotActive:
        End Function
        Public Function SetDoubleValue(ByVal Index As Integer, ByVal RawValue As UInteger, ByVal Parity As PARITY) As Integer
            ' For BC -> RT messages only

            ' Set the value in memory
            If Not Me._Source Is Nothing Then
                Return -1
            End If
            Dim tDW As DataWord = _DataWords(Index)
            If tDW Is Nothing Then
                Return -1
            End If
            Dim tDW2 As DataWord = _DataWords(Index + 1)
            If tDW2 Is Nothing Then
                Return -1
            End If
            ' The value is split high word first, for example &H12345678 gives &H1234 at Index and
            ' &H5678 at Index + 1. Going through Int64 keeps the shift and the mask non-negative,
            ' so each half is within 0 to 65535 and Convert.ToUInt16 does not overflow.
            Dim tmpRawValue As Int64 = System.Convert.ToInt64(RawValue)

            '***********************
            ' Note: Raw is a short which is an INT16, therefore it has a range of +-32768/65535
            ' When converting from Int64 to Int16 or UInt16, it cause an overflow exception if you are assign
            ' it a value beyond it's range. Therefore we must convert it to a Int32 (or other higher array int) first
            ' then assign it. Normally that conversion could be done in one step, however this conversion is done on
            ' data that is +-32768/65535 wide, therefore when converting that you must let it cause an overflow
            ' exception.
            '***********************
            ' Set the value in memory
            tDW._Raw = System.Convert.ToUInt16(tmpRawValue >> 16)
            ' Both halves take the same parity.
            tDW._Parity = Parity

            tDW2._Raw = System.Convert.ToUInt16(tmpRawValue And &HFFFFL)
            tDW2._Parity = Parity

            ' Set the value in hardware, if required
            If _Set._Channel.AllowBusControl And _HW.State = HW_STATE.TEST_RUNNING Then
                ' Our channels are always forced to be active, we need to define
                ' which set it should be active on. This decision is made to ensure
                ' that the channel require(s) the the set is not stopped unless necessary.
                Dim ActiveSet As Integer
                If _Set.Active Then
                    ' Work out which half of memory the set is defined in
                    ActiveSet = Abs(_Set._Channel.BusController.Sets._CurrentHWSet - 1)
                Else
                    ' The current set has number has been picked up, update its words
                    If _Set.Number = _Set._Channel.BusController.Sets._LastActiveSet Then
                        ActiveSet = _Set._Channel.BusController.Sets._CurrentHWSet
                    Else
                        ' In this case LastActiveSet is still required, so we just break. It's 
                        ' a useless value to set.
                        GoTo NotActive
                    End If
                End If
                ' Define the AF_1553DataWord
                Dim DataWord1 As AF_1553DataWord
                DataWord1.word = tDW._Raw

                Dim DataWord2 As AF_1553DataWord
                If tDW.Parity = PARITY.BAD Then
                    DataWord1.status = 8
                Else
                    DataWord1.status = 0
                End If
                DataWord2.word = tDW2._Raw
                If tDW2.Parity = PARITY.BAD Then
                    DataWord2.status = 8
                Else
                    DataWord2.status = 0
                End If

                ' Actually set the word
                Dim re As Integer = WAF_1553BCUpdateDoubleWord(_HW.GetActiveHandle(False), _Set._Channel.Number, _Reference, Index, DataWord1, DataWord2)
                ' If there was an error, return the error.
                If re Then Return re
            End If
NotActive:
        End Function
        Public Function SetValue(ByVal Index As Integer, ByRef DataItem As DataItem, ByVal Value As String, ByVal Parity As PARITY) As Integer
            ' Value given is a string, the dataword class can't convert it because it doesn't know
            ' about the context of the data item. When the native data type is string, validation is
            ' performed in the data item class. Range is also not checked in the enumeration class.

            ' Get the word
            Dim tDW1, tDW2 As DataWord
            tDW1 = _DataWords(Index)
            If tDW1 Is Nothing Then Return -1

            ' Encode the conversion to an unsigned short
            Dim data As New CV_CONVERSION
            data.msb_pos = DataItem.MSBPos
            data.length = DataItem.Length
            data.msb_weight = DataItem.MSBWeight
            data.sign_pos = DataItem.SignPos
            data.enum_text = DataItem.EnumText
            data.precision = DataItem.Precision
            data.positive = DataItem.PositivePrefix
            data.negative = DataItem.NegativePrefix
            Dim tRawValue As UInteger
            ' The encoder is given the current raw bits, with word Index as the high half and
            ' Index + 1 as the low half. For example, raws &H0001 and &H0002 give &H00010002.
            If DataItem.DoubleWord Then
                ' Get the next word if required
                tDW2 = _DataWords(Index + 1)
                If tDW2 Is Nothing Then Return -1
                ' Get the unsigned short value of the converted string
                tRawValue = System.Convert.ToUInt32(System.Convert.ToInt32(tDW1.Raw) << 16 Or System.Convert.ToInt32(tDW2.Raw))
            Else
                tRawValue = System.Convert.ToUInt32(tDW1.Raw)
            End If
            ' Nothing is written to the data words until the encode succeeds, so a failed encode
            ' leaves the item unchanged.
            Dim re As Integer = WCV_Encode(DataItem.ConversionType, data, Value, tRawValue)
            If re Then
                ' Try to get the range so we can give a tidy error message back to the user.
                Dim min, max As String
                ' min and max are used only to build the message left in _LastErrorText, and the
                ' encoder's error code is returned unchanged.
                WCV_GetRange(DataItem.ConversionType, data, min, max)
                _HW._LastErrorText = "Could not set transmit value. Value must be between " & min & " to " & max & "."
                Return re
            End If

            ' The split mirrors the join above: the high 16 bits go to word Index and the low 16
            ' bits go to Index + 1.
            If DataItem.DoubleWord Then
                tDW1._Raw = System.Convert.ToUInt16(System.Convert.ToInt64(tRawValue) >> 16)
                tDW1._Parity = Parity
                tDW2._Raw = System.Convert.ToUInt16(System.Convert.ToInt64(tRawValue) And &HFFFFL)
                tDW2._Parity = Parity
                ' Set the value in hardware, if required
                If _Set._Channel.AllowBusControl And _HW.State = HW_STATE.TEST_RUNNING Then
                    ' Our channels are always forced to be active, we need to define
                    ' which set it should be active on. This decision is made to ensure
                    ' that the channel require(s) the the set is not stopped unless necessary.
                    Dim ActiveSet As Integer
                    If _Set.Active Then
                        ' Work out which half of memory the set is defined in
                        ActiveSet = Abs(_Set._Channel.BusController.Sets._CurrentHWSet - 1)
                    Else
                        ' The current set has number has been picked up, update its words
                        If _Set.Number = _Set._Channel.BusController.Sets._LastActiveSet Then
                            ActiveSet = _Set._Channel.BusController.Sets._CurrentHWSet
                        Else
                            ' In this case LastActiveSet is still required, so we just break. It's 
                            ' a useless value to set.
                            GoTo NotActive
                        End If
                    End If
                    ' Define the AF_1553DataWord
                    Dim DataWord1 As AF_1553DataWord
                    DataWord1.word = tDW1._Raw
                    If tDW1.Parity = PARITY.BAD Then
                        DataWord1.status = 8
                    Else
                        DataWord1.status = 0
                    End If
                    Dim DataWord2 As AF_1553DataWord
                    DataWord2.word = tDW2._Raw
                    If tDW2.Parity = PARITY.BAD Then
                        DataWord2.status = 8
                    Else
                        DataWord2.status = 0
                    End If
                    ' Actually set the word
                    re = WAF_1553BCUpdateDoubleWord(_HW.GetActiveHandle(False), _Set._Channel.Number, _Reference, Index, DataWord1, DataWord2)
                    ' If there was an error, return the error.
                    If re Then Return re
                End If
            Else
                ' The single-word path goes through the UShort overload, which rejects items that
                ' have a source and also does the hardware update.
                re = Me.SetValue(Index, System.Convert.ToUInt16(tRawValue), Parity)
                If re Then Return re
            End If
NotActive:
        End Function
        ''' <summary>
        ''' Convert.ToUInt16 throws OverflowException for values outside 0 to 65535 instead of
        ''' wrapping.
        ''' </summary>
        Public Function SetValue(ByVal Index As Integer, ByVal RawValue As Integer, ByVal Parity As PARITY) As Integer
            ' For BC -> RT messages only
            Dim re As Integer = Me.SetValue(Index, System.Convert.ToUInt16(RawValue), Parity)
            If re Then Return re
        End Function
        Public Sub SaveValue()
            ' For recording values. This function saves the current transmititem values in 
            ' a special location suitable for editing. If the edits are canceled, then 
            ' the RevertToSaveValue function is called, which reverts back to the saved value.
            ' If the edits are permanent then the transmititem should be copied by creating
            ' a new transmititem with the saved parameters.
            _SavedParity = _Parity
            Dim DW As DataWord
            For Each DW In _DataWords
                DW.SaveValue()
            Next
        End Sub
        Public Sub RevertToSaveValue()
            ' For recording values. This function saves the current transmititem values in 
            ' a special location suitable for editing. If the edits are canceled, then 
            ' the RevertToSaveValue function is called, which reverts back to the saved value.
            ' If the edits are permanent then the transmititem should be copied by creating
            ' a new transmititem with the saved parameters.
            _Parity = _SavedParity
            Dim DW As DataWord
            For Each DW In _DataWords
                DW.RevertToSaveValue()
            Next
            ' Words don't need reverting here, the RevertToSaveValue for the DataWord does that.
        End Sub
        ''' <summary>
        ''' Removes the item from its set. The object still points to that set afterwards.
        ''' </summary>
        Public Sub Delete()
            _Set.TransmitItems.Remove(Me)
        End Sub
        Friend Sub SaveXML(ByRef xmlwr As XmlTextWriter)
            ' Save the information of this item to the XML file
            With xmlwr
                .WriteStartElement("transmititem")

                If Not _Source Is Nothing Then
                    Dim tstr As String
                    ' Format is RT,type,subaddress, with a fourth field holding the mode code for
                    ' mode messages. The type is written as its number, and LoadXML reads that
                    ' number back.
                    tstr = _Source.RT.Number & "," & _Source.MessageType & "," & _Source.SubAddress
                    If _Source.MessageType = MESSAGE_TYPE.MODE Then
                        Dim mm As ModeMessage = CType(_Source, ModeMessage)
                        tstr &= "," & mm.ModeCode
                    End If
                    .WriteAttributeString("source", tstr)
                End If
                If Not _Destination Is Nothing Then
                    Dim tstr As String
                    tstr = _Destination.RT.Number & "," & _Destination.MessageType & "," & _Destination.SubAddress
                    If _Destination.MessageType = MESSAGE_TYPE.MODE Then
                        Dim mm As ModeMessage = CType(_Destination, ModeMessage)
                        tstr &= "," & mm.ModeCode
                    End If
                    .WriteAttributeString("destination", tstr)
                End If

                .WriteAttributeString("wordcount", _WordCount)
                .WriteAttributeString("ref", _Reference)
                ' GOOD is not written, and on load a missing element leaves the default GOOD.
                If _Parity <> PARITY.GOOD Then .WriteElementString("parity", CInt(_Parity))

                ' Save dataword values (only if they are set)
                If _DataWords.DataWordsAreSet Then
                    Dim DW As DataWord
                    For Each DW In _DataWords
                        DW.SaveXML(xmlwr)
                    Next
                End If
            End With
            xmlwr.WriteEndElement()
        End Sub
        Friend Sub LoadXML(ByRef xmlrd As XmlTextReader)
            ' Load the information contained by this item
            Dim DW As DataWord
            With xmlrd
                If Not .GetAttribute("source") Is Nothing Then
                    Dim tstr() As String = .GetAttribute("source").Split(",")
                    ' 0 is Rx, 1 is Tx and 2 is Mode. These cases must stay in step with the
                    ' MESSAGE_TYPE numbers that SaveXML writes.
                    Select Case tstr(1)
                        Case "0"
                            _Source = _Set.Channel.RTs(tstr(0)).RxMessages(tstr(2))
                        Case "1"
                            _Source = _Set.Channel.RTs(tstr(0)).TxMessages(tstr(2))
                        Case "2"
                            ' Mode messages are looked up by mode code (fourth field), not by
                            ' subaddress.
                            _Source = _Set.Channel.RTs(tstr(0)).ModeMessages(tstr(3))
                    End Select
                End If
                If Not .GetAttribute("destination") Is Nothing Then
                    Dim tstr() As String = .GetAttribute("destination").Split(",")
                    Select Case tstr(1)
                        Case "0"
                            _Destination = _Set.Channel.RTs(tstr(0)).RxMessages(tstr(2))
                        Case "1"
                            _Destination = _Set.Channel.RTs(tstr(0)).TxMessages(tstr(2))
                        Case "2"
                            _Destination = _Set.Channel.RTs(tstr(0)).ModeMessages(tstr(3))
                    End Select
                End If
                ' The word count and the source must be known before the data words are built,
                ' because their number depends on both.
                _WordCount = CType(.GetAttribute("wordcount"), Integer)
                If Not .GetAttribute("ref") Is Nothing Then _Reference = CType(.GetAttribute("ref"), Integer)
                If _Source Is Nothing Then
                    ' BC -> RT message, use word count to define values
                    _DataWords = New DataWordCollection(Me, _WordCount)
                Else
                    ' RT -> BC message
                    _DataWords = New DataWordCollection(Me, 0)
                End If
                If Not .IsEmptyElement And .IsStartElement Then
                    .Read()
                    ' Reads until the closing transmititem tag, so no child element may use that
                    ' name.
                    Do Until .LocalName = "transmititem"
                        Select Case .LocalName
                            Case "parity"
                                _Parity = CType(xmlrd.ReadString(), PARITY)
                            Case "dataword"
                                DW = _DataWords(CType(.GetAttribute("number"), Integer))
                                DW.Raw = System.Convert.ToInt32(.GetAttribute("raw"))
                                If Not .GetAttribute("parity") Is Nothing Then
                                    DW.Parity = CType(.GetAttribute("parity"), PARITY)
                                End If
                        End Select
                        .Read()
                    Loop
                End If
            End With
        End Sub
#End Region
    End Class
End Namespace
