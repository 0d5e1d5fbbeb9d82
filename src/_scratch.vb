Namespace A717
Public Class SubFrame
End Class
Public Class [Set]
End Class
Public Class SetCollection
End Class
Public Class SequenceItem
End Class
Public Class SequenceItemCollection
End Class
End Namespace
