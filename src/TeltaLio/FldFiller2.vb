Namespace TeltaLio
''' <summary>
''' Holds one field's validation rules, a value test and a blank test, either decoded from a packed
''' integer by the constructor or set outright by LoadAdvancedValidation, then read back through the
''' Boolean and enum properties.
''' </summary>
Public Class FldFiller2
    Private mValTest As ValTestEnum = ValTestEnum.AnythingOk
    Private mBlankTest As BlankTestEnum = BlankTestEnum.BlankAlwaysAllowed
    ''' <summary>
    ''' Version string that picks which bit layout ToValTest and ToBlankTest decode; both methods
    ''' read this field, not their PcBsVersion argument.
    ''' </summary>
    Private mPcBsVersion As String = ""
    Private mValTestOp As String = "="
    Private mValTestVal As String = ""
    Public Sub New(ByVal Value As Integer, ByVal PcBsVersion As String)
        Me.mPcBsVersion = PcBsVersion
        mValTest = Me.ToValTest(Value, PcBsVersion)
        mBlankTest = Me.ToBlankTest(Value, PcBsVersion)
    End Sub
    Public Function ToBlankTest(ByVal Value As Integer, ByVal PcBsVersion As String) As BlankTestEnum
        Dim X As BlankTestEnum = BlankTestEnum.BlankAlwaysAllowed
        Select Case mPcBsVersion
            Case Nothing, Is < "03.01.00.01"
                ' Older layout: bit 1 allows blanks, and a zero value allows them too, so Value 4
                ' gives BlankNotAllowed while 5 gives BlankAlwaysAllowed.
                If Me.BitIsSet(1, Value) Or Value = 0 Then
                    X = BlankTestEnum.BlankAlwaysAllowed
                Else
                    X = BlankTestEnum.BlankNotAllowed
                End If
            Case Else
                ' Newer layout: only bit 8 carries the blank rule, which leaves the low three bits
                ' for the value test.
                If Me.BitIsSet(8, Value) Then
                    X = BlankTestEnum.BlankNotAllowed
                Else
                    X = BlankTestEnum.BlankAlwaysAllowed
                End If
        End Select
        Return X
    End Function
    Public Function ToValTest(ByVal Value As Integer, ByVal PcBsVersion As String) As ValTestEnum
        ' Only the low three bits hold the test code, so bit 8 and every higher bit are dropped
        ' before decoding.
        Value = Value And 7 'Mask away BlankTest bit
        Dim X As ValTestEnum = ValTestEnum.AnythingOk
        Select Case mPcBsVersion
            Case Nothing, Is < "03.01.00.01"
                ' The older layout pairs codes so that bit 1, the blank flag, never changes the
                ' test: 4 and 5 both mean EntirelyFull.
                Select Case Value
                    Case 0, 1
                        X = ValTestEnum.AnythingOk
                    Case 2, 3
                        X = ValTestEnum.OneOrMore
                    Case 4, 5
                        X = ValTestEnum.EntirelyFull
                    Case Else  '6, 7 convert to AnythingOk
                        X = ValTestEnum.AnythingOk
                End Select
            Case Else
                ' The newer layout reads the three bits as a plain code, and MustBeInPopup can
                ' only come from here.
                Select Case Value
                    Case 0
                        X = ValTestEnum.AnythingOk
                    Case 1
                        X = ValTestEnum.OneOrMore
                    Case 2
                        X = ValTestEnum.EntirelyFull
                    Case 4
                        X = ValTestEnum.MustBeInPopup
                    Case Else   '3, 5, 6, 7 convert to AnythingOK
                        X = ValTestEnum.AnythingOk
                End Select
        End Select
        Return X
    End Function
    Public Function BitIsSet(ByVal BitMask As Integer, ByVal Value As Integer) As Boolean
        ' True if any bit of BitMask is set in Value, so a mask of several bits tests for any of
        ' them rather than all.
        Dim Y As Boolean = ((Value And BitMask) > 0)
        Return Y
    End Function
    ''' <summary>
    ''' Overrides whatever the constructor decoded. These codes are one-based and differ from both
    ''' packed layouts, from 1 for AnythingOk to 6 for MustPassValueTest, and any other code falls
    ''' back to AnythingOk and BlankAlwaysAllowed. The operator and comparison value are only stored
    ''' here for callers to read.
    ''' </summary>
    Public Sub LoadAdvancedValidation(ByVal pValTest As Integer, ByVal pBlankTest As Integer, ByVal pValTestOp As String, ByVal pValTestVal As String)
        Select Case pValTest
            Case 1
                Me.mValTest = ValTestEnum.AnythingOk
            Case 2
                Me.mValTest = ValTestEnum.OneOrMore
            Case 3
                Me.mValTest = ValTestEnum.EntirelyFull
            Case 4
                Me.mValTest = ValTestEnum.MustBeInPopup
            Case 5
                Me.mValTest = ValTestEnum.MustBeBlank
            Case 6
                Me.mValTest = ValTestEnum.MustPassValueTest
            Case Else
                Me.mValTest = ValTestEnum.AnythingOk
        End Select
        Select Case pBlankTest
            Case 1
                Me.mBlankTest = BlankTestEnum.BlankAlwaysAllowed
            Case 2
                Me.mBlankTest = BlankTestEnum.BlankNotAllowed
            Case Else
                Me.mBlankTest = BlankTestEnum.BlankAlwaysAllowed
        End Select
        Me.mValTestOp = pValTestOp
        Me.mValTestVal = pValTestVal
    End Sub
    ''' <summary>
    ''' Every assignment in this class sets mBlankTest to one of two values, so exactly one of
    ''' BlankNotOk and BlankAlwaysOk is true.
    ''' </summary>
    Public ReadOnly Property BlankNotOk() As Boolean
        Get
            Return mBlankTest = BlankTestEnum.BlankNotAllowed
        End Get
    End Property
    Public ReadOnly Property BlankAlwaysOk() As Boolean
        Get
            Return mBlankTest = BlankTestEnum.BlankAlwaysAllowed
        End Get
    End Property
    Public ReadOnly Property AnythingOk() As Boolean
        Get
            Return mValTest = ValTestEnum.AnythingOk
        End Get
    End Property
    Public ReadOnly Property MustBeInPopUp() As Boolean
        Get
            Return mValTest = ValTestEnum.MustBeInPopup
        End Get
    End Property
    Public ReadOnly Property EntirelyFull() As Boolean
        Get
            Return mValTest = ValTestEnum.EntirelyFull
        End Get
    End Property
    Public ReadOnly Property OneOrMore() As Boolean
        Get
            Return mValTest = ValTestEnum.OneOrMore
        End Get
    End Property
    Public ReadOnly Property MustBeBlank() As Boolean
        Get
            Return mValTest = ValTestEnum.MustBeBlank
        End Get
    End Property
    Public ReadOnly Property MustPassValueTest() As Boolean
        Get
            Return mValTest = ValTestEnum.MustPassValueTest
        End Get
    End Property
    Public ReadOnly Property HowToValueTest() As ValTestEnum
        Get
            Return mValTest
        End Get
    End Property
    Public ReadOnly Property HowToBlankTest() As BlankTestEnum
        Get
            Return mBlankTest
        End Get
    End Property
    ''' <summary>
    ''' Starts as "=" with an empty ValTestVal until LoadAdvancedValidation or a setter changes
    ''' them.
    ''' </summary>
    Public Property ValTestOp() As String
        Get
            Return mValTestOp
        End Get
        Set(ByVal value As String)
            mValTestOp = value
        End Set
    End Property
    Public Property ValTestVal() As String
        Get
            Return mValTestVal
        End Get
        Set(ByVal value As String)
            mValTestVal = value
        End Set
    End Property
End Class
End Namespace
