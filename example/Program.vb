''' <summary>
''' A caller of the library: Example.exe input.xml outputPath loads an export file, prints its
''' documents, writes them to outputPath and writes the return file for them beside it.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.WriteLine("Usage: Example.exe <input.xml> <output path>")
            Return 2
        End If
        Dim af As New AlleFen.AlleFen
        If Not af.LoadXMLFile(args(0)) Then Return Failed(af)
        Console.WriteLine("{0}, version {1}, processing {2} ({3}/{4}), {5} documents", af.applicationName, _
            af.fileVersion, af.isProcessing, af.ProcessingMonth, af.ProcessingYear, af.NumberOfDocuments)
        Dim documents = af.getListDocs()
        Dim items = af.getListDocs()
        For i As Integer = 0 To af.NumberOfDocuments - 1
            Dim doc As AlleFen.Objects.Document = af.GetDocument(i)
            Console.WriteLine("{0} {1}: net {2} tax {3} gross {4}", doc.docNumber, doc.documentType, _
                doc.netTotal, doc.taxAmount, doc.grossTotal)
            For r As Integer = 0 To doc.NumberOfRows - 1
                Dim row As AlleFen.Objects.DocumentRow = doc.GetRow(r)
                Console.WriteLine("  {0} {1}: {2} x {3} = {4}", row.productID, row.Description, _
                    row.Quantity, row.unitPrice, row.lineNetTotal)
            Next
            documents.Add(doc)
            ' The billing program answers each site document with its own series, number and signature.
            Dim serie As String = If(doc.documentType = "NC", "C", "F")
            items.Add(New With {.NDoc = doc.docNumber, .Serie = serie, .NumDocumento = serie & " 2026/" & (i + 1), _
                .Assinatura = "example"})
        Next
        If Not af.WriteToXMLFile(args(1), documents) Then Return Failed(af)
        Console.WriteLine("Export written to {0}", args(1))
        If Not af.CreateReturnFile(args(1), items) Then Return Failed(af)
        Console.WriteLine("Return file written beside it")
        Return 0
    End Function

    Function Failed(ByVal af As AlleFen.AlleFen) As Integer
        Console.WriteLine(af.errorMessage)
        Return 1
    End Function
End Module
