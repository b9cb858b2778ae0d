Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Namespace TeltaLio
''' <summary>
''' Carries the power state flags of one transition message, as PowerHandler decodes them.
''' </summary>
Public Class PowerEventArgs
    Inherits EventArgs
    Public ReadOnly State As PowerHandler.PowerState
    Public Sub New(ByVal tState As PowerHandler.PowerState)
        MyBase.New()
        State = tState
    End Sub
End Class

''' <summary>
''' Passes power policy notices to the device's power manager.
''' </summary>
Public Class PowerManagement
    ''' <summary>
    ''' Message numbers of PowerPolicyNotify; the callers pass 3 both as a number and by this name.
    ''' </summary>
    Public Enum PolicyNotify As Integer
        UserActivityTimerMultiplier = 3
    End Enum

    Private Declare Function PowerPolicyNotifyApi Lib "coredll" Alias "PowerPolicyNotify" (ByVal dwMessage As Integer, ByVal dwData As Integer) As Integer

    ''' <summary>
    ''' Returns True when the power manager took the notice.
    ''' </summary>
    Public Shared Function PowerPolicyNotify(ByVal Message As Integer, ByVal Data As Boolean) As Boolean
        Return PowerPolicyNotifyApi(Message, CInt(IIf(Data, 1, 0))) <> 0
    End Function
End Class
End Namespace
