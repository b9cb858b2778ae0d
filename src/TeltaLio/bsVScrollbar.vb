Imports Microsoft.WindowsCE.Forms

Namespace TeltaLio
''' <summary>
''' Adds no members, so it behaves exactly like the base VScrollBar.
''' </summary>
Public Class bsVScrollbar
    Inherits System.Windows.Forms.VScrollBar

End Class
End Namespace
