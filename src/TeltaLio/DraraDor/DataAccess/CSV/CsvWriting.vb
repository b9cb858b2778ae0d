Option Explicit On 
Option Strict On
Option Infer On
Namespace TeltaLio.DraraDor.DataAccess.CSV

    ''' <summary>
    ''' Which records are written to a CSV file
    ''' </summary>
    Public Enum CsvWriting
        ''' <summary>
        ''' WriteAll is 0, the default for an unset CsvWriting.
        ''' </summary>
        WriteAll = 0
        WriteAddedChanged = 1
    End Enum
End Namespace
