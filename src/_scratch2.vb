Namespace Zeus_Data
Public Class Package
Public Sub New(n As String)
End Sub
End Class
End Namespace
