Option Strict On
Option Explicit On 
Namespace TeltaLio
''' <summary>
''' Holds one data-entry field. No property validates its input; each stores and returns what it is
''' given, and fields start as Nothing, 0 or False.
''' </summary>
Public Class DataHolder
    Private _value As String
    Private _row As Integer
    Private _ppc As Boolean
    Private _caption As String
    Private _fieldname As String
    Private _origcaption As String

    ''' <summary>
    ''' Stored apart from Caption, so setting one never changes the other.
    ''' </summary>
    Public Property OriginalCaption() As String
        Get
            Return _origcaption
        End Get
        Set(ByVal Value As String)
            _origcaption = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal Value As String)
            _value = Value
        End Set
    End Property


    ''' <summary>
    ''' Backed by a single integer, _row, despite the name.
    ''' </summary>
    Public Property RowCol() As Integer
        Get
            Return _row
        End Get
        Set(ByVal Value As Integer)
            _row = Value
        End Set
    End Property


    ''' <summary>
    ''' A flag that this class only stores; nothing here reads it.
    ''' </summary>
    Public Property Ppc() As Boolean
        Get
            Return _ppc
        End Get
        Set(ByVal Value As Boolean)
            _ppc = Value
        End Set
    End Property


    Public Property Caption() As String
        Get
            Return _caption
        End Get
        Set(ByVal Value As String)
            _caption = Value
        End Set
    End Property


    Public Property Fieldname() As String
        Get
            Return _fieldname
        End Get
        Set(ByVal Value As String)
            _fieldname = Value
        End Set
    End Property

End Class
End Namespace
