Option Strict On
Option Explicit On 

Imports System.Text
Imports System.IO
Imports System.Xml

Namespace QuariTra
''' <summary>
''' SpecialXmlTextWriter is an XmlTextWriter that always writes to a FileStream with a chosen
''' encoding. Almost every override forwards its arguments unchanged to the base writer, so output
''' matches a plain XmlTextWriter. The one change is the parameterless WriteStartDocument, which
''' calls the base with standalone True. A normal call sequence starts the document, writes
''' elements, ends the document, then flushes or closes.
''' </summary>
Class SpecialXmlTextWriter
    Inherits XmlTextWriter
    ''' <summary>
    ''' This is the only constructor, so instances always write to a file stream. A Nothing encoding
    ''' makes the base writer use UTF-8 and omit the encoding attribute.
    ''' </summary>
    Public Sub New(ByVal filestream As FileStream, ByVal encoding As System.Text.Encoding)
        MyBase.New(filestream, encoding)
    End Sub
#Region "Added to fix bug if you create a StringWriter with stringbuilder based on IBM437 encoding"
    ''' <summary>
    ''' The base Close also closes the underlying FileStream, so the stream cannot be reused
    ''' afterward.
    ''' </summary>
    Public Overrides Sub Close()
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' Pushes buffered output to the FileStream without closing it.
    ''' </summary>
    Public Overrides Sub Flush()
        MyBase.Flush()
    End Sub

    Public Overrides Function LookupPrefix(ByVal ns As String) As String
        Return MyBase.LookupPrefix(ns)
    End Function

    ''' <summary>
    ''' Base64 conversion is entirely the base writer's; index and count select the slice of buffer
    ''' written.
    ''' </summary>
    Public Overrides Sub WriteBase64(ByVal buffer() As Byte, ByVal index As Integer, ByVal count As Integer)
        MyBase.WriteBase64(buffer, index, count)
    End Sub

    Public Overrides Sub WriteBinHex(ByVal buffer() As Byte, ByVal index As Integer, ByVal count As Integer)
        MyBase.WriteBinHex(buffer, index, count)

    End Sub

    Public Overrides Sub WriteCData(ByVal [text] As String)
        MyBase.WriteCData(text)

    End Sub

    Public Overrides Sub WriteCharEntity(ByVal ch As Char)
        MyBase.WriteCharEntity(ch)

    End Sub

    Public Overrides Sub WriteChars(ByVal buffer() As Char, ByVal index As Integer, ByVal count As Integer)
        MyBase.WriteChars(buffer, index, count)
    End Sub

    Public Overrides Sub WriteComment(ByVal [text] As String)
        MyBase.WriteComment(text)
    End Sub

    Public Overrides Sub WriteDocType(ByVal name As String, ByVal pubid As String, ByVal sysid As String, ByVal subset As String)
        MyBase.WriteDocType(name, pubid, sysid, subset)
    End Sub

    Public Overrides Sub WriteEndAttribute()
        MyBase.WriteEndAttribute()
    End Sub

    Public Overrides Sub WriteEndDocument()
        MyBase.WriteEndDocument()
    End Sub

    Public Overrides Sub WriteEndElement()
        MyBase.WriteEndElement()
    End Sub

    Public Overrides Sub WriteEntityRef(ByVal name As String)
        MyBase.WriteEntityRef(name)
    End Sub

    Public Overrides Sub WriteFullEndElement()
        MyBase.WriteFullEndElement()
    End Sub

    Public Overrides Sub WriteName(ByVal name As String)
        MyBase.WriteName(name)
    End Sub

    Public Overrides Sub WriteNmToken(ByVal name As String)
        MyBase.WriteNmToken(name)
    End Sub

    Public Overrides Sub WriteProcessingInstruction(ByVal name As String, ByVal [text] As String)
        MyBase.WriteProcessingInstruction(name, text)
    End Sub

    Public Overrides Sub WriteQualifiedName(ByVal localName As String, ByVal ns As String)
        MyBase.WriteQualifiedName(localName, ns)
    End Sub

    ''' <summary>
    ''' Raw text is written without escaping, so the caller must supply well-formed XML.
    ''' </summary>
    Public Overrides Sub WriteRaw(ByVal buffer() As Char, ByVal index As Integer, ByVal count As Integer)
        MyBase.WriteRaw(buffer, index, count)
    End Sub

    Public Overrides Sub WriteRaw(ByVal data As String)
        MyBase.WriteRaw(data)
    End Sub

    Public Overrides Sub WriteStartAttribute(ByVal prefix As String, ByVal localName As String, ByVal ns As String)
        MyBase.WriteStartAttribute(prefix, localName, ns)
    End Sub

    Public Overrides Sub WriteStartDocument()
        ' Callers using the no-argument form always get standalone="yes" in the declaration, e.g.
        ' <?xml version="1.0" encoding="..." standalone="yes"?>.
        MyBase.WriteStartDocument(True)
    End Sub

    ''' <summary>
    ''' Unlike the no-argument form, this passes the caller's choice through, so False writes
    ''' standalone="no".
    ''' </summary>
    Public Overrides Sub WriteStartDocument(ByVal standalone As Boolean)
        MyBase.WriteStartDocument(standalone)
    End Sub

    Public Overrides Sub WriteStartElement(ByVal prefix As String, ByVal localName As String, ByVal ns As String)
        MyBase.WriteStartElement(prefix, localName, ns)
    End Sub

    Public Overrides Sub WriteString(ByVal text As String)
        MyBase.WriteString(text)
    End Sub

    ''' <summary>
    ''' Keeps the base parameter order, low surrogate first and high surrogate second.
    ''' </summary>
    Public Overrides Sub WriteSurrogateCharEntity(ByVal lowChar As Char, ByVal highChar As Char)
        MyBase.WriteSurrogateCharEntity(lowChar, highChar)
    End Sub

    ''' <summary>
    ''' The base writer accepts only whitespace characters here.
    ''' </summary>
    Public Overrides Sub WriteWhitespace(ByVal ws As String)
        MyBase.WriteWhitespace(ws)
    End Sub
#End Region

End Class
End Namespace
