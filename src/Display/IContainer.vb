Namespace Display

    ''' <summary>
    ''' System.ComponentModel also has an IContainer, so qualify the name where both namespaces are
    ''' imported.
    ''' </summary>
    Public Interface IContainer

        ''' <summary>Returns the collection of items within the current item</summary>
        ''' <remarks></remarks>
        ReadOnly Property PageItems() As PageItemCollection  'one list of items for all pages
        ReadOnly Property Parent() As IContainer
        ReadOnly Property Page() As Page
        ReadOnly Property PageLocation() As System.Drawing.Point
        Property Font() As System.Drawing.Font
        Property ForeColour() As System.Drawing.Color
        Property BackColour() As System.Drawing.Color

    End Interface

End Namespace
