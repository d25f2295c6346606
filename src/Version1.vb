' Converts documents and their line rows between pribevan XML and Document objects. LoadDocuments
' walks each document element, parses its known children into a Document with DocumentRow
' children, and appends it to the shared lstDocs list, which GetDocument then indexes by position.
' WriteXML goes the other way: it builds a tree from a Collection of Document objects and saves
' it. CreateReturnFile writes a separate return file from late-bound objects. The readers and
' writers share only element names and the applicationName given to the constructor. Decimals
' survive a round trip because WriteXML uses the current culture's separator and LoadDocuments
' accepts either a dot or a comma.
Imports AlleFen.Objects
Imports System.Xml.XPath
Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.IO

''' <summary>
''' Reads and writes the version-1 pribevan layout. WriteXML stamps fileversion "1" on every export.
''' </summary>
Class Version1
Implements IVersion
    ''' <summary>
    ''' Written verbatim into the applicationname element by both WriteXML and CreateReturnFile;
    ''' LoadDocuments never sets it from a file, so it always reflects the constructor argument or a
    ''' later assignment through the property.
    ''' </summary>
    Private _applicationName As String = String.Empty
    ''' <summary>
    ''' Filled only by LoadDocuments, which appends without clearing, so loading two files on one
    ''' instance leaves both sets here in load order; GetDocument reads from it by position.
    ''' </summary>
    Public lstDocs As New List(Of Document)


    Public Property applicationName() As String _
        Implements IVersion.applicationName
        Get
            Return _applicationName
        End Get
        Set(ByVal value As String)
            _applicationName = value
        End Set
    End Property

    ''' <summary>
    ''' Goes through the property rather than the field, so anything a derived class adds to the
    ''' setter also runs at construction.
    ''' </summary>
    Public Sub New(ByVal appName As String)
        applicationName = appName
    End Sub

    ''' <summary>
    ''' Parses each document element independently and throws a plain Exception on the first value
    ''' that fails to parse; documents finished before the failure stay in lstDocs, while the
    ''' failing one and everything after it are dropped. Child elements are found by name, so their
    ''' order in the file does not matter, and an absent element leaves the Document default
    ''' untouched.
    ''' </summary>
    Public Overridable Sub LoadDocuments(ByVal xDocument As XPathDocument) _
        Implements IVersion.LoadDocuments
        Dim xNavSelf As XPathNavigator = xDocument.CreateNavigator
        ' Only document elements under the pribevan root are read. The root-level applicationname,
        ' fileversion, ismonthlyprocessing, processingmonth and processingyear that WriteXML emits
        ' are ignored here.
        Dim xNodes As XPathNodeIterator = xNavSelf.Select("/pribevan/document")
        Do While xNodes.MoveNext
            ' A fresh Document per element, so values from one document never leak into the next;
            ' it is added to lstDocs only once all of its fields and rows have parsed.
            Dim Doc As New Document
            Dim xNavDoc As XPathNavigator
            xNavDoc = xNodes.Current
            ' get sequence number
            Dim xTempNode As XPathNavigator = xNavDoc.SelectSingleNode("sequencenumber")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "sequencenumber" _
                  AndAlso Not String.IsNullOrEmpty(xTempNode.Value) Then
                    Dim iValue As Long
                    If Long.TryParse(xTempNode.Value, iValue) Then
                        Doc.sequenceNumber = iValue
                    Else
                        Throw New Exception("Incorrect sequence number. Please insert a numeric value.")
                    End If
                End If
            End If
            ' get document type
            xTempNode = xNavDoc.SelectSingleNode("documenttype")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "documenttype" Then
                    Doc.documentType = xTempNode.Value
                End If
            End If
            ' get document number
            xTempNode = xNavDoc.SelectSingleNode("docnumber")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "docnumber" _
                 AndAlso Not String.IsNullOrEmpty(xTempNode.Value) Then
                    Doc.docNumber = xTempNode.Value
                End If
            End If
            ' get client NIF
            xTempNode = xNavDoc.SelectSingleNode("clientnif")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "clientnif" _
                AndAlso Not String.IsNullOrEmpty(xTempNode.Value) Then
                    Doc.clientNIF = xTempNode.Value
                End If
            End If
            ' get document date
            xTempNode = xNavDoc.SelectSingleNode("documentdate")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "documentdate" Then
                    Dim dateValue As Date
                    If DateTime.TryParse(xTempNode.Value, dateValue) Then
                        Doc.documentDate = CDate(xTempNode.Value)
                    Else
                        Throw New Exception("Incorrect document date at sequence number: " & Doc.sequenceNumber _
                          & ". Please insert a date value.")
                    End If
                End If
            End If
            ' get expiration date
            xTempNode = xNavDoc.SelectSingleNode("expirationdate")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "expirationdate" Then
                    Dim dateValue As Date
                    If DateTime.TryParse(xTempNode.Value, dateValue) Then
                        Doc.expirationDate = CDate(xTempNode.Value)
                    Else
                        Throw New Exception("Incorrect expiration date at sequence number: " & Doc.sequenceNumber _
                          & ". Please insert a date value.")
                    End If
                End If
            End If
            ' get processing month
            xTempNode = xNavDoc.SelectSingleNode("processingmonth")
            ' Checked with Integer.TryParse, but the element's text itself is assigned, so "03"
            ' passes and is stored as "03" rather than "3"; the same holds for the processing year
            ' below.
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "processingmonth" _
                AndAlso Not String.IsNullOrEmpty(xTempNode.Value) Then
                    Dim iValue As Integer
                    If Integer.TryParse(xTempNode.Value, iValue) Then
                        Doc.processingMonth = xTempNode.Value
                    Else
                        Throw New Exception("Incorrect processing month at sequence number: " & Doc.sequenceNumber _
                         & ". Please insert a numeric value.")
                    End If
                End If
            End If
            ' get processing year
            xTempNode = xNavDoc.SelectSingleNode("processingyear")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "processingyear" _
                AndAlso Not String.IsNullOrEmpty(xTempNode.Value) Then
                    Dim iValue As Integer
                    If Integer.TryParse(xTempNode.Value, iValue) Then
                        Doc.processingYear = xTempNode.Value
                    Else
                        Throw New Exception("Incorrect processing year at sequence number: " & Doc.sequenceNumber _
                         & ". Please insert a numeric value.")
                    End If
                End If
            End If
            ' get description
            xTempNode = xNavDoc.SelectSingleNode("description")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "description" Then
                    Doc.Description = xTempNode.Value
                End If
            End If
            ' get net total
            xTempNode = xNavDoc.SelectSingleNode("nettotal")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "nettotal" Then
                    Dim decValue As Decimal
                    ' The comma is swapped for a dot and the text parsed with the invariant culture,
                    ' so "12.50" and "12,50" both read as 12.5 whatever the machine's culture. Every
                    ' decimal field in this method is read that way.
                    If Decimal.TryParse(xTempNode.Value.Replace(",", "."), NumberStyles.Number, CultureInfo.InvariantCulture, decValue) Then
                        Doc.netTotal = decValue
                    Else
                        Throw New Exception("Incorrect net total at sequence number: " & Doc.sequenceNumber _
                           & ". Please insert a decimal value.")
                    End If
                End If
            End If
            ' get tax retained value
            xTempNode = xNavDoc.SelectSingleNode("taxretainedvalue")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "taxretainedvalue" Then
                    Dim decValue As Decimal
                    ' Because the comma is swapped before parsing, a value with grouping such as
                    ' "1,234.50" becomes "1.234.50" and fails, so amounts must carry no thousands
                    ' separator.
                    If Decimal.TryParse(xTempNode.Value.Replace(",", "."), NumberStyles.Number, CultureInfo.InvariantCulture, decValue) Then
                        Doc.taxRetainedValue = decValue
                    Else
                        Throw New Exception("Incorrect tax retained value at sequence number: " & Doc.sequenceNumber _
                           & ". Please insert a decimal value.")
                    End If
                End If
            End If
            ' get vat amount
            xTempNode = xNavDoc.SelectSingleNode("taxamount")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "taxamount" Then
                    Dim decValue As Decimal
                    If Decimal.TryParse(xTempNode.Value.Replace(",", "."), NumberStyles.Number, CultureInfo.InvariantCulture, decValue) Then
                        Doc.taxAmount = decValue
                    Else
                        Throw New Exception("Incorrect tax amount at sequence number: " & Doc.sequenceNumber _
                           & ". Please insert a decimal value.")
                    End If
                End If
            End If
            ' get gross total
            xTempNode = xNavDoc.SelectSingleNode("grosstotal")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "grosstotal" Then
                    Dim decValue As Decimal
                    If Decimal.TryParse(xTempNode.Value.Replace(",", "."), NumberStyles.Number, CultureInfo.InvariantCulture, decValue) Then
                        Doc.grossTotal = decValue
                    Else
                        Throw New Exception("Incorrect gross total at sequence number: " & Doc.sequenceNumber _
                           & ". Please insert a decimal value.")
                    End If
                End If
            End If
            ' get observations
            xTempNode = xNavDoc.SelectSingleNode("observations")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "observations" Then
                    Doc.Observations = xTempNode.Value

                End If
            End If
            ' get tax retained
            xTempNode = xNavDoc.SelectSingleNode("taxretained")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "taxretained" Then
                    Dim boolValue As Boolean
                    ' Boolean.TryParse accepts "true" or "false" in any letter case, so "True"
                    ' loads, but "1", "yes" or an empty element throws; WriteXML writes these
                    ' flags in lowercase.
                    If Boolean.TryParse(xTempNode.Value, boolValue) Then
                        Doc.taxRetained = boolValue
                    Else
                        Throw New Exception("Incorrect tax retained at sequence number: " & Doc.sequenceNumber _
                           & ". Please insert a boolean value.")

                    End If
                End If
            End If
            ' get tax retained percentage
            xTempNode = xNavDoc.SelectSingleNode("taxretainedpercentage")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "taxretainedpercentage" Then
                    Dim decValue As Decimal
                    If Decimal.TryParse(xTempNode.Value.Replace(",", "."), NumberStyles.Number, CultureInfo.InvariantCulture, decValue) Then
                        Doc.taxRetainedPercentage = decValue
                    Else
                        Throw New Exception("Incorrect tax retained percentage at sequence number: " & Doc.sequenceNumber _
                           & ". Please insert a decimal value.")

                    End If
                End If
            End If
            ' get tax included
            xTempNode = xNavDoc.SelectSingleNode("taxincluded")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "taxincluded" Then
                    Dim boolValue As Boolean
                    If Boolean.TryParse(xTempNode.Value, boolValue) Then
                        Doc.taxIncluded = boolValue
                    Else
                        Throw New Exception("Incorrect tax included at sequence number: " & Doc.sequenceNumber _
                          & ". Please insert a boolean value.")
                    End If
                End If
            End If
            ' get generate mb reference
            xTempNode = xNavDoc.SelectSingleNode("genmbreference")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "genmbreference" Then
                    Dim boolValue As Boolean
                    If Boolean.TryParse(xTempNode.Value, boolValue) Then
                        Doc.genMBReference = boolValue
                    Else
                        Throw New Exception("Incorrect generate mb reference at sequence number: " & Doc.sequenceNumber _
                          & ". Please insert a boolean value.")
                    End If
                End If
            End If
            ' get tax exemption
            xTempNode = xNavDoc.SelectSingleNode("taxexemption")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "taxexemption" Then
                    ' Tax exemption, ship points and vehicle registration are plain text with no
                    ' validation; empty elements give empty strings.
                    Doc.taxExemption = xTempNode.Value
                End If
            End If
            ' get ship point 
            xTempNode = xNavDoc.SelectSingleNode("shipfrom")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "shipfrom" Then
                    Doc.shipFrom = xTempNode.Value
                End If
            End If
            ' get delivery point 
            xTempNode = xNavDoc.SelectSingleNode("shipto")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "shipto" Then
                    Doc.shipTo = xTempNode.Value

                End If
            End If
            ' get expedition date
            xTempNode = xNavDoc.SelectSingleNode("expeditiondate")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "expeditiondate" Then
                    Dim dateValue As Date
                    If DateTime.TryParse(xTempNode.Value, dateValue) Then
                        ' Expedition and delivery dates keep the parsed Date directly, while the
                        ' document and expiration dates above are parsed a second time with CDate;
                        ' both paths use the current culture.
                        Doc.expeditionDate = dateValue
                    Else
                        Throw New Exception("Incorrect expedition date at sequence number: " & Doc.sequenceNumber _
                           & ". Please insert a date value.")

                    End If
                End If
            End If
            ' get delivery date
            xTempNode = xNavDoc.SelectSingleNode("deliverydate")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "deliverydate" Then
                    Dim dateValue As Date
                    If DateTime.TryParse(xTempNode.Value, dateValue) Then
                        Doc.deliveryDate = dateValue
                    Else
                        Throw New Exception("Incorrect delivery date at sequence number: " & Doc.sequenceNumber _
                           & ". Please insert a date value.")
                    End If
                End If
            End If
            ' get expedition time
            xTempNode = xNavDoc.SelectSingleNode("expeditiontime")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "expeditiontime" Then
                    Dim dateValue As Date
                    If DateTime.TryParse(xTempNode.Value, dateValue) Then
                        ' Only the time of day is kept: "9:05:30" parses, since DateTime.TryParse
                        ' supplies today's date for a time-only string, and is stored as "09:05",
                        ' dropping the seconds. A date-only value parses too and is stored as
                        ' "00:00".
                        Doc.expeditionTime = Format(dateValue, "HH:mm")
                    Else
                        Throw New Exception("Incorrect expedition time at sequence number: " & Doc.sequenceNumber _
                           & ". Please insert a time value.")
                    End If
                End If
            End If
            ' get vehicle registration
            xTempNode = xNavDoc.SelectSingleNode("vehicleregistration")
            If Not xTempNode Is Nothing Then
                If xTempNode.LocalName = "vehicleregistration" Then
                    Doc.vehicleRegistration = xTempNode.Value
                End If
            End If
            ' Every row child is read in document order. Errors inside a row quote the owning
            ' document's sequence number, so a message does not say which row failed.
            Dim lstNodes As XPathNodeIterator = xNavDoc.Select("row")
            Do While lstNodes.MoveNext
                ' get row info
                Dim docRow As New DocumentRow
                Dim xNavRow As XPathNavigator
                xNavRow = lstNodes.Current
                xTempNode = xNavRow.SelectSingleNode("productid")
                If Not xTempNode Is Nothing Then
                    If xTempNode.LocalName = "productid" AndAlso _
                        Not String.IsNullOrEmpty(xTempNode.Value) Then
                        Dim iValue As Integer
                        ' As with the sequence number, an empty product id is skipped, but
                        ' non-numeric text throws.
                        If Integer.TryParse(xTempNode.Value, iValue) Then
                            docRow.productID = iValue
                        Else
                            Throw New Exception("Incorrect product id at sequence number: " & Doc.sequenceNumber _
                          & ". Please insert a numeric value.")
                        End If
                    End If
                End If
                xTempNode = xNavRow.SelectSingleNode("description")
                If Not xTempNode Is Nothing Then
                    If xTempNode.LocalName = "description" Then
                        ' The row description is taken as is, so an empty element gives an empty
                        ' string, which matches WriteXML always emitting this element.
                        docRow.Description = xTempNode.Value
                    End If
                End If
                xTempNode = xNavRow.SelectSingleNode("unitprice")
                If Not xTempNode Is Nothing Then
                    If xTempNode.LocalName = "unitprice" Then
                        Dim decValue As Decimal
                        If Decimal.TryParse(xTempNode.Value.Replace(",", "."), NumberStyles.Number, CultureInfo.InvariantCulture, decValue) Then
                            docRow.unitPrice = decValue
                        Else
                            Throw New Exception("Incorrect unit price at sequence number: " & Doc.sequenceNumber _
                          & ". Please insert a decimal value.")
                        End If
                    End If
                End If
                xTempNode = xNavRow.SelectSingleNode("tax")
                If Not xTempNode Is Nothing Then
                    If xTempNode.LocalName = "tax" Then
                        Dim decValue As Decimal
                        If Decimal.TryParse(xTempNode.Value.Replace(",", "."), NumberStyles.Number, CultureInfo.InvariantCulture, decValue) Then
                            docRow.Tax = decValue
                        Else
                            Throw New Exception("Incorrect tax at sequence number: " & Doc.sequenceNumber _
                         & ". Please insert a decimal value.")

                        End If
                    End If
                End If

                xTempNode = xNavRow.SelectSingleNode("quantity")
                If Not xTempNode Is Nothing Then
                    If xTempNode.LocalName = "quantity" Then
                        Dim decValue As Decimal
                        If Decimal.TryParse(xTempNode.Value.Replace(",", "."), NumberStyles.Number, CultureInfo.InvariantCulture, decValue) Then
                            docRow.Quantity = decValue
                        Else
                            Throw New Exception("Incorrect quantity at sequence number: " & Doc.sequenceNumber _
                          & ". Please insert a decimal value.")
                        End If
                    End If
                End If
                xTempNode = xNavRow.SelectSingleNode("discount")
                If Not xTempNode Is Nothing Then
                    If xTempNode.LocalName = "discount" Then
                        Dim decValue As Decimal
                        If Decimal.TryParse(xTempNode.Value.Replace(",", "."), NumberStyles.Number, CultureInfo.InvariantCulture, decValue) Then
                            docRow.Discount = decValue
                        Else
                            Throw New Exception("Incorrect discount at sequence number: " & Doc.sequenceNumber _
                          & ". Please insert a decimal value.")
                        End If
                    End If
                End If
                xTempNode = xNavRow.SelectSingleNode("linenettotal")
                If Not xTempNode Is Nothing Then
                    If xTempNode.LocalName = "linenettotal" Then
                        Dim decValue As Decimal
                        If Decimal.TryParse(xTempNode.Value.Replace(",", "."), NumberStyles.Number, CultureInfo.InvariantCulture, decValue) Then
                            docRow.lineNetTotal = decValue
                        Else
                            Throw New Exception("Incorrect line net total at sequence number: " & Doc.sequenceNumber _
                          & ". Please insert a decimal value.")
                        End If
                    End If
                End If
                ' A row is added only after all of its fields parse; a throw part-way through
                ' discards both the row and its whole document.
                Doc.docRows.Add(docRow)
            Loop
            ' end row info
            lstDocs.Add(Doc)
        Loop
    End Sub

    ''' <summary>
    ''' The argument is a zero-based position in lstDocs, not the docnumber element: 0 returns the
    ''' first document loaded. A position outside the list throws ArgumentOutOfRangeException from
    ''' the List indexer. The result is typed Object to satisfy IVersion.
    ''' </summary>
    Public Overridable Function GetDocument(ByVal docNumber As Integer) As Object _
      Implements IVersion.GetDocument
        Return lstDocs.Item(docNumber)
    End Function

    ''' <summary>
    ''' Overridable, so a derived layout can supply its own checks; this one returns True for any
    ''' argument, including Nothing.
    ''' </summary>
    Public Overridable Function ValidateDoc(ByVal docObj As Object) As Boolean _
      Implements IVersion.ValidateDoc
        Return True
    End Function

    ''' <summary>
    ''' Builds the whole tree in memory and saves it once at the end, so nothing is written if a
    ''' conversion throws part-way. Per document, sequencenumber, documenttype, the money totals,
    ''' the flags and the tax retained percentage are always written. The optional text and date
    ''' elements are omitted when unset, so LoadDocuments leaves those fields at their defaults on
    ''' reload.
    ''' </summary>
    Public Sub WriteXML(ByVal filePath As String, ByVal isProcessing As Boolean, _
        ByVal ProcessingMonth As Integer, ByVal ProcessingYear As Integer, _
        ByVal lstDocuments As Collection) _
        Implements IVersion.WriteXML
        Dim doc As Document
        ' Create an instance of the XmlDocument class.
        Dim xmlDoc As New XmlDocument()

        'write root element
        Dim xmlRoot As XmlElement = xmlDoc.CreateElement("pribevan")
        ' A single pribevan root holds the header elements and then every document element in
        ' collection order, which is the /pribevan/document path LoadDocuments selects.
        xmlDoc.AppendChild(xmlRoot)
        'write application name
        Dim xmlC As XmlElement = xmlDoc.CreateElement("applicationname")
        xmlRoot.AppendChild(xmlC)
        Dim elemText As XmlText = xmlDoc.CreateTextNode(_applicationName)
        xmlC.AppendChild(elemText)
        'write file version
        xmlC = xmlDoc.CreateElement("fileversion")
        xmlRoot.AppendChild(xmlC)
        elemText = xmlDoc.CreateTextNode("1")
        xmlC.AppendChild(elemText)
        ' write processing
        xmlC = xmlDoc.CreateElement("ismonthlyprocessing")
        xmlRoot.AppendChild(xmlC)
        ' The Boolean is converted to "True" or "False" and lowercased, giving "true" or "false".
        elemText = xmlDoc.CreateTextNode(LCase(isProcessing))
        xmlC.AppendChild(elemText)
        ' The root-level month and year appear only when isProcessing is True; otherwise the
        ' ProcessingMonth and ProcessingYear arguments are ignored. Integers are written through
        ' implicit string conversion, so 3 becomes "3".
        If isProcessing Then
            xmlC = xmlDoc.CreateElement("processingmonth")
            xmlRoot.AppendChild(xmlC)
            elemText = xmlDoc.CreateTextNode(ProcessingMonth)
            xmlC.AppendChild(elemText)
            xmlC = xmlDoc.CreateElement("processingyear")
            xmlRoot.AppendChild(xmlC)
            elemText = xmlDoc.CreateTextNode(ProcessingYear)
            xmlC.AppendChild(elemText)
        End If
        Dim xmlP As XmlElement
        Dim xmlF As XmlElement
        Dim docRow As DocumentRow
        ' Each collection item is converted to Document by the loop variable's type; an item of
        ' another type throws InvalidCastException before any file is written.
        For Each doc In lstDocuments
            'write Document
            xmlC = xmlDoc.CreateElement("document")
            xmlRoot.AppendChild(xmlC)
            With doc
                ' create sequence number
                xmlP = xmlDoc.CreateElement("sequencenumber")
                xmlC.AppendChild(xmlP)
                ' Written even when unset, so a Document whose sequence number was never assigned
                ' still gets an element holding its default value.
                elemText = xmlDoc.CreateTextNode(.sequenceNumber)
                xmlP.AppendChild(elemText)
                ' create type
                xmlP = xmlDoc.CreateElement("documenttype")
                xmlC.AppendChild(xmlP)
                elemText = xmlDoc.CreateTextNode(.documentType)
                xmlP.AppendChild(elemText)
                ' create doc number
                If Not String.IsNullOrEmpty(.docNumber) Then
                    xmlP = xmlDoc.CreateElement("docnumber")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(.docNumber)
                    xmlP.AppendChild(elemText)
                End If
                ' create clientNIF
                If Not String.IsNullOrEmpty(.clientNIF) Then
                    xmlP = xmlDoc.CreateElement("clientnif")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(.clientNIF)
                    xmlP.AppendChild(elemText)
                End If
                ' create document date
                If .documentDate > Date.MinValue Then
                    xmlP = xmlDoc.CreateElement("documentdate")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(Format(.documentDate, "yyyy-MM-dd"))
                    xmlP.AppendChild(elemText)
                End If
                ' create expiration date
                If .expirationDate > Date.MinValue Then
                    xmlP = xmlDoc.CreateElement("expirationdate")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(Format(.expirationDate, "yyyy-MM-dd"))
                    xmlP.AppendChild(elemText)
                End If
                ' create processing month
                If Not String.IsNullOrEmpty(.processingMonth) And isProcessing Then
                    xmlP = xmlDoc.CreateElement("processingmonth")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(.processingMonth)
                    xmlP.AppendChild(elemText)
                End If
                ' create processing year
                If Not String.IsNullOrEmpty(.processingYear) And isProcessing Then
                    xmlP = xmlDoc.CreateElement("processingyear")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(.processingYear)
                    xmlP.AppendChild(elemText)
                End If
                ' create description
                If Not String.IsNullOrEmpty(.Description) Then
                    xmlP = xmlDoc.CreateElement("description")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(.Description)
                    xmlP.AppendChild(elemText)
                End If
                ' create net total
                xmlP = xmlDoc.CreateElement("nettotal")
                xmlC.AppendChild(xmlP)
                ' Unlike the other totals, netTotal goes out through implicit string conversion
                ' without "##0.00", so 10.125 keeps three places and uses the current culture's
                ' decimal separator.
                elemText = xmlDoc.CreateTextNode(.netTotal)
                xmlP.AppendChild(elemText)
                ' create tax retained value
                xmlP = xmlDoc.CreateElement("taxretainedvalue")
                xmlC.AppendChild(xmlP)
                ' "##0.00" rounds to two places without grouping, so 1234.567 becomes "1234.57",
                ' using the current culture's decimal separator. LoadDocuments accepts a dot or a
                ' comma in any culture.
                elemText = xmlDoc.CreateTextNode(Format(.taxRetainedValue, "##0.00"))
                xmlP.AppendChild(elemText)
                ' create tax amount
                xmlP = xmlDoc.CreateElement("taxamount")
                xmlC.AppendChild(xmlP)
                elemText = xmlDoc.CreateTextNode(Format(.taxAmount, "##0.00"))
                xmlP.AppendChild(elemText)
                ' create gross total
                xmlP = xmlDoc.CreateElement("grosstotal")
                xmlC.AppendChild(xmlP)
                elemText = xmlDoc.CreateTextNode(Format(.grossTotal, "##0.00"))
                xmlP.AppendChild(elemText)
                ' write observations
                If Not String.IsNullOrEmpty(.Observations) Then
                    xmlP = xmlDoc.CreateElement("observations")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(.Observations)
                    xmlP.AppendChild(elemText)
                End If
                ' tax retained
                xmlP = xmlDoc.CreateElement("taxretained")
                xmlC.AppendChild(xmlP)
                ' ToString gives "True" or "False"; lowercasing produces "true" or "false", which
                ' LoadDocuments' Boolean.TryParse reads back.
                elemText = xmlDoc.CreateTextNode(LCase(.taxRetained.ToString))
                xmlP.AppendChild(elemText)
                ' tax retained percentage
                xmlP = xmlDoc.CreateElement("taxretainedpercentage")
                xmlC.AppendChild(xmlP)
                ' The percentage is rounded to two places like the amounts, so 23.456 is written
                ' as "23.46" and reloads as 23.46, not the original value.
                elemText = xmlDoc.CreateTextNode(Format(.taxRetainedPercentage, "##0.00"))
                xmlP.AppendChild(elemText)
                ' tax included
                xmlP = xmlDoc.CreateElement("taxincluded")
                xmlC.AppendChild(xmlP)
                elemText = xmlDoc.CreateTextNode(LCase(.taxIncluded.ToString))
                xmlP.AppendChild(elemText)
                ' generate mb reference
                xmlP = xmlDoc.CreateElement("genmbreference")
                xmlC.AppendChild(xmlP)
                elemText = xmlDoc.CreateTextNode(LCase(.genMBReference.ToString))
                xmlP.AppendChild(elemText)
                ' tax exemption
                If Not String.IsNullOrEmpty(.taxExemption) Then
                    xmlP = xmlDoc.CreateElement("taxexemption")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(.taxExemption)
                    xmlP.AppendChild(elemText)
                End If
                ' create shipping point
                If Not String.IsNullOrEmpty(.shipFrom) Then
                    xmlP = xmlDoc.CreateElement("shipfrom")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(.shipFrom)
                    xmlP.AppendChild(elemText)
                End If
                ' create delivery point
                If Not String.IsNullOrEmpty(.shipTo) Then
                    xmlP = xmlDoc.CreateElement("shipto")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(.shipTo)
                    xmlP.AppendChild(elemText)
                End If
                ' create expedition date
                If .expeditionDate > Date.MinValue Then
                    xmlP = xmlDoc.CreateElement("expeditiondate")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(Format(.expeditionDate, "yyyy-MM-dd"))
                    xmlP.AppendChild(elemText)
                End If
                ' create delivery date
                If .deliveryDate > Date.MinValue Then
                    xmlP = xmlDoc.CreateElement("deliverydate")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(Format(.deliveryDate, "yyyy-MM-dd"))
                    xmlP.AppendChild(elemText)
                End If
                ' create expedition time
                If IsDate(.expeditionTime) Then
                    xmlP = xmlDoc.CreateElement("expeditiontime")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(Format(CDate(.expeditionTime), "HH:mm"))
                    xmlP.AppendChild(elemText)
                End If
                ' create vehicle registration
                If Not String.IsNullOrEmpty(.vehicleRegistration) Then
                    xmlP = xmlDoc.CreateElement("vehicleregistration")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(.vehicleRegistration)
                    xmlP.AppendChild(elemText)
                End If
                ' write row info
                For Each docRow In .docRows
                    xmlP = xmlDoc.CreateElement("row")
                    xmlC.AppendChild(xmlP)
                    'write productid
                    xmlF = xmlDoc.CreateElement("productid")
                    xmlP.AppendChild(xmlF)
                    ' Product id and unit price go out through implicit conversion with no fixed
                    ' places, while tax, quantity, discount and line total are rounded to two: a
                    ' quantity of 1.5 becomes "1.50" and a discount of 0 becomes "0.00".
                    elemText = xmlDoc.CreateTextNode(docRow.productID)
                    xmlF.AppendChild(elemText)
                    'write description
                    xmlF = xmlDoc.CreateElement("description")
                    xmlP.AppendChild(xmlF)
                    ' The row description is always written, even when empty, unlike the
                    ' document-level description above.
                    elemText = xmlDoc.CreateTextNode(docRow.Description)
                    xmlF.AppendChild(elemText)
                    'write unit price
                    xmlF = xmlDoc.CreateElement("unitprice")
                    xmlP.AppendChild(xmlF)
                    elemText = xmlDoc.CreateTextNode(docRow.unitPrice)
                    xmlF.AppendChild(elemText)
                    'write tax 
                    xmlF = xmlDoc.CreateElement("tax")
                    xmlP.AppendChild(xmlF)
                    elemText = xmlDoc.CreateTextNode(Format(docRow.Tax, "##0.00"))
                    xmlF.AppendChild(elemText)
                    'write quantity
                    xmlF = xmlDoc.CreateElement("quantity")
                    xmlP.AppendChild(xmlF)
                    elemText = xmlDoc.CreateTextNode(Format(docRow.Quantity, "##0.00"))
                    xmlF.AppendChild(elemText)
                    'write discount
                    xmlF = xmlDoc.CreateElement("discount")
                    xmlP.AppendChild(xmlF)
                    elemText = xmlDoc.CreateTextNode(Format(docRow.Discount, "##0.00"))
                    xmlF.AppendChild(elemText)
                    'write line net total
                    xmlF = xmlDoc.CreateElement("linenettotal")
                    xmlP.AppendChild(xmlF)
                    elemText = xmlDoc.CreateTextNode(Format(docRow.lineNetTotal, "##0.00"))
                    xmlF.AppendChild(elemText)
                Next
            End With
        Next
        ' A path without an extension is treated as a name prefix. Today's midnight as an OLE
        ' Automation day number, an underscore and the current time as HHmmss are appended
        ' directly with ".xml". So "C:\out\export" becomes "C:\out\export" followed by the day
        ' count, "_", six time digits and ".xml", with no separator before the day count. A path
        ' with an extension is saved as given, overwriting any existing file.
        If String.IsNullOrEmpty(Path.GetExtension(filePath)) Then
            xmlDoc.Save(filePath & New Date(Now.Year, Now.Month, Now.Day).ToOADate _
               & "_" & Format(Now, "HHmmss") & ".xml")
        Else
            xmlDoc.Save(filePath)
        End If
    End Sub

    ''' <summary>
    ''' Writes a return file beside filePath rather than at it, holding one document element for
    ''' each item whose NDoc is non-empty. The items are read late-bound through NDoc, Serie,
    ''' NumDocumento and Assinatura, so an item lacking one of these members throws
    ''' MissingMemberException at run time.
    ''' </summary>
    Public Sub CreateReturnFile(ByVal filePath As String, ByVal lstDocuments As Collection) _
        Implements IVersion.CreateReturnFile
        ' Create an instance of the XmlDocument class.
        Dim xmlDoc As New XmlDocument()
        ' write root element
        Dim xmlRoot As XmlElement = xmlDoc.CreateElement("pribevan")
        xmlDoc.AppendChild(xmlRoot)
        ' create file type
        Dim xmlC As XmlElement = xmlDoc.CreateElement("filetype")
        xmlRoot.AppendChild(xmlC)
        ' The filetype element marks this as a return file. There is no fileversion element here,
        ' unlike WriteXML.
        Dim elemText As XmlText = xmlDoc.CreateTextNode("Return")
        xmlC.AppendChild(elemText)
        'write application name
        xmlC = xmlDoc.CreateElement("applicationname")
        xmlRoot.AppendChild(xmlC)
        elemText = xmlDoc.CreateTextNode(_applicationName)
        xmlC.AppendChild(elemText)
        Dim xmlP As XmlElement
        For Each objDoc In lstDocuments
            ' Len returns 0 for both Nothing and an empty string, so items with either are skipped
            ' without writing a document element.
            If Len(objDoc.NDoc) > 0 Then
                With objDoc
                    'write Document
                    xmlC = xmlDoc.CreateElement("document")
                    xmlRoot.AppendChild(xmlC)
                    'write document type
                    xmlP = xmlDoc.CreateElement("documenttype")
                    xmlC.AppendChild(xmlP)
                    ' Eight single-letter Serie values each map to a two-letter document type, for
                    ' example "F" to "FT" and "O" to "OR". Any other value matches no case and
                    ' leaves documenttype as an empty element.
                    Select Case .Serie
                        Case "F"
                            elemText = xmlDoc.CreateTextNode("FT")
                            xmlP.AppendChild(elemText)
                        Case "D"
                            elemText = xmlDoc.CreateTextNode("ND")
                            xmlP.AppendChild(elemText)
                        Case "C"
                            elemText = xmlDoc.CreateTextNode("NC")
                            xmlP.AppendChild(elemText)
                        Case "V"
                            elemText = xmlDoc.CreateTextNode("VD")
                            xmlP.AppendChild(elemText)
                        Case "T"
                            elemText = xmlDoc.CreateTextNode("TL")
                            xmlP.AppendChild(elemText)
                        Case "G"
                            elemText = xmlDoc.CreateTextNode("GT")
                            xmlP.AppendChild(elemText)
                        Case "P"
                            elemText = xmlDoc.CreateTextNode("FP")
                            xmlP.AppendChild(elemText)
                        Case "O"
                            elemText = xmlDoc.CreateTextNode("OR")
                            xmlP.AppendChild(elemText)
                    End Select
                    'write doc number
                    xmlP = xmlDoc.CreateElement("docnumber")
                    xmlC.AppendChild(xmlP)
                    ' NDoc goes into docnumber and NumDocumento into pribevandoc; both are
                    ' converted to text implicitly, since the items are late-bound.
                    elemText = xmlDoc.CreateTextNode(.NDoc)
                    xmlP.AppendChild(elemText)
                    'write document number
                    xmlP = xmlDoc.CreateElement("pribevandoc")
                    xmlC.AppendChild(xmlP)
                    elemText = xmlDoc.CreateTextNode(.NumDocumento)
                    xmlP.AppendChild(elemText)
                    'write signature
                    xmlP = xmlDoc.CreateElement("signature")
                    xmlC.AppendChild(xmlP)
                    ' A CDATA section keeps the signature text as written, so characters such as
                    ' "<" or "&" in it are not escaped into entities.
                    Dim xmlCData As XmlCDataSection = xmlDoc.CreateCDataSection(.Assinatura)
                    xmlP.AppendChild(xmlCData)
                End With
            End If
        Next
        ' create the file name
        Dim FileFolder As String = String.Empty
        Dim FileName As String = String.Empty
        Dim FileExt As String = String.Empty
        ' The output name is the input name with "_return" before its extension: "C:\out\docs.xml"
        ' gives "C:\out\docs_return.xml", and "docs.xml" gives "docs_return.xml" in the working
        ' folder.
        FileFolder = Path.GetDirectoryName(filePath)
        ' For a bare file name, GetDirectoryName returns an empty string, which is left empty so
        ' the file goes to the working folder.
        If FileFolder <> "" AndAlso Not FileFolder.EndsWith("\") Then FileFolder &= "\"
        FileName = Path.GetFileNameWithoutExtension(filePath) & "_return"
        FileExt = Path.GetExtension(filePath)
        ' Saves the file in one step, replacing any existing file of the same name. A filePath
        ' without an extension produces a return file without one as well.
        xmlDoc.Save(FileFolder & FileName & FileExt)
    End Sub


End Class
