Option Explicit On 
Option Strict On
Option Infer On
Namespace TeltaLio.DraraDor.DataAccess.CSV

    ''' <summary>
    ''' Supported importing CFLimit commands
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum CsvCommand
        ''' <summary>
        ''' Members are numbered 0-7 in declaration order, so reordering them changes any stored
        ''' number.
        ''' </summary>
        Captions
        Comment
        Data
        Fields
        Skip
        Table
        PpcInit
        CFDataType
    End Enum
End Namespace
