Imports System
Imports System.Runtime.InteropServices

Namespace TeltaLio

''' <summary>
''' Finds a top-level window by its title and brings it to the front.
''' </summary>
Public Class WinApi

    <DllImport("coredll.dll", _
     CharSet:=CharSet.Unicode _
    , ExactSpelling:=True _
    , SetLastError:=True)> _
    Private Shared Function FindWindow(ByVal className As Char(), ByVal WindowsName As Char()) As Integer
    End Function
    'returns the windows handle
    '(just search by classname; specifying the name isn't unique enough
    '  because might have two windows with same name, but different classname
    '  in which case it might return the wrong one.)

    <DllImport("coredll.dll", _
     CharSet:=CharSet.Ansi _
    , ExactSpelling:=True _
    , SetLastError:=True)> _
    Private Shared Function SetForegroundWindow(ByVal hwnd As Integer) As Boolean
    End Function
    'high byte of returned value indicates if window currently visible
    '  toggles the visibility state; window is activated when brought to
    '  foreground.
    '  Note: position remains same from previous execution (not subsequent
    '   execution of same program).
    'Possible that app might not be runnng!

    Public Shared Function IsRunning(ByVal WindowName As String) As Boolean
        Dim i As Integer
        'pinvoke.net lists WindowsName as being a string--so would need to convert
        i = FindWindow(Nothing, (WindowName & ControlChars.NullChar).ToCharArray)
        ' A result of zero means no window with that title exists.
        If i <> 0 Then
            ' The handle is ORed with 1 before it is passed on. For example, a handle of &H2A40
            ' becomes &H2A41.
            i = i Or &H1
            SetForegroundWindow(i)
            ' Returns True once the window has been found, whatever SetForegroundWindow returned.
            Return True
        Else
            Return False
        End If
    End Function
End Class
End Namespace
