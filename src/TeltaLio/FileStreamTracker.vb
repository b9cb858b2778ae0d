Option Strict On
Option Explicit On 
Imports System.IO
Imports System.Collections

Namespace TeltaLio
''' <summary>
''' Records one string key per open BsFileStream in FsList, so a caller can see which streams are
''' still open. Duplicate keys are allowed.
''' </summary>
Public Class FileStreamTracker
    Implements IDisposable


#Region " Public Declarations "
    ''' <summary>
    ''' Public, so callers can read or change the list directly; it holds strings only.
    ''' </summary>
    Public FsList As ArrayList = New ArrayList
#End Region

#Region " Constructors "

#Region " Methods "
    ''' <summary>
    ''' A Nothing key is stored as the text "Nothing". The same key added twice gives two entries.
    ''' </summary>
    Public Sub Add(ByVal Key As String, ByVal Filename As String)
        If Key Is Nothing Then Key = "Nothing"
        FsList.Add(Key)
    End Sub

    ''' <summary>
    ''' ArrayList.Remove takes out only the first match, so a file opened twice needs two removals.
    ''' An absent key is ignored.
    ''' </summary>
    Public Sub Remove(ByVal Key As String)
        If FsList.Contains(Key) Then
            FsList.Remove(Key)
        End If
    End Sub
#End Region

#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean = False    ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' After this runs, FsList is Nothing, so a later Add or Remove throws
        ' NullReferenceException.
        If Not Me.disposedValue Then
            FsList.Clear()
            FsList = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' A FileStream that registers its Name with a tracker when it opens and unregisters it on Close or
''' Dispose.
''' </summary>
Public Class BsFileStream : Inherits FileStream

#Region " Private Declaracations "
    ''' <summary>
    ''' Cleared after unregistering, so the key is removed at most once even when both Close and
    ''' Dispose run.
    ''' </summary>
    Private TrackerObj As FileStreamTracker = Nothing
#End Region
    ''' <summary>
    ''' The same Name is used to add and to remove, so the key removed always matches the key added.
    ''' </summary>
    Private Function StreamKey() As String
        Return Name
    End Function

    ''' <summary>
    ''' The base constructor opens the file first; if opening throws, nothing is registered. The
    ''' other constructors differ only in the base overload they call.
    ''' </summary>
    Public Sub New(ByVal Tracker As FileStreamTracker, ByVal path As String, ByVal mode As FileMode)
        MyBase.New(path, mode)

        If Not Tracker Is Nothing Then
            TrackerObj = Tracker
            Tracker.Add(StreamKey, path)
        End If
    End Sub

    Public Sub New(ByVal Tracker As FileStreamTracker, ByVal path As String, ByVal mode As FileMode, ByVal access As FileAccess)
        MyBase.New(path, mode, access)
        If Not Tracker Is Nothing Then
            TrackerObj = Tracker
            Tracker.Add(StreamKey, path)
        End If
    End Sub

    Public Sub New(ByVal Tracker As FileStreamTracker, ByVal path As String, ByVal mode As FileMode, ByVal access As FileAccess, ByVal share As FileShare)
        MyBase.New(path, mode, access, share)
        If Not Tracker Is Nothing Then
            TrackerObj = Tracker
            Tracker.Add(StreamKey, path)
        End If
    End Sub

    Public Sub New(ByVal Tracker As FileStreamTracker, ByVal path As String, ByVal mode As FileMode, ByVal access As FileAccess, ByVal share As FileShare, ByVal bufferSize As Integer)
        MyBase.New(path, mode, access, share, bufferSize)
        If Not Tracker Is Nothing Then
            TrackerObj = Tracker
            Tracker.Add(StreamKey, path)
        End If
    End Sub

    Public Sub New(ByVal Tracker As FileStreamTracker, ByVal path As String, ByVal mode As FileMode, ByVal access As FileAccess, ByVal share As FileShare, ByVal bufferSize As Integer, ByVal useAsync As Boolean)
        MyBase.New(path, mode, access, share, bufferSize, useAsync)
        If Not Tracker Is Nothing Then
            TrackerObj = Tracker
            Tracker.Add(StreamKey, path)
        End If
    End Sub

    ''' <summary>
    ''' Unregisters before closing. Because TrackerObj is cleared here, the Dispose override below
    ''' skips a second removal.
    ''' </summary>
    Public Overrides Sub Close()
        If Not TrackerObj Is Nothing Then
            TrackerObj.Remove(StreamKey)
            TrackerObj = Nothing
        End If

        MyBase.Close()
    End Sub

#Region " Protected Members "
    ''' <summary>
    ''' Covers streams released through Dispose or Using without an explicit Close.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not TrackerObj Is Nothing Then
            TrackerObj.Remove(StreamKey)
            TrackerObj = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

End Class
End Namespace
