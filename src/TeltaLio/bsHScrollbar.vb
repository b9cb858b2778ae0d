Imports Microsoft.WindowsCE.Forms

Namespace TeltaLio
''' <summary>
''' Adds no members, so it behaves exactly like the base HScrollBar.
''' </summary>
Public Class bsHScrollbar
    Inherits System.Windows.Forms.HScrollBar

End Class
End Namespace
