Option Strict On
Option Explicit On 
Imports System.Collections

Namespace TeltaLio
''' <summary>
''' Keeps column names and widths in two parallel ArrayLists, where index i of one belongs with
''' index i of the other. Every method that adds, removes or clears changes both lists, so their
''' counts always stay equal.
''' </summary>
Public Class ColumnWidthsClass

#Region " Private Variables "

    Private m_ColumnName As New ArrayList
    Private m_ColumnWidth As New ArrayList
#End Region

#Region " Constuctors "
    ''' <summary>
    ''' A new instance starts with no columns; Clear empties both lists.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        Clear()
    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Reading goes through ToString and writing through FromString, so setting "A:50,B:80"
    ''' replaces all entries with two columns, and reading gives the same text back.
    ''' </summary>
    Public Property StringValue() As String
        Get
            Return ToString()
        End Get
        Set(ByVal Value As String)
            FromString(Value)
        End Set
    End Property

    ''' <summary>
    ''' Replaces any entries held before with the widths in the grid's table style for MappingName,
    ''' then returns them as text.
    ''' </summary>
    Public Function DataGridString(ByVal dg As DataGridExposed, ByVal MappingName As String) As String
        LoadFromDataGrid(dg, MappingName)
        Return StringValue
    End Function

#End Region

#Region " Overidden Members "
    ''' <summary>
    ''' Each pair is written as name, colon, trimmed width and a trailing comma, and the last comma
    ''' is then cut off. For names A and B with widths 50 and 80 this gives "A:50,B:80". With no
    ''' entries the result is an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String

        Dim NewString As String = ""

        Dim i As Integer
        For I = 0 To m_ColumnName.Count - 1
            NewString = NewString & m_ColumnName(i).ToString & ":" & _
            (m_ColumnWidth(i).ToString).Trim & ","
        Next

        If NewString.Length > 0 Then
            NewString = NewString.Remove(NewString.Length - 1, 1)
        End If

        Return NewString
    End Function
#End Region

#Region " Class Methods "

    ''' <summary>
    ''' Copies each column style's mapping name and width in GridColumnStyles order, after clearing
    ''' the old entries.
    ''' </summary>
    Public Sub LoadFromDataGrid(ByVal dg As DataGridExposed, _
                                ByVal MappingName As String)
        Clear()

        Dim TabStyle As DataGridTableStyle = dg.TableStyles.Item(MappingName)
        Dim ColStyle As DataGridColumnStyle
        Dim i As Integer

        For i = 0 To TabStyle.GridColumnStyles.Count - 1
            ColStyle = TabStyle.GridColumnStyles.Item(i)
            m_ColumnName.Add(ColStyle.MappingName)
            m_ColumnWidth.Add(ColStyle.Width)
        Next

        TabStyle = Nothing
    End Sub
    ''' <summary>
    ''' IndexOf uses string equality, so "A" and "a" are separate columns. A known name keeps its
    ''' position and only its width changes; a new name is appended at the end.
    ''' </summary>
    Public Sub Add(ByVal NewName As String, ByVal NewWidth As Integer)
        Dim n As Integer

        n = m_ColumnName.IndexOf(NewName)

        If n > -1 Then
            m_ColumnWidth(n) = NewWidth
        Else
            m_ColumnName.Add(NewName)
            m_ColumnWidth.Add(NewWidth)
        End If

    End Sub

    Public Sub Clear()
        m_ColumnName.Clear()
        m_ColumnWidth.Clear()
    End Sub

    ''' <summary>
    ''' Returns -1 for an unknown name, so callers must treat -1 as "missing" rather than as a
    ''' width.
    ''' </summary>
    Public Function ColumnWidth(ByVal ColumnName As String) As Integer
        Dim n As Integer = m_ColumnName.IndexOf(ColumnName)
        If n > -1 Then
            Return CInt(m_ColumnWidth.Item(n))
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns -1 for an index outside 0 to Count-1.
    ''' </summary>
    Public Function ColumnWidth(ByVal Index As Integer) As Integer
        If Index >= 0 And Index < m_ColumnName.Count Then
            Return CInt(m_ColumnWidth(Index))
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Splits on commas, then splits each piece on a colon. A piece with no colon is skipped, so ""
    ''' yields no columns, and any text after a second colon is ignored. Duplicate names are not
    ''' merged here, unlike in Add. A width that CInt cannot convert throws InvalidCastException.
    ''' Returns the new column count.
    ''' </summary>
    Private Function FromString(ByVal value As String) As Integer
        With value
            Dim vPairList() As String = value.Split(CChar(","))
            Dim vPairSplit() As String
            Clear()
            Dim pair As String
            For Each pair In vPairList

                vPairSplit = pair.Split(CChar(":"))
                If vPairSplit.Length > 1 Then
                    m_ColumnName.Add(vPairSplit(0))
                    m_ColumnWidth.Add(CInt(vPairSplit(1)))
                End If
            Next
        End With
        Return m_ColumnName.Count
    End Function

    ''' <summary>
    ''' An index out of range is ignored.
    ''' </summary>
    Public Sub RemoveAt(ByVal Index As Integer)
        If Index >= 0 And Index < m_ColumnName.Count Then
            m_ColumnName.RemoveAt(Index)
            m_ColumnWidth.RemoveAt(Index)
        End If
    End Sub

    ''' <summary>
    ''' Removes only the first matching name; an unknown name is ignored.
    ''' </summary>
    Public Sub Remove(ByVal ColumnName As String)
        Dim i As Integer
        i = m_ColumnName.IndexOf(ColumnName)
        If i > -1 Then
            m_ColumnName.RemoveAt(i)
            m_ColumnWidth.RemoveAt(i)
        End If
    End Sub
#End Region

End Class
End Namespace
