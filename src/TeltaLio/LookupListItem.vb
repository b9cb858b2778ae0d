Option Strict On
Option Explicit On 

Imports System.Xml

Namespace TeltaLio
''' <summary>
''' Describes one named lookup list whose column, data and index blocks lie at byte offsets inside
''' Filename. A start of -1 with a size of 0 marks a block that has not been set.
''' </summary>
Public Class LookupListItem
#Region " Private Declarations "
    Private _filename As String
    Private _popupname As String = Nothing
    Private _Newprefix As String = "new"

    ''' <summary>
    ''' Each start and size pair locates one block in the file; all three pairs begin unset.
    ''' </summary>
    Private _ColStreamStart As Integer = -1
    Private _colStreamSize As Integer = 0
    Private _DatStreamStart As Integer = -1
    Private _DatStreamSize As Integer = 0
    Private _IdxStreamStart As Integer = -1
    Private _IdxStreamSize As Integer = 0

#End Region


#Region " Constructors "

    ''' <summary>
    ''' Clear does not touch _filename, so a default instance has Filename Nothing and every block
    ''' unset.
    ''' </summary>
    Public Sub New()
        Clear()
    End Sub

    ''' <summary>
    ''' Passes 0 as ExtraPrefixSize, so the start offsets are taken exactly as the node gives them.
    ''' </summary>
    Public Sub New(ByVal Filename As String, _
                   ByVal xNode As System.Xml.XmlNode)
        Me.New(Filename, xNode, 0)


    End Sub

    ''' <summary>
    ''' Reads the child elements name, colpos, datpos, idxpos, colsize, datsize and idxsize.
    ''' ExtraPrefixSize is added to the three starts only. For example, colpos 100 with a prefix of
    ''' 16 gives ColStreamStart 116, while colsize is stored unchanged. A missing element makes Item
    ''' return Nothing, so InnerText throws, and non-numeric text makes CInt throw.
    ''' </summary>
    Public Sub New(ByVal Filename As String, _
                         ByVal xNode As System.Xml.XmlNode, _
                         ByVal ExtraPrefixSize As Integer)
        'clear initially just in case caller misses that step
        Me.new()

        _filename = Filename
        ' With a Nothing node only Filename is set, and every block stays unset.
        If xNode IsNot Nothing Then
            ' The name is stored upper-cased and trimmed, so " Parts " becomes "PARTS".
            _popupname = xNode.Item("name").InnerText.ToUpper.Trim
            With xNode
                _ColStreamStart = CInt(.Item("colpos").InnerText) + ExtraPrefixSize
                _DatStreamStart = CInt(.Item("datpos").InnerText) + ExtraPrefixSize
                _IdxStreamStart = CInt(.Item("idxpos").InnerText) + ExtraPrefixSize

                _colStreamSize = CInt(.Item("colsize").InnerText)
                _DatStreamSize = CInt(.Item("datsize").InnerText)
                _IdxStreamSize = CInt(.Item("idxsize").InnerText)
            End With
        End If
    End Sub

#End Region

#Region " Public Properties "
    Public Property Filename() As String
        Get
            Return _filename
        End Get
        Set(ByVal Value As String)
            _filename = Value
        End Set
    End Property


    Public Property PopupName() As String
        Get
            Return _popupName
        End Get
        Set(ByVal Value As String)
            _popupName = Value
        End Set
    End Property

    Public Property ColStreamStart() As Integer
        Get
            Return _ColStreamStart
        End Get
        Set(ByVal Value As Integer)
            _ColStreamStart = Value
        End Set
    End Property

    Public Property ColStreamSize() As Integer
        Get
            Return _colStreamSize
        End Get

        Set(ByVal Value As Integer)
            _colStreamSize = Value
        End Set
    End Property

    Public Property DatStreamStart() As Integer
        Get
            Return _DatStreamStart
        End Get
        Set(ByVal Value As Integer)
            _DatStreamStart = Value
        End Set
    End Property

    Public Property DatStreamSize() As Integer
        Get
            Return _DatStreamSize
        End Get

        Set(ByVal Value As Integer)
            _DatStreamSize = Value
        End Set
    End Property

    Public Property IdxStreamStart() As Integer
        Get
            Return _IdxStreamStart
        End Get
        Set(ByVal Value As Integer)
            _IdxStreamStart = Value
        End Set
    End Property

    Public Property IdxStreamSize() As Integer
        Get
            Return _IdxStreamSize
        End Get

        Set(ByVal Value As Integer)
            _IdxStreamSize = Value
        End Set
    End Property

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' Resets the popup name and all six offsets but keeps Filename.
    ''' </summary>
    Public Sub Clear()
        _popupname = Nothing
        _Newprefix = "new"

        _ColStreamStart = -1
        _colStreamSize = 0
        _DatStreamStart = -1
        _DatStreamSize = 0
        _IdxStreamStart = -1
        _IdxStreamSize = 0
    End Sub

#End Region

End Class
End Namespace
