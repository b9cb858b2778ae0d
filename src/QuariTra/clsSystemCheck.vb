Imports System.Runtime.InteropServices

Namespace QuariTra

''' <summary>
''' The private constructor allows only the Shared helpers to be used. Every lookup failure is
''' turned into a default value instead of an exception.
''' </summary>
Public Class Registry
    Private Sub New()
    End Sub

    ''' <summary>
    ''' These are the standard predefined registry root handle values. They are passed to
    ''' RegOpenKeyEx as the parent key.
    ''' </summary>
    Public Enum RootKey As Integer
        ClassesRoot = &H80000000
        CurrentUser = &H80000001
        LocalMachine = &H80000002
        Users = &H80000003
    End Enum

    Public Shared Function GetString(ByVal rootKey As RootKey, _
                                     ByVal keyName As String, _
                                     ByVal valueName As String) As String

        Dim retVal As String = ""

        Try
            Dim data As Byte() = GetValue(rootKey, keyName, valueName)
            If data IsNot Nothing Then
                ' The raw value bytes are decoded as UTF-16. A missing key or value, or any
                ' exception, leaves the result as an empty string.
                retVal = Text.Encoding.Unicode.GetString(data, 0, data.Length).TrimEnd(Chr(0))
            End If
        Catch ex As Exception
            ' Return default value
        End Try

        Return retVal
    End Function

    Public Shared Function GetInt(ByVal rootKey As RootKey, _
                                  ByVal keyName As String, _
                                  ByVal valueName As String) As Integer

        Dim retVal As Integer = 0

        Try
            Dim data As Byte() = GetValue(rootKey, keyName, valueName)
            If data IsNot Nothing Then
                ' Reads the first 4 bytes as a little-endian Int32. For example, the bytes 2A 00
                ' 00 00 give 42. A value shorter than 4 bytes throws inside the Try, so the method
                ' returns 0.
                retVal = BitConverter.ToInt32(data, 0)
            End If
        Catch ex As Exception
            ' Return default value
        End Try

        Return retVal
    End Function

    Private Shared Function GetValue(ByVal rootKey As RootKey, _
                                     ByVal keyName As String, _
                                     ByVal valueName As String) As Byte()

        Dim retVal As Byte() = Nothing
        Dim hkey As Integer = 0
        Dim size As Integer
        Dim keyType As Integer

        Try
            If WinApi.RegOpenKeyEx(rootKey, keyName, 0, 0, hkey) = 0 Then
                size = 0
                ' The first query passes no buffer so that it returns only the size. The second
                ' query then reads into an array of exactly that many bytes, since ReDim takes the
                ' upper bound size - 1.
                WinApi.RegQueryValueEx(hkey, valueName, 0, keyType, Nothing, size)

                If size <> 0 Then
                    ReDim retVal(size - 1)
                    WinApi.RegQueryValueEx(hkey, valueName, 0, keyType, retVal, size)
                End If
            End If
        Finally
            ' The key is closed on every path, including when a query throws. hkey stays 0 if the
            ' open failed.
            If hkey <> 0 Then
                WinApi.RegCloseKey(hkey)
            End If
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Inside Registry this nested class takes precedence over the outer WinApi of the same name,
    ''' so the registry calls above resolve here.
    ''' </summary>
    Public Class WinApi
        <DllImport("coredll.dll")> _
Public Shared Function RegOpenKeyEx(ByVal hKey As Integer, _
                                            ByVal lpSubKey As String, _
                                            ByVal ulOptions As Integer, _
                                            ByVal samDesired As Integer, _
                                            ByRef phkResult As Integer) As Integer
        End Function

        <DllImport("coredll.dll")> _
        Public Shared Function RegCloseKey(ByVal hKey As Integer) As Integer

        End Function

        <DllImport("coredll.dll")> _
Public Shared Function RegQueryValueEx(ByVal hKey As Integer, _
                                               ByVal lpValueName As String, _
                                               ByVal lpReserved As Integer, _
                                               ByRef lpType As Integer, _
                                               ByVal lpData() As Byte, _
                                               ByRef lpcbData As Integer) As Integer

        End Function

    End Class
End Class

Public Class WinApi

    Private Declare Function FindWindow Lib "coredll.dll" (ByVal className() As Char, ByVal WindowsName() As Char) As Integer

    Private Declare Function SetForegroundWindow Lib "coredll.dll" (ByVal hwnd As Integer) As Boolean

    ''' <summary>
    ''' Looks the window up by title alone, because the class argument is Nothing. When a window is
    ''' found, the low bit of its handle is set before SetForegroundWindow is called, and the method
    ''' returns True. When none is found, the function returns the default False.
    ''' </summary>
    Public Shared Function IsRunning(ByVal WindowName As String) As Boolean
        Dim hwnd As Integer
        hwnd = FindWindow(Nothing, WindowName.ToCharArray)
        If hwnd Then
            hwnd = hwnd Or &H1
            SetForegroundWindow(hwnd)
            Return True
        End If
    End Function

End Class

End Namespace
