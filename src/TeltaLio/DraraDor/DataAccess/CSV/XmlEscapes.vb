Namespace TeltaLio.DraraDor.DataAccess.CSV
''' <summary>
''' Converts between the five predefined XML entities and their literal characters by plain string
''' replacement, one pass per character.
''' </summary>
Public Class XmlEscapes
    Const XmlAmpersand As String = "&amp;"
    Const XmlSingleQuote As String = "&apos;"
    Const XmlDoubleQuote As String = "&quot;"
    Const XmlGreaterThan As String = "&gt;"
    Const XmlLesserThan As String = "&lt;"

    Const AsciiAmpersand As String = "&"
    Const AsciiSingleQuote As String = "'"
    Const AsciiDoubleQuote As String = """"
    Const AsciiGreaterThan As String = ">"
    Const AsciiLesserThan As String = "<"

    ''' <summary>
    ''' Each Replace is called on the input itself, so passing Nothing throws a
    ''' NullReferenceException instead of returning Nothing.
    ''' </summary>
    Public Shared Function CvtXmlEscapesToAscii(ByVal Inputstring As String) As String
        Dim Str As String
        Str = Inputstring
        Str = Str.Replace(XmlSingleQuote, AsciiSingleQuote)
        Str = Str.Replace(XmlDoubleQuote, AsciiDoubleQuote)
        Str = Str.Replace(XmlGreaterThan, AsciiGreaterThan)
        Str = Str.Replace(XmlLesserThan, AsciiLesserThan)
        Str = Str.Replace(XmlAmpersand, AsciiAmpersand)
        Return Str
    End Function

    Public Shared Function CvtAsciitoXmlEscapes(ByVal Inputstring As String) As String
        Dim Str As String
        Str = Inputstring
        ' The ampersand must be escaped first: if it ran last, the "&" inside every entity added
        ' by the later passes would be escaped again, turning "<" into "&amp;lt;" instead of
        ' "&lt;".
        Str = Str.Replace(AsciiAmpersand, XmlAmpersand)
        Str = Str.Replace(AsciiSingleQuote, XmlSingleQuote)
        Str = Str.Replace(AsciiDoubleQuote, XmlDoubleQuote)
        Str = Str.Replace(AsciiGreaterThan, XmlGreaterThan)
        Str = Str.Replace(AsciiLesserThan, XmlLesserThan)
        Return Str
    End Function
End Class

End Namespace
