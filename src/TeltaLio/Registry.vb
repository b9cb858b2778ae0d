Imports System
Imports System.Runtime.InteropServices

Namespace TeltaLio

''' <summary>
''' Read-only registry helpers that call coredll directly. GetValue fetches the raw bytes, and
''' GetString and GetInt decode them, returning a default when the value is missing or cannot be
''' read.
''' </summary>
Public Class Registry

    ''' <summary>
    ''' The values are the predefined root key handles of the Win32 registry API. They are passed
    ''' straight to RegOpenKeyEx as integers.
    ''' </summary>
    Public Enum RootKey As Integer
        ClassesRoot = &H80000000
        CurrentUser = &H80000001
        LocalMachine = &H80000002
        Users = &H80000003
    End Enum


    ''' <summary>
    ''' This nested class is Registry.WinApi, a separate type from TeltaLio.WinApi.
    ''' </summary>
    Public Class WinApi

        <DllImport("coredll.dll")>
        Public Shared Function RegOpenKeyEx(ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
        End Function


        <DllImport("coredll.dll")>
        Public Shared Function RegCloseKey(ByVal hKey As Integer) As Integer
        End Function


        <DllImport("coredll.dll")>
        Public Shared Function RegQueryValueEx(ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData() As Byte, ByRef lpcbData As Integer) As Integer
        End Function
    End Class


    ''' <summary>
    ''' A private constructor prevents instances; only the shared members are used.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns an empty string when the value is absent or when any exception occurs. The bytes are
    ''' decoded as UTF-16.
    ''' </summary>
    Public Shared Function GetString(ByVal rootKey As RootKey, ByVal keyName As String, ByVal valueName As String) As String
        Dim result As String = ""
        Try
            Dim bytes As Byte() = GetValue(rootKey, keyName, valueName)
            If Not bytes Is Nothing Then
                result = System.Text.Encoding.Unicode.GetString(bytes, 0, bytes.Length).TrimEnd(ChrW(0))
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function 'GetString


    ''' <summary>
    ''' Returns 0 when the value is absent. It also returns 0 when fewer than 4 bytes come back,
    ''' because ToInt32 then throws and the exception is caught.
    ''' </summary>
    Public Shared Function GetInt(ByVal rootKey As RootKey, ByVal keyName As String, ByVal valueName As String) As Integer
        Dim result As Integer = 0
        Try
            Dim bytes As Byte() = GetValue(rootKey, keyName, valueName)
            If Not bytes Is Nothing Then
                ' Reads the first four bytes as a little-endian integer, so the bytes 2C 01 00 00
                ' give 300.
                result = BitConverter.ToInt32(bytes, 0)
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function 'GetInt

    ''' <summary>
    ''' Returns Nothing if the key cannot be opened or if the value reports zero length. Otherwise
    ''' it returns the value's bytes.
    ''' </summary>
    Private Shared Function GetValue(ByVal rootKey As RootKey, ByVal keyName As String, ByVal valueName As String) As Byte()
        Dim result As Byte() = Nothing

        Dim hKey As Integer = 0
        Try
            If WinApi.RegOpenKeyEx(CInt(rootKey), keyName, 0, 0, hKey) = 0 Then
                Dim valueLen As Integer = 0
                Dim valueType As Integer
                ' The first query passes no buffer, only to learn the value's size in valueLen.
                WinApi.RegQueryValueEx(hKey, valueName, 0, valueType, Nothing, valueLen)
                If valueLen <> 0 Then
                    ReDim result(valueLen - 1)
                    ' The second query fills the buffer, which was sized from the first query.
                    WinApi.RegQueryValueEx(hKey, valueName, 0, valueType, result, valueLen)
                End If
            End If
        Finally
            ' The handle is closed only if the open call set it, and the Finally block makes sure
            ' this happens even when a query throws.
            If hKey <> 0 Then
                WinApi.RegCloseKey(hKey)
            End If
        End Try
        Return result
    End Function 'GetValue
End Class
End Namespace
