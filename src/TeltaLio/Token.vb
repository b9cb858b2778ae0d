Namespace TeltaLio
''' <summary>
''' Describes one section marker such as "&lt;!--rdifile--&gt;": its ASCII text and bytes, a type,
''' and a derived closing marker "&lt;!--/rdifile--&gt;". These are used to find tagged sections in
''' a byte buffer.
''' </summary>
Public Class Token
    Public Enum TokenType
        None
        Cancel
        Closing
        Substring
        InlineFile
        ReaderSettings
        RdiFile
        BsLookupsCsv
        bsLookupsV2
        BsCondCsv
        BsStatCsv
        BsOrgCsv
        BsCatalogCsv
        BsLocCsv
        BsOwnerCsv
        ReaderTagFields
        ReaderTakFields
        bsHrules
    End Enum

    ''' <summary>
    ''' _token and _btoken are always set together through SetupValues, so they stay in step.
    ''' </summary>
    Private _token As String = Nothing
    Private _btoken As Byte() = Nothing
    Private _Type As TokenType = TokenType.None

    ''' <summary>
    ''' SetClosing derives both closing fields from _token whenever the value changes.
    ''' </summary>
    Private _closing As String = Nothing
    Private _bclosing As Byte() = Nothing
    Private _closingType As TokenType = TokenType.Closing

    ''' <summary>
    ''' Nothing stays Nothing. Characters outside ASCII become '?' bytes.
    ''' </summary>
    Private Function AsByteArr(ByVal s As String) As Byte()
        If (s Is Nothing) Then
            Return Nothing
        End If
        Return System.Text.Encoding.ASCII.GetBytes(s)
    End Function
    Public Function AsString(ByVal b As Byte()) As String
        If (b Is Nothing) Then
            Return Nothing
        End If
        Return System.Text.Encoding.ASCII.GetString(b, 0, b.Length)
    End Function

    ''' <summary>
    ''' Compares the whole token text, not a prefix.
    ''' </summary>
    Public Function Matches(ByVal Value As String) As Boolean
        Return Value = Me.Value
    End Function

    ''' <summary>
    ''' True when the token's bytes appear at Position in Buffer. Length is the number of bytes left
    ''' from Position. For example, a 14-byte "&lt;!--rdifile--&gt;" with Length 10 returns False
    ''' before any byte is compared.
    ''' </summary>
    Public Function Matches(ByVal Buffer As Byte(), ByVal Position As Integer, ByVal Length As Integer) As Boolean
        Try
            If Position < 0 Then Return False
            If bValue Is Nothing Then Return False
            If bValue.Length > Length Then Return False
            ' Assumed to match until a byte differs.
            Matches = True
            For i As Integer = 0 To bValue.Length - 1
                ' Reading past the end of Buffer throws, and the Catch turns that into no match.
                If Buffer(Position + i) <> bValue(i) Then Return False
            Next
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces this token's value with the marker found at Position, and recomputes its bytes and
    ''' closing marker. If no '&gt;' is found, every value becomes Nothing.
    ''' </summary>
    Public Function LoadFullToken(ByVal Buffer As Byte(), ByVal Position As Integer, ByVal Length As Integer) As String
        SetupValues(TokenFromBuffer(Buffer, Position, Length))
        Return Value
    End Function

    ''' <summary>
    ''' Returns the text from Position through the first '&gt;' found. For example,
    ''' "&lt;!--bsloccsv--&gt;" at Position 0 returns the whole 15-character marker.
    ''' </summary>
    Public Function TokenFromBuffer(ByVal Buffer As Byte(), ByVal Position As Integer, ByVal Length As Integer) As String
        Const GT As Byte = &H3E ' >
        Dim lookfor As Integer = Length
        ' note, this base function just finds the first '>' it can, it doesn't 
        ' check for nesting.
        If lookfor > 50 Then lookfor = 50
        Dim gtpos As Integer = System.Array.IndexOf(Of Byte)(Buffer, GT, Position, lookfor)
        If gtpos < 0 Then Return Nothing
        Return System.Text.Encoding.ASCII.GetString(Buffer, Position, gtpos - Position + 1)
    End Function

    ''' <summary>
    ''' Turns a marker at Position into a file name. Both forms assume the marker ends in "--&gt;".
    ''' </summary>
    Public Function FilenameFromBuffer(ByVal Buffer As Byte(), ByVal Position As Integer, ByVal Length As Integer) As String
        Const GT As String = "-->"
        Const LT As String = "<!--"
        Const FN As String = "<!--File:"
        Dim s As String = TokenFromBuffer(Buffer, Position, Length)
        Select Case True
            Case s Is Nothing
                Return Nothing
            ' This case must come before the plain "<!--" case, because both start with "<!--".
            ' For example, "<!--File:data.csv-->" (20 characters) keeps 20-12=8 characters:
            ' "data.csv".
            Case s.StartsWith(FN)
                Return s.Substring(FN.Length, s.Length - (FN.Length + GT.Length))
            Case s.StartsWith(LT)
                ' "<!--bsloccsv-->" keeps 15-7=8 characters and becomes "bsloccsv.txt".
                Return s.Substring(LT.Length, s.Length - (LT.Length + GT.Length)) + ".txt"
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Every change of value goes through here, so the text, the bytes and the closing forms always
    ''' agree.
    ''' </summary>
    Private Sub SetupValues(ByVal s As String)
        _token = s
        _btoken = AsByteArr(s)
        SetClosing()
    End Sub
    Private Sub SetupValues(ByVal b As Byte())
        _token = AsString(b)
        _btoken = b
        SetClosing()
    End Sub
    Public Sub SetFromByteArr(ByVal buffer As Byte(), ByVal Position As Integer, ByVal Size As Integer)
        SetupValues(System.Text.Encoding.ASCII.GetString(buffer, Position, Size))
    End Sub
    ''' <summary>
    ''' Inserts '/' after the four-character "&lt;!--" prefix, so "&lt;!--bscondcsv--&gt;" becomes
    ''' "&lt;!--/bscondcsv--&gt;". A Nothing token, or one shorter than 4 characters, gets no
    ''' closing marker.
    ''' </summary>
    Private Sub SetClosing()
        If (_token = Nothing) Then
            _closing = Nothing
        Else
            If Me.Length < 4 Then
                _closing = Nothing
            Else
                ' A '/' anywhere in the token, not only after the prefix, makes the token serve as
                ' its own closing marker.
                If (_token.IndexOf("/") > -1) Then
                    _closing = _token
                Else
                    _closing = _token.Insert(4, "/")
                End If
            End If
        End If
        _bclosing = AsByteArr(_closing)
    End Sub

    ''' <summary>
    ''' Value, bValue and both closing forms all start as Nothing.
    ''' </summary>
    Public Sub New()
        SetupValues(CType(Nothing, String))
        _Type = TokenType.None
    End Sub
    Public Sub New(ByVal Value As String)
        SetupValues(Value)
        _Type = TokenType.None
    End Sub
    Public Sub New(ByVal Value As String, ByVal Type As TokenType)
        SetupValues(Value)
        _Type = Type
    End Sub
    Public Sub New(ByVal Value As Byte())
        SetupValues(Value)
        _Type = TokenType.None
    End Sub
    Public Sub New(ByVal Value As Byte(), ByVal Type As TokenType)
        SetupValues(Value)
        Me.Type = Type
    End Sub
    ''' <summary>
    ''' Decodes Size bytes from Position as ASCII and uses them as the value.
    ''' </summary>
    Public Sub New(ByVal Buffer As Byte(), ByVal Position As Integer, ByVal Size As Integer)
        SetFromByteArr(Buffer, Position, Size)
        _Type = TokenType.None
    End Sub
    Public Sub New(ByVal Buffer As Byte(), ByVal Position As Integer, ByVal Size As Integer, ByVal Type As TokenType)
        SetFromByteArr(Buffer, Position, Size)
        Me.Type = Type
    End Sub

    Public Property Value() As String
        Get
            Return _token
        End Get
        Set(ByVal Value As String)
            SetupValues(Value)
        End Set
    End Property

    Public Property bValue() As Byte()
        Get
            Return _btoken
        End Get
        Set(ByVal Value As Byte())
            SetupValues(Value)
        End Set
    End Property

    Public Property Type() As TokenType
        Get
            Return _Type
        End Get
        Set(ByVal Value As TokenType)
            _Type = Value
        End Set
    End Property

    Public ReadOnly Property Closing() As String
        Get
            Return _closing
        End Get
    End Property
    Public ReadOnly Property bClosing() As Byte()
        Get
            Return _bclosing
        End Get
    End Property

    ''' <summary>
    ''' Same extraction as FilenameFromBuffer, but from the stored value instead of a buffer.
    ''' </summary>
    Public ReadOnly Property Filename() As String
        Get
            Const GT As String = "-->"
            Const LT As String = "<!--"
            Const FN As String = "<!--File:"
            Dim s As String = _token
            Select Case True
                Case s Is Nothing
                    Return Nothing
                Case s.StartsWith(FN)
                    Return s.Substring(FN.Length, s.Length - (FN.Length + GT.Length))
                Case s.StartsWith(LT)
                    Return s.Substring(LT.Length, s.Length - (LT.Length + GT.Length)) + ".txt"
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Precondition: the value must not be Nothing. SetClosing checks for Nothing before reading
    ''' this.
    ''' </summary>
    Public ReadOnly Property Length() As Integer
        Get
            Return _token.Length
        End Get
    End Property
    ''' <summary>
    ''' True for markers such as "&lt;!--/rdifile--&gt;". This also requires a value that is not
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property IsClosing() As Boolean
        Get
            Const tgt As String = "<!--/"
            Return _token.StartsWith(tgt)
        End Get
    End Property
End Class
End Namespace
