' Holds the format settings shared by data items: how raw bits are converted (conversion type,
' sign and MSB positions, length, weight, precision, units, prefixes, enumeration texts), plus a
' list of value triggers. Setting ConversionType clears the settings that the chosen conversion
' does not use. GetRange gives the format to Convert to get min and max display strings and their
' numeric values. CheckTriggers feeds each new value to every Trigger and marks an event on the HW
' for each one that newly becomes true. Subclasses supply the bus type and XML load and save.
Imports System.Collections
Imports System.Xml
Imports Zeus_Data
Imports System.Drawing

Namespace Data
    Public MustInherit Class BaseDataItem
#Region "Protected Members"
        Protected _ID As String
#End Region
#Region " Public Properties "

        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property ID() As String
            Get
                Return _ID
            End Get
        End Property

#End Region


#Region " Enumerated Data Types / Text "
        ''' <summary>
        ''' Defaults to 29 alongside the default two's complement conversion.
        ''' </summary>
        Private _SignPos As Integer = 29
        ''' <summary>
        ''' Position of the sign bit
        ''' </summary>
        Public Property SignPos() As Integer
            Get
                Return _SignPos
            End Get
            Set(ByVal Value As Integer)
                ' Only two's complement and signed binary keep a sign position; any other
                ' conversion stores 0 whatever value is given. Set ConversionType before SignPos,
                ' or a position assigned under another type will already have become 0.
                If _ConversionType = CONVERSION_TYPE.CV_TWOSCOMP Or _ConversionType = CONVERSION_TYPE.CV_SIGNED_BIN Then
                    _SignPos = Value
                Else
                    _SignPos = 0
                End If
            End Set
        End Property

        Private _ConversionType As CONVERSION_TYPE = CONVERSION_TYPE.CV_TWOSCOMP

        Public Property ConversionType() As CONVERSION_TYPE
            Get
                Return _ConversionType
            End Get
            Set(ByVal Value As CONVERSION_TYPE)
                ' The field is assigned before the Select so the SignPos setter below sees the new
                ' type.
                _ConversionType = Value
                Select Case _ConversionType
                    ' Enum and discrete keep their EnumText, since the texts are the value labels.
                    Case CONVERSION_TYPE.CV_ENUM, CONVERSION_TYPE.CV_DISCRETE 'No sign, MSB weight, precision, EU, positive/negative prefix. enum text = value
                        SignPos = 0
                        MSBWeight = 0
                        Precision = 0
                        Units = ""
                        PositivePrefix = ""
                        NegativePrefix = ""
                    ' These types use none of the numeric format settings or texts, so all of them
                    ' are cleared.
                    Case CONVERSION_TYPE.CV_DATE, CONVERSION_TYPE.CV_DATE_FLT_LEG, CONVERSION_TYPE.CV_BIN_TIME, CONVERSION_TYPE.CV_BCD_TIME, CONVERSION_TYPE.CV_BIT18_0_05, CONVERSION_TYPE.CV_BIT14_0_5, CONVERSION_TYPE.CV_BINARY, CONVERSION_TYPE.CV_DECIMAL, CONVERSION_TYPE.CV_LAT, CONVERSION_TYPE.CV_LONG, CONVERSION_TYPE.CV_HEX, CONVERSION_TYPE.CV_PLUS100
                        SignPos = 0
                        MSBWeight = 0
                        Precision = 0
                        Units = ""
                        PositivePrefix = ""
                        NegativePrefix = ""
                        EnumText = ""
                    ' Unsigned binary and unsigned BCD keep Precision and Units but drop sign,
                    ' weight, prefixes and texts.
                    Case CONVERSION_TYPE.CV_UNSIGNED_BIN, CONVERSION_TYPE.CV_BCD_NO_SIGN 'No sign, MSB weight, prefixes. Precision >= 0
                        SignPos = 0
                        MSBWeight = 0
                        PositivePrefix = ""
                        NegativePrefix = ""
                        EnumText = ""
                    ' CV_BCD_SSM_SIGN keeps Precision, Units and both prefixes.
                    Case CONVERSION_TYPE.CV_BCD_SSM_SIGN 'No sign, MSB weight. Precision >= 0
                        SignPos = 0
                        MSBWeight = 0
                        EnumText = ""
                    ' Remaining types, including two's complement and signed binary, keep every
                    ' numeric setting and only lose the texts.
                    Case Else
                        EnumText = ""
                End Select
            End Set
        End Property

        Private _EnumText() As String
        <System.ComponentModel.Category("General"), System.ComponentModel.[ReadOnly](True)> _
        Public Property EnumTextArray() As String()
            Get
                Return _EnumText
            End Get
            Set(ByVal Value As String())
                _EnumText = Value
            End Set
        End Property

        ''' <summary>
        ''' Joins the texts with semicolons and drops the trailing one. For example, {"OFF","ON"}
        ''' builds "OFF;ON;" and returns "OFF;ON". Math.Max keeps Mid from getting a negative length
        ''' when the array is empty.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Property EnumText() As String
            Get
                If _EnumText Is Nothing Then
                    Return ""
                Else
                    Dim ReturnValue As String = ""
                    For Index As Integer = 0 To _EnumText.Length - 1
                        ReturnValue &= _EnumText(Index) & ";"
                    Next
                    Return Mid(ReturnValue, 1, Math.Max(ReturnValue.Length - 1, 0))
                End If
            End Get
            Set(ByVal Value As String)
                ' Splitting on semicolons reverses the getter, so a round trip keeps the same
                ' entries.
                _EnumText = Value.Split(";"c)
            End Set
        End Property

        ''' <summary>
        ''' Reads past the end return an empty string and writes past the end are ignored; the array
        ''' is never grown here.
        ''' </summary>
        Public Property EnumText(ByVal Index As Integer) As String
            Get
                If _EnumText Is Nothing Then
                    Return ""
                ElseIf Index >= _EnumText.Length Then
                    Return ""
                Else
                    Return _EnumText(Index)
                End If
            End Get
            Set(ByVal Value As String)
                If _EnumText Is Nothing Then
                    'Ignore
                ElseIf Index >= _EnumText.Length Then
                    'Ignore
                Else
                    _EnumText(Index) = Value
                End If
            End Set
        End Property

        Private _PositivePrefix As String = ""
        Public Property PositivePrefix() As String
            Get
                Return _PositivePrefix
            End Get
            Set(ByVal Value As String)
                ' Nothing is normalised to an empty string, so the getter never returns Nothing.
                If Value Is Nothing Then
                    _PositivePrefix = ""
                Else
                    _PositivePrefix = Value
                End If
            End Set
        End Property
        Private _NegativePrefix As String = "-"
        Public Property NegativePrefix() As String
            Get
                Return _NegativePrefix
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    _NegativePrefix = ""
                Else
                    _NegativePrefix = Value
                End If
            End Set
        End Property


