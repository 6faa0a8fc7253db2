' Stand-in for the ctrsNF control library, which is not served: a TreeView that draws without
' flicker.
Namespace ctrsNF
    Public Class TreeViewFF
        Inherits TreeView

        Public Sub New()
            DoubleBuffered = True
        End Sub
    End Class
End Namespace
