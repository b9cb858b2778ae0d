Option Strict On

Namespace TeltaLio
''' <summary>
''' Pop-up menu offering Yes, No, Cancel and Sort for a DataGridExposed. A click becomes one
''' OnSelection event carrying the grid, the cell and the choice.
''' </summary>
Public Class ContextMenuClass_YncSort
    Inherits System.Windows.Forms.ContextMenu

    Friend WithEvents mnuPopupYes As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupNo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupCancel As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopupSort As System.Windows.Forms.MenuItem


    ''' <summary>
    ''' Context for the pop-up: Show needs CallingGrid set, and CallingCell is passed unchanged to
    ''' OnSelection handlers.
    ''' </summary>
    Public CallingGrid As DataGridExposed = Nothing
    Public CallingCell As DataGridCell = Nothing
    ''' <summary>
    ''' Point is a structure, so Nothing here means (0,0). Show places the menu at this point
    ''' relative to the grid's top-level control.
    ''' </summary>
    Public CallingPoint As Point = Nothing

    Event OnSelection(sender As Object, e As EventArgs_YncSort)

    ''' <summary>
    ''' Items are added in display order, and the ampersands mark each item's access key.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mnuPopupYes = New MenuItem
        mnuPopupNo = New MenuItem
        mnuPopupCancel = New MenuItem
        mnuPopupSort = New MenuItem
        mnuPopupYes.Text = "&Yes"
        mnuPopupNo.Text = "&No"
        mnuPopupCancel.Text = "&Cancel"
        mnuPopupSort.Text = "&Sort"

        ' If a lot of menus happen, then assigning their own events handlers might be best, this is gunna be called quite often
        MyBase.MenuItems.Add(mnuPopupYes)
        MyBase.MenuItems.Add(mnuPopupNo)
        MyBase.MenuItems.Add(mnuPopupCancel)
        MyBase.MenuItems.Add(mnuPopupSort)
    End Sub
    Public Sub New(ByVal CallingGrid As DataGridExposed)
        Me.New()
        Me.CallingGrid = CallingGrid
    End Sub
    ''' <summary>
    ''' Stores the context and shows the menu at once, so CallingGrid must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal CallingGrid As DataGridExposed, _
                   ByVal CallingCell As DataGridCell, _
                   ByVal CallingPoint As Point)
        Me.New()
        Me.CallingGrid = CallingGrid
        Me.CallingCell = CallingCell
        Me.CallingPoint = CallingPoint
        Me.Show()
    End Sub
    ''' <summary>
    ''' The base dispose runs first, and the context and item list are cleared only on an explicit
    ''' dispose.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        If disposing Then
            CallingGrid = Nothing
            CallingCell = Nothing
            CallingPoint = Nothing
            MyBase.MenuItems.Clear()
        End If
    End Sub

    Private Sub mnuPopup_Popup(sender As Object, e As System.EventArgs) Handles MyBase.Popup
    End Sub
    Private Sub mnuPopupCancel_Click(sender As Object, e As System.EventArgs) Handles mnuPopupCancel.Click
        IssueOnSelectEvent(YncSortEnum.Cancel)
    End Sub
    Private Sub mnuPopupNo_Click(sender As Object, e As System.EventArgs) Handles mnuPopupNo.Click
        IssueOnSelectEvent(YncSortEnum.No)
    End Sub
    Private Sub mnuPopupSort_Click(sender As Object, e As System.EventArgs) Handles mnuPopupSort.Click
        IssueOnSelectEvent(YncSortEnum.Sort)
    End Sub
    Private Sub mnuPopupYes_Click(sender As Object, e As System.EventArgs) Handles mnuPopupYes.Click
        IssueOnSelectEvent(YncSortEnum.Yes)
    End Sub

    ''' <summary>
    ''' All four click handlers come here, so the event arguments are built in one place from the
    ''' current grid and cell.
    ''' </summary>
    Private Sub IssueOnSelectEvent(pSelection As YncSortEnum)
        Dim evArg As EventArgs_YncSort = New EventArgs_YncSort(Me.CallingGrid, Me.CallingCell, pSelection)
        RaiseEvent OnSelection(Me, evArg)
    End Sub
    Public Overloads Sub Show()
        MyBase.Show(CallingGrid.TopLevelControl, CallingPoint)
    End Sub
    ''' <summary>
    ''' Updates the cell and point before showing, letting one menu instance be reused for each grid
    ''' tap.
    ''' </summary>
    Public Overloads Sub Show(ByVal CallingCell As Windows.Forms.DataGridCell, _
                              ByVal CallingPoint As Point)
        Me.CallingCell = CallingCell
        Me.CallingPoint = CallingPoint
        Me.Show()
    End Sub
End Class
End Namespace
