Imports System.Collections.Generic

Namespace TeltaLio

''' <summary>
''' Wraps one record string and its column list. Col00 through Col14 expose the first fifteen
''' formatted column values as properties, matching vFileHelper.MaxNumDisplayableColumns.
''' </summary>
Public Class vRecord

  ''' <summary>
  ''' Like every ColNN property, this returns Nothing when the record has fewer columns.
  ''' </summary>
  Public ReadOnly Property Col00() As String
    Get
      Return ColValue(0)
    End Get
  End Property

  Public ReadOnly Property Col01() As String
    Get
      Return ColValue(1)
    End Get
  End Property

  Public ReadOnly Property Col02() As String
    Get
      Return ColValue(2)
    End Get
  End Property

  Public ReadOnly Property Col03() As String
    Get
      Return ColValue(3)
    End Get
  End Property

  Public ReadOnly Property Col04() As String
    Get
      Return ColValue(4)
    End Get
  End Property

  Public ReadOnly Property Col05() As String
    Get
      Return ColValue(5)
    End Get
  End Property

  Public ReadOnly Property Col06() As String
    Get
      Return ColValue(6)
    End Get
  End Property

  Public ReadOnly Property Col07() As String
    Get
      Return ColValue(7)
    End Get
  End Property

  Public ReadOnly Property Col08() As String
    Get
      Return ColValue(8)
    End Get
  End Property

  Public ReadOnly Property Col09() As String
    Get
      Return ColValue(9)
    End Get
  End Property

  Public ReadOnly Property Col10() As String
    Get
      Return ColValue(10)
    End Get
  End Property

  Public ReadOnly Property Col11() As String
    Get
      Return ColValue(11)
    End Get
  End Property

  Public ReadOnly Property Col12() As String
    Get
      Return ColValue(12)
    End Get
  End Property

  Public ReadOnly Property Col13() As String
    Get
      Return ColValue(13)
    End Get
  End Property

  Public ReadOnly Property Col14() As String
    Get
      Return ColValue(14)
    End Get
  End Property

  Private _wholerecord As String = Nothing
  Private Property WholeRecord() As String
    Get
      Return _wholerecord
    End Get
    Set(ByVal value As String)
      _wholerecord = value
    End Set
  End Property

  Private _recno As Integer = -1
  Private ReadOnly Property Recno() As Integer
    Get
      Return _recno
    End Get
  End Property

  Private _columns As List(Of vColumn)

  Public Sub New()
    _wholerecord = Nothing
  End Sub

  Public Sub New(ByVal Value As String)
    _wholerecord = Value
  End Sub

  Public Sub New(ByVal Value As String, ByVal Recno As Integer)
    _wholerecord = Value
    _recno = Recno
  End Sub

  Public Sub New(ByVal Value As String, ByVal Recno As Integer, ByVal Columns As List(Of vColumn))
    _wholerecord = Value
    _recno = Recno
    ' The list is held by reference. vFileHelper.Columns returns a fresh list on each call, so
    ' passing that result keeps this record apart from later list changes.
    _columns = Columns
  End Sub

  Private _tmpval As String

  ''' <summary>
  ''' Requires a column list and a record long enough for each column's offset plus width, or
  ''' Substring throws. Blank values come back unchanged, padding included. A "D" value of eight
  ''' non-blank characters such as "12345678" becomes "1234-56-78". For "L", a first character of T,
  ''' t, Y, y or 1 gives "Y" and anything else "N". Other types are returned raw, with padding.
  ''' </summary>
  Public Function ColValue(ByVal Colno As Integer) As String
    If _columns.Count > Colno Then
      _tmpval = WholeRecord.Substring(_columns(Colno).ColumnPos, _columns(Colno).ColumnWidth)
      Select Case True
        ' This empty case leaves a blank value as read.
        Case (_tmpval Is Nothing) OrElse (_tmpval.Trim.Length = 0)
        Case (_columns(Colno).DbfType = "D") AndAlso (_tmpval.Trim.Length = 8)
          _tmpval = _tmpval.Substring(0, 4) & "-" & _tmpval.Substring(4, 2) & "-" & _tmpval.Substring(6, 2)
        Case (_columns(Colno).DbfType = "L")
          Select Case _tmpval.Substring(0, 1)
            Case "T", "t", "Y", "y", "1"
              _tmpval = "Y"
            Case Else
              _tmpval = "N"
          End Select
      End Select

      Return _tmpval

    End If
    Return Nothing


  End Function

End Class
End Namespace
