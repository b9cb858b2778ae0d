Imports Microsoft.WindowsCE.Forms
Imports System.Xml
Imports System.Text
Imports System.IO


Namespace TeltaLio


    ''' <summary>
    ''' XmlTextWriter whose only change in behaviour is in the parameterless WriteStartDocument.
    ''' Every other override passes its arguments straight to the base writer, so the output
    ''' otherwise matches a plain XmlTextWriter.
    ''' </summary>
    Friend Class SpecialXmlTextWriter
        Inherits XmlTextWriter

        ''' <summary>
        ''' The caller opens and supplies the FileStream. Output is written to it in the given
        ''' encoding.
        ''' </summary>
        Public Sub New(ByVal filestream As FileStream, ByVal encoding As Encoding)
            MyBase.New(filestream, encoding)
        End Sub

        ''' <summary>
        ''' The base Close flushes, then closes the FileStream passed to the constructor, so the
        ''' stream cannot be reused afterwards.
        ''' </summary>
        Public Overrides Sub Close()
            MyBase.Close()
        End Sub

        ''' <summary>
        ''' Pushes buffered output to the stream without closing it, so writing can continue.
        ''' </summary>
        Public Overloads Overrides Sub Flush()
            MyBase.Flush()
        End Sub

        Public Overloads Overrides Function LookupPrefix(ByVal ns As String) As String
            Return MyBase.LookupPrefix(ns)
        End Function

        ''' <summary>
        ''' Encodes bytes index through index+count-1 as base64 text, so that range must lie inside
        ''' buffer.
        ''' </summary>
        Public Overloads Overrides Sub WriteBase64(ByVal buffer() As Byte, ByVal index As Integer, ByVal count As Integer)
            MyBase.WriteBase64(buffer, index, count)
        End Sub

        ''' <summary>
        ''' Encodes the same kind of byte range as hexadecimal text instead of base64.
        ''' </summary>
        Public Overloads Overrides Sub WriteBinHex(ByVal buffer() As Byte, ByVal index As Integer, ByVal count As Integer)
            MyBase.WriteBinHex(buffer, index, count)
        End Sub

        Public Overloads Overrides Sub WriteCData(ByVal text As String)
            MyBase.WriteCData(text)
        End Sub

        Public Overloads Overrides Sub WriteCharEntity(ByVal ch As Char)
            MyBase.WriteCharEntity(ch)
        End Sub

        Public Overloads Overrides Sub WriteChars(ByVal buffer() As Char, ByVal index As Integer, ByVal count As Integer)
            MyBase.WriteChars(buffer, index, count)
        End Sub

        Public Overloads Overrides Sub WriteComment(ByVal text As String)
            MyBase.WriteComment(text)
        End Sub

        Public Overloads Overrides Sub WriteDocType(ByVal name As String, ByVal pubid As String, ByVal sysid As String, ByVal subset As String)
            MyBase.WriteDocType(name, pubid, sysid, subset)
        End Sub

        Public Overloads Overrides Sub WriteEndAttribute()
            MyBase.WriteEndAttribute()
        End Sub

        Public Overloads Overrides Sub WriteEndDocument()
            MyBase.WriteEndDocument()
        End Sub

        Public Overloads Overrides Sub WriteEndElement()
            MyBase.WriteEndElement()
        End Sub

        Public Overloads Overrides Sub WriteEntityRef(ByVal name As String)
            MyBase.WriteEntityRef(name)
        End Sub

        Public Overloads Overrides Sub WriteFullEndElement()
            MyBase.WriteFullEndElement()
        End Sub

        Public Overloads Overrides Sub WriteName(ByVal name As String)
            MyBase.WriteName(name)
        End Sub

        Public Overloads Overrides Sub WriteNmToken(ByVal name As String)
            MyBase.WriteNmToken(name)
        End Sub

        Public Overloads Overrides Sub WriteProcessingInstruction(ByVal name As String, ByVal text As String)
            MyBase.WriteProcessingInstruction(name, text)
        End Sub

        Public Overloads Overrides Sub WriteQualifiedName(ByVal localName As String, ByVal ns As String)
            MyBase.WriteQualifiedName(localName, ns)
        End Sub

        ''' <summary>
        ''' Raw output is not escaped, so the caller must pass well-formed markup.
        ''' </summary>
        Public Overloads Overrides Sub WriteRaw(ByVal buffer() As Char, ByVal index As Integer, ByVal count As Integer)
            MyBase.WriteRaw(buffer, index, count)
        End Sub

        ''' <summary>
        ''' Same as the array form: the text goes out unescaped, so it must already be valid markup.
        ''' </summary>
        Public Overloads Overrides Sub WriteRaw(ByVal data As String)
            MyBase.WriteRaw(data)
        End Sub

        Public Overloads Overrides Sub WriteStartAttribute(ByVal prefix As String, ByVal localName As String, ByVal ns As String)
            MyBase.WriteStartAttribute(prefix, localName, ns)
        End Sub

        ''' <summary>
        ''' The parameterless form still passes True, so the XML declaration always carries
        ''' standalone="yes", where the base class would leave the attribute out.
        ''' </summary>
        Public Overloads Overrides Sub WriteStartDocument()
            MyBase.WriteStartDocument(True)
        End Sub

        ''' <summary>
        ''' The explicit form keeps the caller's choice: False writes standalone="no".
        ''' </summary>
        Public Overloads Overrides Sub WriteStartDocument(ByVal standalone As Boolean)
            MyBase.WriteStartDocument(standalone)
        End Sub

        Public Overloads Overrides Sub WriteStartElement(ByVal prefix As String, ByVal localName As String, ByVal ns As String)
            MyBase.WriteStartElement(prefix, localName, ns)
        End Sub

        ''' <summary>
        ''' The base writer escapes markup characters such as &lt; and &amp; in the text.
        ''' </summary>
        Public Overloads Overrides Sub WriteString(ByVal text As String)
            MyBase.WriteString(text)
        End Sub

        ''' <summary>
        ''' Arguments arrive low then high, in the same order as the base signature.
        ''' </summary>
        Public Overloads Overrides Sub WriteSurrogateCharEntity(ByVal lowChar As Char, ByVal highChar As Char)
            MyBase.WriteSurrogateCharEntity(lowChar, highChar)
        End Sub

        Public Overloads Overrides Sub WriteWhitespace(ByVal ws As String)
            MyBase.WriteWhitespace(ws)
        End Sub
    End Class
    


End Namespace
