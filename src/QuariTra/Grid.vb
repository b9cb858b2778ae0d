Option Explicit On
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports System.Data.SqlClient
Imports System.Windows.Forms

Namespace QuariTra
''' <summary>
''' Keeps an ordered list of sort fields, newest first, capped at MaxFieldsTracked. Every
''' AddSortField overload builds a SortItemClass and passes it to the two-argument version. That
''' version either changes the direction of an existing field or inserts a new field at the front,
''' dropping the oldest. Field names are compared in lower case throughout. SortString turns the
''' list into a comma-separated "name ASC|DESC" expression and rebuilds the list from one.
''' </summary>
Public Class SortItemList
  Inherits ArrayList
  Public MaxFieldsTracked As Integer = 4
  Public MaxFieldsInSort As Integer = 4

  Sub AddSortField(ByVal CallingGrid As DataGridExposed, ByVal ColumnNumber As Integer)
    Me.AddSortField(New SortItemClass(CallingGrid, ColumnNumber))
  End Sub

  Sub AddSortField(ByVal FldName As String)
    Me.AddSortField(New SortItemClass(FldName.ToLower))
  End Sub

  Sub AddSortField(ByVal SortItem As SortItemClass)
    Me.AddSortField(SortItem, False)
  End Sub

  ''' <summary>
  ''' An existing field keeps its position and only its direction changes. A new field takes the
  ''' direction carried by SortItem, which the grid-column constructor sets to Descending. So the
  ''' first tap on a column sorts descending and the next tap toggles it to ascending.
  ''' </summary>
  Sub AddSortField(ByVal SortItem As SortItemClass, ByVal ForceDirection As Boolean)
    Dim FldName As String = SortItem.FldName.ToLower
    Dim Direction As System.ComponentModel.ListSortDirection = SortItem.Direction

    Dim ItemFound As Boolean = False
    For i As Integer = 0 To Count - 1
      Dim ThisSortItem As SortItemClass = Me(i)
      If ThisSortItem.FldName = FldName Then
        If ForceDirection Then
          ThisSortItem.Direction = Direction
        Else
          If ThisSortItem.Direction = ListSortDirection.Ascending Then
            ThisSortItem.Direction = ListSortDirection.Descending
          Else
            ThisSortItem.Direction = ListSortDirection.Ascending
          End If
        End If
        ItemFound = True
        Exit For
      End If
    Next
    If Not ItemFound Then
      ' With the default cap of 4, adding a fifth distinct field drops the entry at index 3, the
      ' oldest one, before the new field goes to index 0.
      If Count >= MaxFieldsTracked Then Me.RemoveAt(Count - 1) ' delete the last item
      Me.Insert(0, New SortItemClass(FldName, Direction))
    End If
  End Sub

  ''' <summary>
  ''' Lowercases the argument so the match ignores case, and returns -1 when the field is absent.
  ''' </summary>
  Private Function ItemNo(ByVal FldName As String) As Integer
    FldName = FldName.ToLower
    For i As Integer = 0 To Count - 1
      Dim SortItem As SortItemClass = Me(i)
      If SortItem.FldName = FldName Then
        Return i
      End If
    Next
    Return -1
  End Function

  Public Overloads Property SortString() As String
    Get
      ' Starting from Nothing means an empty list yields Nothing rather than an empty string. For
      ' example, [qty DESC, item ASC] gives "qty DESC,item ASC".
      Dim Result As String = Nothing
      For i As Integer = 0 To Count - 1
        Dim SortItem As SortItemClass = Me(i)
        Dim ThisSort As String = SortItem.FldName & " " & CStr(IIf(SortItem.Direction = ListSortDirection.Ascending, "ASC", "DESC"))
        If String.IsNullOrEmpty(Result) Then
          Result = ThisSort
        Else
          Result = Result & "," & ThisSort
        End If
      Next
      Return Result
    End Get
    Set(ByVal value As String)
      ' A part with no direction, or with anything other than DESC, becomes Ascending here, unlike
      ' the Descending default in SortItemClass.
      If value Is Nothing Then
        Me.Clear()
        Exit Property
      End If
      Dim sl As String() = value.Split(","c)
      Me.Clear()
      For Each s As String In sl
        Dim s1() As String = s.Split(" "c)
        ' A name repeated in the string does not add a second entry. It updates the earlier
        ' entry's direction, and only when the repeat carries a direction.
        Dim i As Integer = ItemNo(s1(0))
        If i > -1 Then
          If s1.Length > 1 Then
            Dim ThisSortItem As SortItemClass = Me(i)
            If s1(1).ToUpper = "DESC" Then
              ThisSortItem.Direction = ListSortDirection.Descending
            Else
              ThisSortItem.Direction = ListSortDirection.Ascending
            End If
          End If

        Else
          Dim FldName As String = s1(0).ToLower
          Dim Direction As System.ComponentModel.ListSortDirection
          If (s1.Length > 1) AndAlso (s1(1).ToUpper = "DESC") Then
            Direction = ListSortDirection.Descending
          Else
            Direction = ListSortDirection.Ascending
          End If
          Me.Add(New SortItemClass(FldName, Direction))
          'stop adding once the number to track is reached
          If Count >= MaxFieldsTracked Then
            Exit For
          End If
        End If
      Next
    End Set
  End Property

  ''' <summary>
  ''' Restores both caps to their declared defaults as well as emptying the list.
  ''' </summary>
  Sub Reset()
    Me.Clear()
    MaxFieldsTracked = 4
    MaxFieldsInSort = 4
  End Sub

  Default Public Overloads Property Item(ByVal index As Integer) As SortItemClass
    Get
      ' DirectCast throws InvalidCastException if something other than a SortItemClass was stored
      ' through the base ArrayList members.
      Return DirectCast(MyBase.Item(index), SortItemClass)
    End Get
    Set(ByVal value As SortItemClass)
      MyBase.Item(index) = value
    End Set
  End Property

End Class

''' <summary>
''' Passes a sort list with a sort event, together with the Handled and Sorted flags.
''' </summary>
Public Class grdSortEventArgs
  Inherits System.EventArgs
  Public Handled As Boolean = False
  Public SortList As New SortItemList
  Public Sorted As Boolean = False

  Public Sub New(ByVal SortList As SortItemList, ByVal Sorted As Boolean)
    MyBase.New()
    ' Replaces the list created by the field initializer with the caller's instance, so changes a
    ' handler makes to SortList reach the caller's list.
    Me.SortList = SortList
    Me.Sorted = Sorted
  End Sub

  Public Sub New()
    MyBase.New()
  End Sub

End Class

''' <summary>
''' Holds one field name and its direction; every constructor that takes a name stores it
''' lowercased.
''' </summary>
Public Class SortItemClass
  Public Direction As System.ComponentModel.ListSortDirection = ListSortDirection.Descending
  Public FldName As String = Nothing
  Sub New()
  End Sub

  Sub New(ByVal FldName As String)
    Me.FldName = FldName.ToLower
    Direction = ListSortDirection.Descending
  End Sub


  Sub New(ByVal FldName As String, ByVal Direction As System.ComponentModel.ListSortDirection)
   Me.Direction = Direction
   Me.FldName = FldName.ToLower
  End Sub

  Sub New(ByVal CallingGrid As DataGridExposed, ByVal ColumnNumber As Integer)
    MyBase.New()
    Direction = ListSortDirection.Descending
    ' Lowercasing the name from Main.ColumnFieldName lets it match the names SortItemList compares
    ' against.
    Me.FldName = Main.ColumnFieldName(CallingGrid, ColumnNumber).ToLower
  End Sub
End Class
End Namespace
