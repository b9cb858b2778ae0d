Imports Microsoft.WindowsCE.Forms

Namespace TeltaLio

    ''' <summary>
    ''' Plain field holder pairing an integer and a timer with a cancel flag.
    ''' </summary>
    Friend Class TimerStateClass
        Public SomeValue As Integer
        Public TimerReference As System.Threading.Timer
        Public TimerCanceled As Boolean
    End Class

End Namespace
