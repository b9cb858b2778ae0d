#Region " Namespaces "
Option Explicit On 
Option Strict On
Option Infer On
#End Region
#Region " Enumerations "

Namespace TeltaLio.DraraDor.Popups
    ''' <summary>Use this enumeration to specify whether you want
    ''' a long or short date picker format</summary>
    Public Enum DateTimePickerFormat
        ''' <summary>
        ''' Long and Short are bracketed because both are Visual Basic keywords.
        ''' </summary>
        [Long]
        [Short]
    End Enum

End Namespace
#End Region

Namespace TeltaLio.DraraDor.Popups
#Region " Classes "
    ''' <summary>
    ''' Holds only public fields with no logic and is visible only inside this assembly. Unset Point
    ''' and Size fields are zero, and unset Decimal scales are 0.
    ''' </summary>
    Friend Class SizeValues
        Public FontName As String
        Public FontSize As Integer
        Public NumCols As Integer
        Public NumRows As Integer
        Public HorScale As Decimal
        Public VerScale As Decimal
        Public ControlWidth As Integer
        Public CaptionHeight As Integer
        Public DaysGrid As Point
        Public DaysCell As Size
        Public ArrowButtonOffset As Size
        Public ArrowButtonSize As Size
        Public ArrowPointsOffset As Size
        Public ArrowPointsSize As Size
        Public BottomLabelsPos As Point
        Public BottomLabelHeight As Integer
        Public DropArrowSize As Size
    End Class
#End Region
End Namespace
