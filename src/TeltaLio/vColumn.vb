Namespace TeltaLio

''' <summary>
''' Describes one column of a fixed-width record: field name, caption, start offset within the
''' record, width in characters, a PpcInit text and a one-letter type code that vRecord.ColValue
''' uses to format dates ("D") and yes/no fields ("L").
''' </summary>
Public Class vColumn

  Private _dbftype As String
    Public Property DbfType() As String
        Get
            Return _dbftype
        End Get
        Set(value As String)
            ' A null or empty type becomes "U". Unlike the six-argument constructor, this setter
            ' neither trims nor uppercases, so "d" stays lowercase and does not match the "D" test
            ' in vRecord.ColValue.
            _dbftype = value
            If String.IsNullOrEmpty(_dbftype) Then _dbftype = "U"

        End Set
    End Property

  Private _caption As String
    Public Property Caption() As String
        Get
            Return _caption
        End Get
        Set(value As String)
            ' The value must not be Nothing, because Trim is called on it.
            _caption = value.Trim
        End Set
  End Property

  Private _columnwidth As Integer
    Public Property ColumnWidth() As Integer
        Get
            Return _columnwidth
        End Get
        Set(value As Integer)
            _columnwidth = value
        End Set
  End Property

  Private _columnpos As Integer
    Public Property ColumnPos() As Integer
        Get
            Return _columnpos
        End Get
        Set(value As Integer)
            _columnpos = value
        End Set
  End Property

  Private _PpcInit As String
    Public Property PpcInit() As String
        Get
            Return _PpcInit
        End Get
        Set(value As String)
            _PpcInit = value.Trim
        End Set
  End Property

  Private _fldName As String
    Public Property FldName() As String
        Get
            Return _fldName
        End Get
        Set(value As String)
            _fldName = value.Trim
        End Set
  End Property

  Public Sub New()

    _dbftype = "U"

    _caption = Nothing
    ' -1 marks a column that has no offset assigned yet.
    _columnpos = -1
    _columnwidth = 0
    _PpcInit = Nothing
    _fldName = Nothing

    _dbftype = "U"

  End Sub

  ''' <summary>
  ''' Every string argument must be non-null because each is trimmed. The type is also uppercased,
  ''' so " d" becomes "D" and a blank type becomes "U".
  ''' </summary>
  Public Sub New(ByVal Fldname As String, ByVal Caption As String, ByVal ColumnPos As Integer, ByVal ColumnWidth As Integer, ByVal PpcInit As String, ByVal DbfType As String)

    _dbftype = "U"

    _caption = Caption.Trim
    _columnpos = ColumnPos
    _columnwidth = ColumnWidth
    _PpcInit = PpcInit.Trim
    _fldName = Fldname.Trim
    _dbftype = DbfType.Trim.ToUpper
    If String.IsNullOrEmpty(_dbftype) Then _dbftype = "U"

  End Sub

  Public Sub New(ByVal ColumnToClone As vColumn)

    _dbftype = "U"

    With ColumnToClone
      _caption = .Caption
      _columnpos = .ColumnPos
      _columnwidth = .ColumnWidth
      _PpcInit = .PpcInit
      _fldName = .FldName
      _dbftype = .DbfType
    End With

  End Sub

  ''' <summary>
  ''' Copies through Target's setters, so strings are trimmed again. This column's Caption, PpcInit
  ''' and FldName must therefore be set; after the parameterless constructor they are Nothing.
  ''' </summary>
  Public Sub CopyTo(ByRef Target As vColumn)
    If Target IsNot Nothing Then
      Target.Caption = Caption
      Target.ColumnPos = ColumnPos
      Target.ColumnWidth = ColumnWidth
      Target.PpcInit = PpcInit
      Target.FldName = FldName
      Target.DbfType = DbfType
    End If
  End Sub

  ''' <summary>
  ''' Builds the copy with the six-argument constructor, so unlike the cloning constructor it also
  ''' uppercases the type.
  ''' </summary>
  Public Function CopyOf() As vColumn
    Return New vColumn(FldName, Caption, ColumnPos, ColumnWidth, PpcInit, DbfType)
  End Function

End Class

End Namespace
