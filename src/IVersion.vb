''' <summary>
''' Declares members for loading documents from an XPath document, fetching and validating them by
''' number, and writing XML or return files from a collection of documents.
''' </summary>
Friend Interface IVersion
    Property applicationName() As String
    Sub LoadDocuments(ByVal xDocument As System.Xml.XPath.XPathDocument)
    Function GetDocument(ByVal docNumber As Integer) As Object
    Function ValidateDoc(ByVal doc As Object) As Boolean
    Sub WriteXML(ByVal filePath As String, ByVal isProcessing As Boolean, _
                 ByVal ProcessingMonth As Integer, ByVal ProcessingYear As Integer, _
                 ByVal lstDocuments As Collection)
    Sub CreateReturnFile(ByVal filePath As String, ByVal lstDocuments As Collection)
End Interface
