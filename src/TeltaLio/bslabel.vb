Imports Microsoft.WindowsCE.Forms

Namespace TeltaLio
''' <summary>
''' Adds no members, so it behaves exactly like the base Label.
''' </summary>
Public Class bslabel
    Inherits System.Windows.Forms.Label

End Class
End Namespace
