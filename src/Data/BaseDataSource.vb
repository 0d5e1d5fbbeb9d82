Imports DorbeRen.HW_DLLS

Namespace Data
''' <summary>
''' Lets late-bound VB code use a data source directly where its Value is expected.
''' </summary>
<System.Reflection.DefaultMember("Value")> _
Public MustInherit Class BaseDataSource
    ''' <summary>
    ''' Base for data sources. Derived classes fill _Message, _DataItem and the value fields, since
    ''' the constructor sets none of them.
    ''' </summary>
    Protected _Message As IMessage
    Protected _DataItem As BaseDataItem
    Protected _DataSourceType As DATASOURCE_TYPE
    ''' <summary>
    ''' Kept in step with the display text by the _DisplayValue setter. Write the text through that
    ''' property, not __DisplayValue, or _Value goes stale.
    ''' </summary>
    Friend _Value As Double = 0
    Friend Property _DisplayValue() As String
        Get
            Return __DisplayValue
        End Get
        Set(ByVal Value As String)
            __DisplayValue = Value
            ' Conversion follows _DataItem's conversion type, so _DataItem must be set before
            ' non-empty text is assigned.
            _Value = Convert.GetStringValue(_DataItem, __DisplayValue)
        End Set
    End Property
    Private __DisplayValue As String = ""
    ''' <summary>
    ''' Starts at -1 until a raw word is stored.
    ''' </summary>
    Friend _Raw As Int64 = -1

#Region "Public Properties"
    ''' <summary>
    ''' Gets a BaseDataItem object defining the type and structure of the data
    ''' extracted from this DataSource by the compiled DataSourceCalculator.
    ''' </summary>
    ''' <value>A BaseDataItem object.</value>
    ''' <remarks>
    ''' <para>VB Sub: DataItem</para>
    ''' <para>VB Function: GetDataItem()</para>
    ''' </remarks>
    Public ReadOnly Property DataItem() As BaseDataItem
        Get
            Return _DataItem
        End Get
    End Property

    ''' <summary>
    ''' Gets a double representing the extracted, decoded, danger constrained DataSource.
    ''' </summary>
    ''' <param name="Format">An optional argument defining the format in which to return the DataSource in the case the DataItem returns multiple formats.</param>
    ''' <value>A double.</value>
    ''' <remarks>
    ''' <para>VB Sub: Value(Format)</para>
    ''' <para>VB Function: GetValue(Format)</para>
    ''' </remarks>
    Public MustOverride ReadOnly Property Value(Optional ByVal Format As Byte = 0) As Double

    ''' <summary>
    ''' Compiles a string representing the extracted, decoded, danger constrained DataSource.
    ''' </summary>
    ''' <param name="Format">An optional argument defining the format in which to return the DataSource in the case the DataItem returns multiple formats.</param>
    ''' <returns>A string.</returns>
    ''' <remarks>
    ''' <para>VB Sub: DisplayValue(Format)</para>
    ''' <para>VB Function: GetDisplayValue(Format)</para>
    ''' </remarks>
    Public MustOverride ReadOnly Property DisplayValue(Optional ByVal Format As Byte = 0) As String

    ''' <summary>
    ''' Gets the extracted, undecoded data from this DataSource before any danger constraints are applied.
    ''' </summary>
    ''' <value>A long.</value>
    ''' <remarks>
    ''' <para>VB Sub: Raw</para>
    ''' <para>VB Function: GetRaw()</para>
    ''' </remarks>
    Public MustOverride ReadOnly Property Raw() As Int64

    ''' <summary>
    ''' Gets a DATASOURCE_TYPE value describing the type of this data source.
    ''' </summary>
    ''' <value>A DATASOURCE_TYPE value.</value>
    ''' <remarks>
    ''' <para>VB Sub: DataSourceType</para>
    ''' <para>VB Function: GetDataSourceType()</para>
    ''' </remarks>
    Public MustOverride ReadOnly Property DataSourceType() As DATASOURCE_TYPE

    Public MustOverride ReadOnly Property Editable() As Boolean

    ''' <summary>
    ''' Returns the age of this datasource
    ''' </summary>
    Public MustOverride Function GetAge() As DATA_AGE

    ''' <summary>
    ''' Returns true if the DataSource can return its value in a particular format, otherwise false.
    ''' </summary>
    ''' <param name="Format">The format to test.</param>
    ''' <returns>A boolean.</returns>
    ''' <remarks>
    ''' <para>VB Sub: IsFormatableType(Format)</para>
    ''' <para>VB Function: GetIsFormatableType(Format)</para>
    ''' </remarks>
    Public MustOverride Function IsFormatableType(ByVal Format As Byte) As Boolean
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Gets the minimum and maximum allowable values for this datasource.
    ''' </summary>
    ''' <param name="MinValue">The minimum allowable value (encoded).</param>
    ''' <param name="MinDisplayValue">The minimum allowable value (decoded).</param>
    ''' <param name="MaxValue">The maximum allowable value (encoded).</param>
    ''' <param name="MaxDisplayValue">The maximum allowable value (decoded).</param>
    ''' <param name="Format">An optional argument defining the format in which to return the DataSource in the case the DataItem returns multiple formats.</param>
    ''' <remarks>
    ''' <para>VB Sub: GetRange(MinValue, MinDisplayValue, MaxValue, MaxDisplayValue, Format)</para>
    ''' </remarks>
    Public MustOverride Sub GetRange(ByRef MinValue As Double, ByRef MinDisplayValue As String, ByRef MaxValue As Double, ByRef MaxDisplayValue As String, Optional ByVal Format As Byte = 0)
#End Region

#Region "Public Overrides"
    ''' <summary>
    ''' Converts this object to a string.
    ''' </summary>
    ''' <returns>A String</returns>
    Public Overrides Function ToString() As String
        ' Prefers the data item's text, then the message's, then "Unknown".
        If Not _DataItem Is Nothing Then
            Return _DataItem.ToString
        ElseIf Not _Message Is Nothing Then
            Return _Message.ToString
        Else
            Return "Unknown"
        End If
    End Function
#End Region

    Public Sub New()

    End Sub

    Public ReadOnly Property Message() As IMessage
        Get
            Return _Message
        End Get
    End Property
End Class

End Namespace
