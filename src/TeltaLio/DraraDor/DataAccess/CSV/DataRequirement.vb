Option Explicit On 
Option Strict On
Option Infer On
Namespace TeltaLio.DraraDor.DataAccess.CSV

    ''' <summary>
    ''' How much data a field must hold
    ''' </summary>
    Public Enum DataRequirement
        Empty = 0
        ''' <summary>
        ''' Partial is in brackets because it is a Visual Basic keyword.
        ''' </summary>
        [Partial] = 1
        Full = 2
    End Enum
End Namespace
