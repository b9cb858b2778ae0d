#Region " Namespaces "
Option Explicit On 
Option Strict On
Option Infer On
#End Region
Namespace TeltaLio.DraraDor.DataAccess.CSV
#Region " Enumerations "
    ''' <summary>Supported Field Types</summary>
    ''' <remarks>DBF FoxPro 2.x (or earlier) Version
    ''' 03h FoxBase
    ''' 30h Visual FoxPro
    ''' 31h Visual FoxPro, autoincrement enabled
    ''' 32h Visual FoxPro, Varchar, Varbinary, or Blob-enabled
    ''' 43h dBASE IV SQL table files, no memo
    ''' 63h dBASE IV SQL system files, no memo
    ''' 83h FoxBASE+/dBASE III PLUS, no memo
    ''' 8Bh dBASE IV with memo
    ''' CBh dBASE IV SQL table files, with memo
    ''' F5h FoxPro 2.x (or earlier) with memo
    ''' </remarks>
    <Serializable()> Public Enum DbfDataType As Byte
        ''' <summary>
        ''' The enum is declared As Byte, so each member fits the single byte that marks a field's
        ''' type. Each value is the character code of that marker letter, as the comment on
        ''' dbfCharacter shows for C. The Serializable attribute lets the type be serialized, and it
        ''' is stored as that number.
        ''' </summary>
        dbfCharacter = 67 'C ASCII character string
        dbfCurrency = 89
        dbfNumeric = 78
        dbfFloat = 70
        dbfDate = 68
        dbfDateTime = 84
        dbfDouble = 66
        dbfInteger = 73
        dbfLogical = 76
        dbfMemo = 77
        dbfGeneral = 71
        dbfPicture = 80
        dbfUnknown = 85
    End Enum
#End Region
End Namespace
