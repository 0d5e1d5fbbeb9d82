Namespace M1553

''' <summary>
''' Base type for a word received on the bus, holding its parity, Manchester and sync flags and its
''' raw bits.
''' </summary>
Public MustInherit Class BaseWord

#Region "Declarations"
        Friend _Parity As PARITY
        Friend _ManchesterError As Boolean
        Friend _LostSync As Boolean
        ''' <summary>
        ''' 18 bits fit in an Integer with room to spare.
        ''' </summary>
        Friend _Raw As Integer
#End Region
#Region "Properties"
        ''' <summary>
        ''' The parity of the word
        ''' </summary>
        ReadOnly Property Parity() As PARITY
            Get
                Return _Parity
            End Get
        End Property
        ''' <summary>
        ''' True if word contains any manchester encoding errors (<b>not available on recovered messages</b>):
        ''' </summary>
        ReadOnly Property ManchesterError() As Boolean
            Get
                Return _ManchesterError
            End Get
        End Property
        ''' <summary>
        ''' <b>Bus Controller:</b> True if transmitted word is separated by less than 3
        ''' MIL-STD-1553 clock cycles from the previous word<br />
        ''' <b>Remote Terminal:</b> True if received sync type does not match expected sync type (command/status word vs data word)
        ''' </summary>
        ReadOnly Property LostSync() As Boolean
            Get
                Return _LostSync
            End Get
        End Property
        ''' <summary>
        ''' Raw word (18-bit)
        ''' </summary>
        ReadOnly Property Raw() As Integer
            Get
                Return _Raw
            End Get
        End Property

#End Region
#Region "Methods"
        ''' <summary>
        ''' The default writes nothing, so a subclass that does not override it adds no output to
        ''' the builder.
        ''' </summary>
        Public Overridable Sub Serialise(ByRef xml As System.Text.StringBuilder)

        End Sub
#End Region

    End Class
End Namespace
