Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports AlleFen.Objects
Imports Xunit

Public Class AlleFenTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-PT")
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    Private Function NewWriter(ByRef documents As Object) As AlleFen.AlleFen
        Dim af As New AlleFen.AlleFen With {.applicationName = "Loja", .fileVersion = 1, _
            .isProcessing = True, .ProcessingMonth = 11, .ProcessingYear = 2026}
        documents = af.getListDocs()
        Dim doc As New Document With {.sequenceNumber = 3, .documentType = "FT", .docNumber = "W9", _
            .documentDate = New Date(2026, 11, 3), .processingMonth = "11", .netTotal = 12.5D, _
            .expeditionTime = "14:35"}
        doc.docRows.Add(New DocumentRow With {.productID = 7, .Description = "Caneca", .unitPrice = 6.25D, _
            .Quantity = 2, .lineNetTotal = 12.5D})
        documents.Add(doc)
        Return af
    End Function

    <Theory>
    <InlineData("pt-PT")>
    <InlineData("en-US")>
    Public Sub LoadXMLFile_ReadsHeaderDocumentsAndRows(ByVal culture As String)
        Thread.CurrentThread.CurrentCulture = New CultureInfo(culture)
        Dim af As New AlleFen.AlleFen
        Assert.True(af.LoadXMLFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.xml")), af.errorMessage)
        Assert.Equal("Loja Online", af.applicationName)
        Assert.Equal({1, 11, 2026}, {af.fileVersion, af.ProcessingMonth, af.ProcessingYear})
        Assert.True(af.isProcessing)
        Assert.Equal(2, af.NumberOfDocuments)
        Dim doc As Document = af.GetDocument(1)
        Assert.Equal("W1002", doc.docNumber)
        Assert.Equal(New Date(2026, 11, 20), doc.documentDate)
        Assert.Equal(15.38D, doc.grossTotal)
        Assert.Equal(1, doc.NumberOfRows)
        Assert.Equal(6.25D, doc.GetRow(0).unitPrice)
    End Sub

    <Fact>
    Public Sub WriteToXMLFile_WritesDocumentsThatLoadBack()
        Dim file As String = Path.Combine(folder, "export.xml")
        Dim documents As Object = Nothing
        Dim af As AlleFen.AlleFen = NewWriter(documents)
        Assert.True(af.WriteToXMLFile(file, documents), af.errorMessage)

        Dim loaded As New AlleFen.AlleFen
        Assert.True(loaded.LoadXMLFile(file), loaded.errorMessage)
        Assert.Equal({1, 11, 2026}, {loaded.fileVersion, loaded.ProcessingMonth, loaded.ProcessingYear})
        Dim doc As Document = loaded.GetDocument(0)
        Assert.Equal({"FT", "W9", "11"}, {doc.documentType, doc.docNumber, doc.processingMonth})
        Assert.Equal(3, doc.sequenceNumber)
        Assert.Equal(New Date(2026, 11, 3), doc.documentDate)
        Assert.Equal(12.5D, doc.netTotal)
        Assert.Equal("14:35", doc.expeditionTime)
        Assert.Equal("Caneca", doc.GetRow(0).Description)
        Assert.Equal(2D, doc.GetRow(0).Quantity)
    End Sub

    <Fact>
    Public Sub WriteToXMLFile_PathWithoutExtension_WritesDatedFileIntoThatFolder()
        Dim documents As Object = Nothing
        Dim af As AlleFen.AlleFen = NewWriter(documents)
        Assert.True(af.WriteToXMLFile(folder, documents), af.errorMessage)
        Dim written As String = Assert.Single(Directory.GetFiles(folder, "*_*.xml"))
        Assert.StartsWith(New Date(Now.Year, Now.Month, Now.Day).ToOADate() & "_", Path.GetFileName(written))
        Assert.True(New AlleFen.AlleFen().LoadXMLFile(written))
    End Sub

    <Theory>
    <InlineData("", "Loja", 1, 11, 2026, True, "The file path is mandatory.")>
    <InlineData("missing\export.xml", "Loja", 1, 11, 2026, True, "The file path doesn´t exist.")>
    <InlineData("missing", "Loja", 1, 11, 2026, True, "The file path doesn´t exist.")>
    <InlineData("export.xml", "", 1, 11, 2026, True, "The application name is mandatory.")>
    <InlineData("export.xml", "Loja", 0, 11, 2026, True, "XML file version not supported.")>
    <InlineData("export.xml", "Loja", 2, 11, 2026, True, "File version not supported!")>
    <InlineData("export.xml", "Loja", 1, 13, 2026, True, "Insert a processing month between 1 and 12.")>
    <InlineData("export.xml", "Loja", 1, 11, 999, True, "Incorrect processing year value.")>
    <InlineData("export.xml", "Loja", 1, 11, 2026, False, "The list of documents is empty. You need to insert at least one document.")>
    Public Sub WriteToXMLFile_RejectsBadSettings(ByVal file As String, ByVal appName As String, ByVal version As Integer, _
                                                 ByVal month As Integer, ByVal year As Integer, ByVal withDocument As Boolean, _
                                                 ByVal expected As String)
        Dim documents As Object = Nothing
        Dim af As AlleFen.AlleFen = NewWriter(documents)
        If Not withDocument Then documents.Clear()
        af.applicationName = appName
        af.fileVersion = version
        af.ProcessingMonth = month
        af.ProcessingYear = year
        If file <> "" Then file = folder & "\" & file
        Assert.False(af.WriteToXMLFile(file, documents))
        Assert.Equal(expected, af.errorMessage)
    End Sub

    <Fact>
    Public Sub CreateReturnFile_WritesTypesNumbersAndSignaturesBesideThePath()
        Dim af As New AlleFen.AlleFen With {.applicationName = "Loja", .fileVersion = 1}
        Dim items = af.getListDocs()
        items.Add(New With {.NDoc = "W2", .Serie = "C", .NumDocumento = "NC 2026/4", .Assinatura = "a<b"})
        items.Add(New With {.NDoc = "", .Serie = "F", .NumDocumento = "FT 2026/9", .Assinatura = "x"})
        Assert.True(af.CreateReturnFile(Path.Combine(folder, "export.xml"), items), af.errorMessage)

        Dim root As XElement = XDocument.Load(Path.Combine(folder, "export_return.xml")).Root
        Assert.Equal({"Return", "Loja"}, {root.Element("filetype").Value, root.Element("applicationname").Value})
        Dim doc As XElement = Assert.Single(root.Elements("document"))
        Assert.Equal({"NC", "W2", "NC 2026/4", "a<b"}, {doc.Element("documenttype").Value, doc.Element("docnumber").Value, _
            doc.Element("pribevandoc").Value, doc.Element("signature").Value})

        Assert.False(af.CreateReturnFile(Path.Combine(folder, "export.xml"), af.getListDocs()))
        Assert.StartsWith("The list of documents is empty.", af.errorMessage)
    End Sub

    <Fact>
    Public Sub LoadXMLFile_FailsOnMissingFileAndLoadsUppercaseExtension()
        Dim af As New AlleFen.AlleFen
        Assert.False(af.LoadXMLFile(Path.Combine(folder, "missing.xml")))
        Assert.Equal("The file path doesn´t exist.", af.errorMessage)
        Dim upper As String = Path.Combine(folder, "SAMPLE.XML")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.xml"), upper)
        Assert.True(af.LoadXMLFile(upper), af.errorMessage)
        Assert.Equal(2, af.NumberOfDocuments)
    End Sub

    <Theory>
    <InlineData("<applicationname>Loja</applicationname><fileversion>2</fileversion>", "File version not supported!")>
    <InlineData("<fileversion>1</fileversion>", "File not supported!")>
    <InlineData("<applicationname>Loja</applicationname><fileversion>1</fileversion><ismonthlyprocessing>true</ismonthlyprocessing><processingmonth>13</processingmonth>", _
                "Incorrect processing month format at file header.")>
    <InlineData("<applicationname>Loja</applicationname><fileversion>1</fileversion><document><sequencenumber>5</sequencenumber><nettotal>abc</nettotal></document>", _
                "Incorrect net total at sequence number: 5. Please insert a decimal value.")>
    Public Sub LoadXMLFile_RejectsBadFiles(ByVal content As String, ByVal expected As String)
        Dim file As String = Path.Combine(folder, "bad.xml")
        System.IO.File.WriteAllText(file, "<pribevan>" & content & "</pribevan>")
        Dim af As New AlleFen.AlleFen
        Assert.False(af.LoadXMLFile(file))
        Assert.Equal(expected, af.errorMessage)
    End Sub
End Class
