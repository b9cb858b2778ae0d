Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Namespace TeltaLio
''' <summary>
''' Uses a named mutex, named after the executing assembly, to tell whether another copy of the
''' program already holds it.
''' </summary>
Public Class SingleInstanceApplication
    Const ERROR_ALREADY_EXISTS As Long = 183&

    ''' <summary>
    ''' Declare statements set SetLastError, so Marshal.GetLastWin32Error can read the result of
    ''' CreateMutex right after the call.
    ''' </summary>
    Public Declare Function CreateMutex Lib "coredll.dll" Alias "CreateMutex"  _
    (ByVal Attr As IntPtr, ByVal Own As Boolean, _
    ByVal Name As String) As IntPtr
    Public Declare Function ReleaseMutex Lib "coredll.dll" Alias "ReleaseMutex"  _
    (ByVal hMutex As IntPtr) As Boolean
    Private Declare Function CloseHandle Lib "coredll.dll" Alias "CloseHandle"  _
    (ByVal hObject As IntPtr) As Boolean
    
    ''' <summary>
    ''' Handle kept from ClaimSingleInstance so that ReleaseSingleInstanceClaim can give up
    ''' ownership later.
    ''' </summary>
    Private mutexHandle As IntPtr = IntPtr.Zero

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns False when a mutex of this name already existed, meaning another instance holds it;
    ''' the handle is stored either way.
    ''' </summary>
    Public Function ClaimSingleInstance() As Boolean
        Dim mutName As String = Assembly.GetExecutingAssembly().GetName().Name

        ' Create the mutex object
        mutexHandle = CreateMutex(IntPtr.Zero, True, mutName)


        'Check for any exceptions
        Dim lErr As Long = Marshal.GetLastWin32Error()

        'if lErr is ever ERROR_ALREADY_EXISTS then another instance
        'exists - so we will return False signalling that
        'we failed to claim the mutex
        Return (lErr <> ERROR_ALREADY_EXISTS)
    End Function

    Public Sub ReleaseSingleInstanceClaim()
        If mutexHandle <> IntPtr.Zero Then
            'release the mutex
            ReleaseMutex(mutexHandle)
            CloseHandle(mutexHandle)
            'set the handle to IntPtr.Zero ready to be re-used
            mutexHandle = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' Runs the form only for the first instance, and the release comes after Application.Run
    ''' returns, so the mutex is held for as long as the main form is open.
    ''' </summary>
    Public Shared Sub Run(ByVal frm As Form)
        Dim mutName As String = Assembly.GetExecutingAssembly().GetName().Name

        ' Create the mutex object
        Dim mut As IntPtr = CreateMutex(IntPtr.Zero, True, mutName)


        'Check for any exceptions
        Dim lErr As Long = Marshal.GetLastWin32Error()

        'if lErr is ever ERROR_ALREADY_EXISTS then another instance
        'exists
        If lErr <> ERROR_ALREADY_EXISTS Then
            'run our app...
            Application.Run(frm)
            ReleaseMutex(mut)
        End If
        CloseHandle(mut)

    End Sub

    ''' <summary>
    ''' Only probes: the mutex is created and released at once, so calling this never keeps a claim.
    ''' </summary>
    Public Shared Function IsRunning() As Boolean
        Const ERROR_ALREADY_EXISTS As Long = 183&
        Dim mutName As String = Assembly.GetExecutingAssembly().GetName().Name

        ' Create the mutex object
        Dim mut As IntPtr = CreateMutex(IntPtr.Zero, True, mutName)


        'Check for any exceptions
        Dim lErr As Long = Marshal.GetLastWin32Error()
        Dim result As Boolean
        'if lErr is ever ERROR_ALREADY_EXISTS then another instance
        'exists
        result = (lErr = ERROR_ALREADY_EXISTS)
        ReleaseMutex(mut)
        CloseHandle(mut)
        Return result
    End Function

    Public Shared Function IsNotRunning() As Boolean
        Return Not IsRunning()
    End Function

End Class
End Namespace
