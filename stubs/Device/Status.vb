' Stand-in for InTheHand.WindowsMobile.Status (In The Hand's system state library), which no
' registry serves. Written from the program's calls only. The batteries read as a plugged-in
' handheld reports them: present, not charging, strength High. ConnectionsCount is the number of
' this machine's network interfaces that are up, loopback excluded (the environment variable
' BARSCAN_CONNECTIONS, when set to a number, overrides it, e.g. 0 for an unconnected handheld).
Imports System.Net.NetworkInformation

Namespace InTheHand.WindowsMobile.Status

    ''' <summary>Charge of a battery, lowest first.</summary>
    Public Enum BatteryLevel
        VeryLow = 0
        Low = 21
        Medium = 41
        High = 61
        VeryHigh = 81
    End Enum

    ''' <summary>Condition of a battery.</summary>
    <Flags()> _
    Public Enum BatteryState
        Normal = 0
        Low = 1
        Critical = 2
        Charging = 4
        NotPresent = 8
    End Enum

    ''' <summary>The device's state values.</summary>
    Public NotInheritable Class SystemState
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property PowerBatteryState() As BatteryState
            Get
                Return BatteryState.Normal
            End Get
        End Property

        Public Shared ReadOnly Property PowerBatteryBackupState() As BatteryState
            Get
                Return BatteryState.Normal
            End Get
        End Property

        Public Shared ReadOnly Property PowerBatteryStrength() As BatteryLevel
            Get
                Return BatteryLevel.High
            End Get
        End Property

        Public Shared ReadOnly Property PowerBatteryBackupStrength() As BatteryLevel
            Get
                Return BatteryLevel.High
            End Get
        End Property

        ''' <summary>Active network connections: the non-loopback interfaces that are up.</summary>
        Public Shared ReadOnly Property ConnectionsCount() As Integer
            Get
                Dim n As Integer
                If Integer.TryParse(Environment.GetEnvironmentVariable("BARSCAN_CONNECTIONS"), n) Then Return n
                n = 0
                Try
                    For Each ni As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                        If ni.OperationalStatus = OperationalStatus.Up AndAlso _
                           ni.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then n += 1
                    Next
                Catch ex As Exception
                    n = 0
                End Try
                Return n
            End Get
        End Property
    End Class

End Namespace
