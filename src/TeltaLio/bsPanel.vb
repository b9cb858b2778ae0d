Imports Microsoft.WindowsCE.Forms

Namespace TeltaLio
''' <summary>
''' Adds no members, so it behaves exactly like the base Panel.
''' </summary>
Public Class bsPanel
    Inherits System.Windows.Forms.Panel

End Class
End Namespace
