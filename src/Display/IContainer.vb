Namespace Display

    ''' <summary>
    ''' System.ComponentModel also has an IContainer, so qualify the name where both namespaces are
    ''' imported.
    ''' </summary>
    Public Interface IContainer

        ''' <summary>Returns the collection of items within the current item</summary>
        ''' <remarks></remarks>
        ReadOnly Property PageItems() As PageItemCollection  'one list of items for all pages

    End Interface

End Namespace
