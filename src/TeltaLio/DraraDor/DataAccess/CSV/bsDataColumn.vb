Namespace TeltaLio.DraraDor.DataAccess.CSV
''' <summary>
''' DataColumn that also carries the Dbf field settings, with DbfType keeping the column's .NET
''' DataType in step with them.
''' </summary>
Public Class bsDataColumn
    Inherits System.Data.DataColumn
    Public DbfInTag As Boolean = True
    Public DbfInTake As Boolean = True
    Public DbfSize As Integer = 10
    Public DbfDecimals As Integer = 0
    Private m_DbfType As DbfDataType
    Public DbfDataRequirement As DataRequirement

    ''' <summary>
    ''' Setting the type also sets DataType: character and unknown map to String; currency, float
    ''' and numeric to Decimal; date and date-time to DateTime; and general, memo and picture to
    ''' StringBuilder. A value outside these cases leaves DataType unchanged. DataColumn refuses a
    ''' DataType change once its table holds data, so set this before rows are added.
    ''' </summary>
    Public Property DbfType() As DbfDataType
        Get
            Return Me.m_DbfType
        End Get
        Set(ByVal value As DbfDataType)
            Me.m_DbfType = value
            Select Case value
                Case DbfDataType.dbfCharacter
                    Me.DataType = Type.GetType("System.String")
                Case DbfDataType.dbfCurrency
                    Me.DataType = Type.GetType("System.Decimal")
                Case DbfDataType.dbfDate
                    Me.DataType = Type.GetType("System.DateTime")
                Case DbfDataType.dbfDateTime
                    Me.DataType = Type.GetType("System.DateTime")
                Case DbfDataType.dbfDouble
                    Me.DataType = Type.GetType("System.Double")
                Case DbfDataType.dbfFloat
                    Me.DataType = Type.GetType("System.Decimal")
                Case DbfDataType.dbfGeneral
                    Me.DataType = Type.GetType("System.Text.StringBuilder")
                Case DbfDataType.dbfInteger
                    Me.DataType = Type.GetType("System.Int32")
                Case DbfDataType.dbfLogical
                    Me.DataType = Type.GetType("System.Boolean")
                Case DbfDataType.dbfMemo
                    Me.DataType = Type.GetType("System.Text.StringBuilder")
                Case DbfDataType.dbfNumeric
                    Me.DataType = Type.GetType("System.Decimal")
                Case DbfDataType.dbfPicture
                    Me.DataType = Type.GetType("System.Text.StringBuilder")
                Case DbfDataType.dbfUnknown
                    Me.DataType = Type.GetType("System.String")
            End Select
        End Set
    End Property
End Class
End Namespace
