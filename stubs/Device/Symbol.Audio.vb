' Stand-in for the Symbol device SDK's audio and device picker (Symbol.Audio,
' Symbol.StandardForms), which no registry serves. Written from the program's calls only. The one
' audio device is a stand-in: PlayAudio plays nothing audible, it only records what was asked
' (StandardAudio.Played).

Namespace Symbol.Audio

    ''' <summary>An audio device of the handheld.</summary>
    Public Class Device
        Private ReadOnly m_Name As String

        Public Sub New(ByVal name As String)
            m_Name = name
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        ''' <summary>The device's audio devices: one stand-in.</summary>
        Public Shared ReadOnly Property AvailableDevices() As Device()
            Get
                Return New Device() {New Device("Stand-in audio")}
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return m_Name
        End Function
    End Class

    ''' <summary>Base of the audio controllers.</summary>
    Public MustInherit Class Controller
        Implements IDisposable

        ''' <summary>Title shown when a device has to be picked.</summary>
        Public Shared ReadOnly Property Title() As String
            Get
                Return "Select Audio Device"
            End Get
        End Property

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Plays tones and wave files on a device (here: records them).</summary>
    Public Class StandardAudio
        Inherits Controller

        ''' <summary>Every PlayAudio call as "duration;frequency;file", oldest first.</summary>
        Public Shared ReadOnly Played As New List(Of String)

        Private ReadOnly m_Device As Device

        Public Sub New(ByVal audioDevice As Device)
            If audioDevice Is Nothing Then Throw New ArgumentNullException("audioDevice")
            m_Device = audioDevice
        End Sub

        Public Sub PlayAudio(ByVal duration As Integer, ByVal frequency As Integer, ByVal waveFile As String)
            SyncLock Played
                Played.Add(duration.ToString() & ";" & frequency.ToString() & ";" & waveFile)
            End SyncLock
        End Sub
    End Class

End Namespace

Namespace Symbol.StandardForms

    ''' <summary>Lets the user pick one of several devices.</summary>
    Public NotInheritable Class SelectDevice
        Private Sub New()
        End Sub

        ''' <summary>With one device (the stand-in case) no choice is shown: the first is returned.</summary>
        Public Shared Function [Select](ByVal title As String, ByVal available As Symbol.Audio.Device()) As Symbol.Audio.Device
            If available Is Nothing OrElse available.Length = 0 Then Return Nothing
            Return available(0)
        End Function
    End Class

End Namespace
