Imports System.ComponentModel
Imports Symbol.Barcode

Namespace TeltaLio
Public Class SortItemList
    Inherits ArrayList

    ''' <summary>
    ''' Upper bound on list length; a new field arriving at a full list pushes out the last (oldest)
    ''' entry, and the SortString setter stops reading fields once the list reaches this count.
    ''' </summary>
    Public MaxFieldsTracked As Integer = 4
    Public MaxFieldsInSort As Integer = 4

    Public Sub AddSortField(ByVal CallingGrid As DataGridExposed, ByVal ColumnNumber As Integer)
        Me.AddSortField(New SortItemClass(CallingGrid, ColumnNumber))
    End Sub

    Public Sub AddSortField(ByVal FldName As String)
        Me.AddSortField(New SortItemClass(FldName.ToLower))
    End Sub

    Public Sub AddSortField(ByVal SortItem As SortItemClass)
        Me.AddSortField(SortItem, False)
    End Sub

    ''' <summary>
    ''' A listed field keeps its position and gets its direction flipped, or set to the given item's
    ''' direction when ForceDirection is True. For example, [qty ASC, name DESC] plus "name" gives
    ''' [qty ASC, name ASC]. An unlisted field goes to the front.
    ''' </summary>
    Public Sub AddSortField(ByVal SortItem As SortItemClass, ByVal ForceDirection As Boolean)
        Dim FldName As String
        Dim Direction As ListSortDirection
        ' Lowercasing here matches the lowercase names every SortItemClass constructor stores, so
        ' the comparison below ignores case.
        FldName = (SortItem.FldName.ToLower)
        Direction = SortItem.Direction

        Dim AlreadyExists As Boolean = False
        For i As Integer = 0 To Me.Count - 1
            Dim CurItem As SortItemClass = DirectCast(Me.Item(i), SortItemClass)
            If CurItem.FldName = FldName Then
                If ForceDirection Then
                    CurItem.Direction = Direction
                ElseIf CurItem.Direction = ListSortDirection.Ascending Then
                    CurItem.Direction = ListSortDirection.Descending
                Else
                    CurItem.Direction = ListSortDirection.Ascending
                End If
                AlreadyExists = True
                Exit For
            End If
        Next i

        If AlreadyExists = False Then
            ' Trimming before inserting keeps Count at or below MaxFieldsTracked. With four
            ' entries and a cap of 4, the fourth is dropped and the new field becomes index 0.
            If Me.Count >= MaxFieldsTracked Then Me.RemoveAt(Me.Count - 1)
            ' A fresh item is stored, so later changes to the caller's SortItem do not reach the
            ' list.
            Me.Insert(0, New SortItemClass(FldName, Direction))
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of a field by case-insensitive name, or -1 when it is not listed.
    ''' </summary>
    Private Function ItemNo(ByVal FldName As String) As Integer
        FldName = FldName.ToLower
        Dim CurItem As SortItemClass
        For i As Integer = 0 To Me.Count - 1

            CurItem = Me.Item(i)
            If CurItem.FldName = FldName Then
                Return i
            End If

        Next
        Return -1
    End Function

    ''' <summary>
    ''' The getter writes entries in list order as "field ASC" or "field DESC" joined by commas, and
    ''' returns Nothing for an empty list.
    ''' </summary>
    Public Property SortString() As String
        Get
            Dim retVal As String = Nothing
            For i As Integer = 0 To Me.Count - 1
                Dim CurItem As SortItemClass = Me.Item(i)
                Dim CurField As String = _
                    CurItem.FldName & " " & _
                    CStr(IIf(CurItem.Direction = ListSortDirection.Ascending, "ASC", "DESC"))
                If String.IsNullOrEmpty(retVal) Then
                    retVal = CurField
                Else
                    retVal = retVal & "," & CurField
                End If
            Next

            Return retVal

        End Get
        Set(ByVal value As String)
            Debug.WriteLine(value)
            Dim fields() As String
            Dim oneField As String
            Dim i As Integer
            Dim coreAndDirection() As String
            Dim direction As ListSortDirection
            Dim coreName As String
            If value Is Nothing Then
                Me.Clear()
                Exit Property
            End If
            fields = value.Split(","c)
            ' Clearing first means the ItemNo lookup below only finds a field repeated earlier in
            ' the same string.
            Me.Clear()
            For Each oneField In fields
                coreAndDirection = oneField.Split(" "c)
                i = Me.ItemNo(coreAndDirection(0))
                ' For a repeated field, only the direction changes, and only if a direction word
                ' follows the name.
                If i > -1 Then
                    If coreAndDirection.Length > 1 Then
                        Dim thisItem As SortItemClass = Me.Item(i)
                        If coreAndDirection(1).ToUpper = "DESC" Then
                            thisItem.Direction = ListSortDirection.Descending
                        Else
                            thisItem.Direction = ListSortDirection.Ascending
                        End If
                    End If
                Else
                    'we have a new item to add to sort
                    coreName = coreAndDirection(0).ToLower
                    If coreAndDirection.Length > 1 AndAlso coreAndDirection(1).ToUpper = "DESC" Then
                        direction = ListSortDirection.Descending
                    Else
                        direction = ListSortDirection.Ascending
                    End If
                    ' Each new field is appended, so the stored order matches the string.
                    ' "name ASC,qty DESC" becomes [name ASC, qty DESC], and the getter then
                    ' returns "name ASC,qty DESC".
                    Me.Add(New SortItemClass(coreName, direction))
                    If Me.Count >= MaxFieldsTracked Then Exit For
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Empties the list and puts both limits back to 4.
    ''' </summary>
    Public Sub Reset()
        Me.Clear()
        MaxFieldsInSort = 4
        MaxFieldsTracked = 4
    End Sub

    ''' <summary>
    ''' Typed indexer over the base ArrayList, so callers get SortItemClass without casting; the
    ''' getter throws if an element of another type was stored.
    ''' </summary>
    Default Public Overloads Property Item(ByVal index As Integer) As SortItemClass

        Get
            Return CType(MyBase.Item(index), SortItemClass)
        End Get
        Set(ByVal Value As SortItemClass)
            MyBase.Item(index) = Value
        End Set
    End Property

End Class

''' <summary>
''' Event data carrying the sort list together with the Handled and Sorted flags; the parameterless
''' constructor leaves an empty list and both flags False.
''' </summary>
Public Class grdSortEventArgs
    Inherits System.EventArgs
    Public Handled As Boolean = False
    Public SortList As SortItemList = New SortItemList
    Public Sorted As Boolean = False
    Public Sub New(ByVal SortList As SortItemList, ByVal Sorted As Boolean)
        Me.SortList = SortList
        Me.Sorted = Sorted
    End Sub
    Public Sub New()

    End Sub
End Class

''' <summary>
''' One sort entry; every constructor lowercases the name, so list lookups match regardless of case.
''' </summary>
Public Class SortItemClass
    Public Direction As ComponentModel.ListSortDirection = ListSortDirection.Ascending
    Public FldName As String = Nothing

    Public Sub New()
    End Sub

    Public Sub New(ByVal FldName As String)
        Me.FldName = FldName.ToLower
        Me.Direction = ListSortDirection.Ascending
    End Sub

    Public Sub New(ByVal FldName As String, ByVal Direction As ListSortDirection)
        Me.Direction = Direction
        Me.FldName = FldName.ToLower
    End Sub
    Public Sub New(ByVal CallingGrid As DataGridExposed, ByVal ColumnNumber As Integer)
        Me.Direction = ListSortDirection.Ascending
        Me.FldName = ColumnFieldName(CallingGrid, ColumnNumber).ToLower
    End Sub

End Class
End Namespace