#End Region

#Region " Triggers "

        Protected _TriggersEnabled As Boolean = False
        ''' <summary>
        ''' Exposed directly through Triggers, so callers add and remove Trigger objects on this
        ''' list.
        ''' </summary>
        Protected _Triggers As New ArrayList
        Public Property TriggersEnabled() As Boolean
            Get
                Return _TriggersEnabled
            End Get
            Set(ByVal Value As Boolean)
                _TriggersEnabled = Value
            End Set
        End Property

        Public ReadOnly Property Triggers() As ArrayList
            Get
                Return _Triggers
            End Get
        End Property

#End Region

#Region " Range "

        ''' <summary>
        ''' Copies this item's format into Convert's settings, asks it for the min and max display
        ''' strings of the current conversion type, then parses those strings back through
        ''' GetStringValue to get the numeric bounds. All four results come back through the ByRef
        ''' arguments.
        ''' </summary>
        Public Sub GetRange(ByRef MinValue As Double, ByRef MinDisplayValue As String, ByRef MaxValue As Double, ByRef MaxDisplayValue As String)
            Convert.Enum_Text = EnumText
            Convert.Length = Length
            Convert.MSB_Pos = MSBPos
            Convert.MSB_Weight = MSBWeight
            Convert.Positive = PositivePrefix
            Convert.Negative = NegativePrefix
            Convert.Precision = Precision
            Convert.Sign_Pos = SignPos
            Convert.GetRange(_ConversionType, MinDisplayValue, MaxDisplayValue)
            MinValue = Convert.GetStringValue(Me, MinDisplayValue)
            MaxValue = Convert.GetStringValue(Me, MaxDisplayValue)
        End Sub

#End Region

