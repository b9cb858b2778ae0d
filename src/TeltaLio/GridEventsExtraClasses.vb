Option Strict On

Namespace TeltaLio
''' <summary>
''' Carries the grid that raised a lookup save, so a handler can work with that grid through
''' ReferringGrid.
''' </summary>
Public Class grdOnLookupSaveEventArgs
Inherits System.EventArgs
    Public ReferringGrid As DataGridExposed
    Public Sub New(ByVal rGrid As DataGridExposed)
        ReferringGrid = rGrid
    End Sub
End Class

''' <summary>
''' Reports one row's validation result; TableRow and FirstBadPromptRow stay -1 unless set, and the
''' constructor stores its first invalid prompt row argument in FirstBadPromptRow.
''' </summary>
Public Class grdOnValidateEventArgs
Inherits System.EventArgs
    Public PassedValidation As Boolean = False
    Public TableRow As Integer = -1
    Public FirstBadPromptRow As Integer = -1
    Public Sub New(ByVal tPassedValidation As Boolean, ByVal tTableRow As Integer, ByVal tFirstInvalidPromptRow As Integer)
        PassedValidation = tPassedValidation
        TableRow = tTableRow
        FirstBadPromptRow = tFirstInvalidPromptRow
    End Sub
End Class
End Namespace
