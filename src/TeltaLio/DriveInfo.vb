Imports System.IO

Namespace TeltaLio
''' <summary>
''' Immutable once built: all figures come from the constructor and are exposed read-only, in bytes
''' as passed.
''' </summary>
Public Class DriveInfo
    Private _folder As DirectoryInfo = Nothing
    Private _freebytesavailable As Long = 0
    Private _totalbytes As Long = 0
    Private _totalfreebytes As Long = 0
    Private _isStorageCard As Boolean = False

    Public Sub New(ByVal Folder As DirectoryInfo, _
                   ByVal TotalSize As Long, _
                   ByVal TotalFree As Long, _
                   ByVal Available As Long, _
                   ByVal IsStorageCard As Boolean)
        _folder = Folder
        _totalbytes = TotalSize
        _totalfreebytes = TotalFree
        _freebytesavailable = Available
        _isStorageCard = IsStorageCard
    End Sub

    Public ReadOnly Property AvailableFreeSpace() As Long
        Get
            Return _freebytesavailable
        End Get
    End Property

    Public ReadOnly Property TotalSize() As Long
        Get
            Return _totalbytes
        End Get
    End Property

    Public ReadOnly Property TotalFree() As Long
        Get
            Return _totalfreebytes
        End Get
    End Property

    Public ReadOnly Property IsStorageCard() As Boolean
        Get
            Return _isStorageCard
        End Get
    End Property

    Public ReadOnly Property Folder() As DirectoryInfo
        Get
            Return _folder
        End Get
    End Property


    ''' <summary>
    ''' Lists every top-level folder under the root "\" and asks for its space figures. The array
    ''' has one entry per folder, in GetDirectories order. It returns Nothing, not an empty array,
    ''' when the root has no subfolders, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function GetDrives() As DriveInfo()
        Dim dlist() As DriveInfo = Nothing

        Dim di As New DirectoryInfo("\")
        Dim dd() As DirectoryInfo = di.GetDirectories


        Dim cname As String
        Dim tsize, tfree, avail As ULong
        Dim isDirectory As Boolean = False
        Dim isTemporary As Boolean = False
        Dim isStorage As Boolean = False


        tsize = 0
        tfree = 0
        avail = 0

        If dd.Length > 0 Then
            dlist = New DriveInfo(dd.Length - 1) {}

            For i As Integer = 0 To dd.Length - 1
                cname = dd(i).FullName
                tsize = 0
                tfree = 0
                avail = 0
                ' A folder counts as a storage card only when it has both the Temporary and
                ' Directory attributes; Windows CE marks mounted cards at the root as temporary
                ' directories.
                isTemporary = (dd(i).Attributes And FileAttributes.Temporary) = FileAttributes.Temporary
                isDirectory = (dd(i).Attributes And FileAttributes.Directory) = FileAttributes.Directory
                isStorage = (isTemporary And isDirectory)

                ' The arguments go in the order available, total, total free, which differs from
                ' the DriveInfo constructor's order of total, free, available.
                GetDiskFreeSpaceEx(cname, avail, tsize, tfree)
                ' CLng converts each ULong to Long and would overflow on a value above
                ' Long.MaxValue.
                dlist(i) = New DriveInfo(dd(i), _
                        CLng(tsize), CLng(tfree), CLng(avail), isStorage)
            Next

            Return dlist
        Else
            Return Nothing
        End If
    End Function

End Class
End Namespace