#Region " Reset "

        ''' <summary>
        ''' Clears every trigger's latched state so the next matching value fires again.
        ''' </summary>
        Public Sub ResetTriggers()
            Dim Trigger As Trigger
            For Each Trigger In _Triggers
                Trigger.Reset()
            Next
        End Sub

#End Region

#Region " Overrides "

        Public Overrides Function ToString() As String
            Return Name
        End Function

#End Region

#Region " Public Members "

        ''' <summary>
        ''' Used by ToString and in the event text built by CheckTriggers.
        ''' </summary>
        Public Name As String
        Public MSBPos As Integer = 28
        Public Length As Integer = 12
        Public MSBWeight As Double = 2048
        Public Precision As Integer = 2
        Public Units As String
        Public Comment As String
        Public Visible As Boolean = True

        Public MustOverride ReadOnly Property BusType() As BUS_TYPE

        Friend MustOverride Sub SaveXML(ByRef xmlwr As XmlTextWriter)
        Friend MustOverride Sub LoadXML(ByRef xmlrd As XmlTextReader)
        Friend MustOverride ReadOnly Property XMLRepresentation() As String
#End Region

#Region " Friend Members "

        ''' <summary>
        ''' Feeds the value to each trigger. A trigger that newly becomes true marks an event at
        ''' Time, described as the item Name, the comparator string and the threshold, with the
        ''' trigger's Text attached.
        ''' </summary>
        Friend Sub CheckTriggers(ByVal Value As Double, ByVal Time As Long, ByRef HW As HW)
            Dim Trigger As Trigger
            For Each Trigger In _Triggers
                If Trigger.SetValue(Value) Then
                    HW.MarkEvent(Time, Name & " " & Helper.GetComparitorString(Trigger.Comparitor) & " " & Trigger.ComparitorValue, Trigger.Text, "")
                End If
            Next
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Compares incoming values against a fixed threshold and reports only the moment the
    ''' comparison becomes true.
    ''' </summary>
    Public Class Trigger
        Private _Parent As BaseDataItem
        Private _Comparitor As FORMAT_COMPARITOR
        Public Property Comparitor() As FORMAT_COMPARITOR
            Get
                Return _Comparitor
            End Get
            Set(ByVal Value As FORMAT_COMPARITOR)
                _Comparitor = Value
            End Set
        End Property
        Private _ComparitorValue As Double
        Public Property ComparitorValue() As Double
            Get
                Return _ComparitorValue
            End Get
            Set(ByVal Value As Double)
                _ComparitorValue = Value
            End Set
        End Property
        Private _Text As String
        Public Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal Value As String)
                _Text = Value
            End Set
        End Property
        ''' <summary>
        ''' Latched result of the previous comparison, used to detect the change from not met to
        ''' met.
        ''' </summary>
        Private _Set As Boolean = False
        Public Sub New(ByRef Parent As BaseDataItem, ByVal Comparitor As FORMAT_COMPARITOR, ByVal ComparitorValue As Double, ByVal Text As String)
            _Parent = Parent
            _Comparitor = Comparitor
            _ComparitorValue = ComparitorValue
            _Text = Text
        End Sub

        Public Sub Reset()
            _Set = False
        End Sub

        ''' <summary>
        ''' Re-evaluates the comparison on each call and returns True only when it changes from not
        ''' met to met. Example with EQUAL_OR_GREATER 100: the values 90, 105, 110, 95, 120 give
        ''' False, True, False, False, True.
        ''' </summary>
        Public Function SetValue(ByVal Value As Double) As Boolean
            Dim PrevSet As Boolean = _Set
            ' Cleared first so a value that no longer matches, or a comparator not listed below,
            ' leaves the trigger unset and ready to fire again.
            _Set = False
            Select Case _Comparitor
                Case FORMAT_COMPARITOR.EQUALS
                    If Value = _ComparitorValue Then _Set = True
                Case FORMAT_COMPARITOR.NOT_EQUALS
                    If Value <> _ComparitorValue Then _Set = True
                Case FORMAT_COMPARITOR.EQUAL_OR_GREATER
                    If Value >= _ComparitorValue Then _Set = True
                Case FORMAT_COMPARITOR.EQUAL_OR_LESS
                    If Value <= _ComparitorValue Then _Set = True
                Case FORMAT_COMPARITOR.GREATER
                    If Value > _ComparitorValue Then _Set = True
                Case FORMAT_COMPARITOR.LESS
                    If Value < _ComparitorValue Then _Set = True
            End Select
            If _Set And Not PrevSet Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Enum FORMAT_COMPARITOR
            EQUALS
            NOT_EQUALS
            EQUAL_OR_GREATER
            EQUAL_OR_LESS
            GREATER
            LESS
        End Enum
    End Class
End Namespace
