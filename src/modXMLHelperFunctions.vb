Imports System.Xml

''' <summary>
''' Small helpers for building command documents and reading replies.
''' </summary>
Friend Module modXMLHelperFunctions

    Public Function AppendElement(ByVal parent_ As XmlNode, ByVal name_ As String) As XmlElement
        Dim doc As XmlDocument = If(TypeOf parent_ Is XmlDocument, CType(parent_, XmlDocument), parent_.OwnerDocument)
        Return CType(parent_.AppendChild(doc.CreateElement(name_)), XmlElement)
    End Function

    Public Sub AppendElements(ByVal parent_ As XmlNode, ByVal ParamArray names_() As String)
        For Each name As String In names_
            AppendElement(parent_, name)
        Next
    End Sub

    ''' <summary>
    ''' Writes value_ as the text of a new element, in the invariant culture, so a decimal keeps
    ''' its point. An empty or Nothing value writes
    ''' nothing and returns Nothing, unless includeIfEmpty_ asks for the empty element.
    ''' </summary>
    Public Function AppendObjectAsTextElement(ByVal parent_ As XmlNode, ByVal name_ As String, ByVal value_ As Object, Optional ByVal includeIfEmpty_ As Boolean = False) As XmlElement
        Dim text As String = If(value_ Is Nothing, "", Convert.ToString(value_, CultureInfo.InvariantCulture))
        If text.Length = 0 And Not includeIfEmpty_ Then Return Nothing
        Dim result As XmlElement = AppendElement(parent_, name_)
        AppendTextToElement(result, text)
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing, and writes nothing, when value_ is Nothing or empty.
    ''' </summary>
    Public Function AppendTextElementIfIsValue(ByVal parent_ As XmlNode, ByVal name_ As String, ByVal value_ As String) As XmlElement
        Return AppendObjectAsTextElement(parent_, name_, value_, False)
    End Function

    Public Sub AppendTextToElement(ByVal element_ As XmlElement, ByVal text_ As String)
        If text_ IsNot Nothing AndAlso text_.Length > 0 Then
            element_.AppendChild(element_.OwnerDocument.CreateTextNode(text_))
        End If
    End Sub

    Public Function GetChildElementIfThere(ByVal element_ As XmlNode, ByVal xpath_ As String) As XmlElement
        If element_ Is Nothing Then Return Nothing
        Return TryCast(element_.SelectSingleNode(xpath_), XmlElement)
    End Function

    ''' <summary>
    ''' The text of the first node xpath_ selects, or default_ when there is none.
    ''' </summary>
    Public Function GetTextOfChildIfThere(ByVal element_ As XmlNode, ByVal xpath_ As String, Optional ByVal default_ As String = "") As String
        Dim node As XmlNode = Nothing
        If element_ IsNot Nothing Then node = element_.SelectSingleNode(xpath_)
        If node Is Nothing Then Return default_
        Return node.InnerText
    End Function

    ''' <summary>
    ''' An indented copy of doc_; text content is unchanged.
    ''' </summary>
    Public Function BeautifyXml(ByVal doc_ As XmlDocument) As XmlDocument
        Dim result As New XmlDocument()
        result.PreserveWhitespace = True
        result.LoadXml(BeautifyXmlToText(doc_))
        Return result
    End Function

    Public Function BeautifyXmlToText(ByVal doc_ As XmlDocument) As String
        Dim settings As New XmlWriterSettings()
        settings.Indent = True
        settings.OmitXmlDeclaration = True
        Dim builder As New Text.StringBuilder()
        Using writer As XmlWriter = XmlWriter.Create(builder, settings)
            doc_.Save(writer)
        End Using
        Return builder.ToString()
    End Function

End Module
