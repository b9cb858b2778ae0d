' Stand-in for the Symbol device SDK's terminal information (Symbol.ResourceCoordination), which no
' registry serves. Written from the program's calls only. The electronic serial number is read
' from this machine: the environment variable BARSCAN_ESN when set, else the first 16 characters
' of /etc/machine-id in upper case, else the machine name.
Imports System.IO

Namespace Symbol.ResourceCoordination

    ''' <summary>Facts about the terminal.</summary>
    Public Class TerminalInfo

        ''' <summary>The terminal's electronic serial number.</summary>
        Public ReadOnly Property ESN() As String
            Get
                Dim v As String = Environment.GetEnvironmentVariable("BARSCAN_ESN")
                If Not String.IsNullOrEmpty(v) Then Return v
                Try
                    If File.Exists("/etc/machine-id") Then
                        v = File.ReadAllText("/etc/machine-id").Trim()
                        If v.Length > 0 Then Return v.Substring(0, Math.Min(16, v.Length)).ToUpperInvariant()
                    End If
                Catch ex As Exception
                End Try
                Return Environment.MachineName
            End Get
        End Property
    End Class

End Namespace
