' Reads and writes XML document files for a COM-visible library. Header values live in this
' class's properties, and the per-document work goes to a handler chosen by the numeric file
' version, of which only 1 is accepted. Loading checks the path, reads the header fields under the
' pribevan root through XPath, then passes the parsed document to the handler and keeps its
' document count. Writing checks the properties the caller set and the documents collection, then
' builds a fresh handler to produce the file. Each public Boolean method returns False and stores
' the exception message in errorMessage instead of throwing.
Option Explicit On
Option Strict Off
Option Compare Binary
Imports System.Xml.XPath
Imports System.IO

' <summary>
' Main class of the library. Load and write AlleFen documents.
' </summary>
<ComClass("af614e32-1966-4fe7-a636-27f5bbe860c4", "d3c58ae1-4f1f-42f4-bea5-9664ad86940f", "8cc7ddab-b86e-4330-9c73-3127d1030b15")>  _
Public Class AlleFen

    ''' <summary>
    ''' These three identifiers repeat the ComClass attribute values; COM clients registered against
    ''' them stop finding the class if they change.
    ''' </summary>
    Public Const ClassId As String = "af614e32-1966-4fe7-a636-27f5bbe860c4"
    Public Const InterfaceId As String = "d3c58ae1-4f1f-42f4-bea5-9664ad86940f"
    Public Const EventsId As String = "8cc7ddab-b86e-4330-9c73-3127d1030b15"

#Region "Properties"
    'XML File Path to load file
    Dim _filePath As String = String.Empty
    ''' <summary>
    ''' Set by LoadXMLFile only after the path passes its checks, and read by GetFileHeader to open
    ''' the file.
    ''' </summary>
    Private Property fPath() As String
        Get
            Return _filePath
        End Get
        Set(ByVal value As String)
            _filePath = value
        End Set
    End Property
    Dim _applicationName As String = String.Empty
    Public Property applicationName() As String
        Get
            Return _applicationName
        End Get
        Set(ByVal value As String)
            _applicationName = value
        End Set
    End Property
    ''' <summary>
    ''' Chooses the handler in every load and write; any value other than 1 ends the call with "File
    ''' version not supported!".
    ''' </summary>
    Dim _fileVersion As Integer = 0
    Public Property fileVersion() As Integer
        Get
            Return _fileVersion
        End Get
        Set(ByVal value As Integer)
            _fileVersion = value
        End Set
    End Property
    ''' <summary>
    ''' When True, the load requires a valid processing month and year in the header, and
    ''' WriteToXMLFile checks the month and year before writing.
    ''' </summary>
    Dim _isProcessing As Boolean = False
    Public Property isProcessing() As Boolean
        Get
            Return _isProcessing
        End Get
        Set(ByVal value As Boolean)
            _isProcessing = value
        End Set
    End Property
    Dim _ProcessingMonth As Integer = 0
    Public Property ProcessingMonth() As Integer
        Get
            Return _ProcessingMonth
        End Get
        Set(ByVal value As Integer)
            _ProcessingMonth = value
        End Set
    End Property
    Dim _ProcessingYear As Integer = 0
    Public Property ProcessingYear() As Integer
        Get
            Return _ProcessingYear
        End Get
        Set(ByVal value As Integer)
            _ProcessingYear = value
        End Set
    End Property
    Dim _docsNumber As Integer = 0
    Public ReadOnly Property NumberOfDocuments() As Integer
        Get
            Return _docsNumber
        End Get
    End Property
    ''' <summary>
    ''' Cleared at the start of each public load, write or return-file call, so it only ever
    ''' describes the latest failure.
    ''' </summary>
    Dim _errorMessage As String = String.Empty
    Public ReadOnly Property errorMessage() As String
        Get
            Return _errorMessage
        End Get
    End Property

#End Region 'Properties

    ''' <summary>
    ''' Parsed by GetFileHeader and then handed to the handler's LoadDocuments, so the header and
    ''' the documents come from a single read of the file.
    ''' </summary>
    Dim document As XPathDocument
    ''' <summary>
    ''' Untyped, so with Option Strict Off its members such as LoadDocuments, lstDocs, GetDocument
    ''' and WriteXML are resolved only at run time. It is replaced by every load, write and
    ''' return-file call.
    ''' </summary>
    Dim myVersion
    ''' <summary>
    ''' Load the header and documents of AlleFen file
    ''' </summary>
    ''' <param name="filePath">File path</param>
    ''' <returns>False if there is an error</returns>
    Public Function LoadXMLFile(ByVal filePath As String) As Boolean
        ' The result is set to True first, and only the Catch block turns it to False, so any
        ' exception thrown below counts as failure.
        LoadXMLFile = True
        _errorMessage = String.Empty
        ' The header properties are not reset here. Values from an earlier load, or set by the
        ' caller, stay unless GetFileHeader overwrites them.
        _docsNumber = 0
        Try
            ' A missing file, an empty path, or an extension other than ".xml" (in any letter
            ' case) ends the load with False and the reason in errorMessage.
            If Not File.Exists(filePath) Then Throw New Exception("The file path doesn´t exist.")
            If Not String.IsNullOrEmpty(filePath) Then
                ' The extension is lowercased before the comparison, so "a.XML" passes and "a.txt"
                ' fails.
                If File.Exists(filePath) And LCase(Path.GetExtension(filePath)) = ".xml" Then
                    fPath = filePath
                    'Get Header Data
                    GetFileHeader()
                    'Load Documents
                    If Not String.IsNullOrEmpty(Me.applicationName) And Not String.IsNullOrEmpty(Me.fileVersion) Then
                        ' The header has to be read before this point because the handler type
                        ' depends on the fileVersion it sets.
                        Select Case Me.fileVersion
                            Case 1
                                myVersion = New Version1(Me.applicationName)
                            Case Else
                                Throw New Exception("File version not supported!")
                        End Select
                        myVersion.LoadDocuments(document)
                        ' Counted right after loading so that NumberOfDocuments matches the
                        ' positions GetDocument accepts.
                        _docsNumber = myVersion.lstDocs.count
                    Else
                        Throw New Exception("File not supported!")
                    End If
                Else
                    Throw New Exception("File not supported!")
                End If
            End If
        Catch ex As Exception
            ' Errors from XPath parsing, CInt or CBool in GetFileHeader, and from the handler,
            ' also end up here.
            _errorMessage = ex.Message
            LoadXMLFile = False
        End Try
    End Function

    ''' <summary>
    ''' Load F.A.C.T.A.V.E. XML File header (meta data)
    ''' </summary>
    Private Sub GetFileHeader()
        ' Parses the whole file once and keeps it in the document field for LoadXMLFile to pass
        ' on.
        document = New XPathDocument(fPath)
        Dim nav As XPathNavigator = document.CreateNavigator()
        'Get Application Name
        Dim iterator As XPathNodeIterator = nav.Select("/pribevan/applicationname")
        ' Only the first match is read, and the node name is checked before its value is used.
        iterator.MoveNext()
        If iterator.Current.LocalName = "applicationname" Then
            Me.applicationName = iterator.Current.Value
        End If
        'Get File Version
        iterator = nav.Select("/pribevan/fileversion")
        iterator.MoveNext()
        If iterator.Current.LocalName = "fileversion" Then
            ' CInt throws on text that is not a number, which makes LoadXMLFile return False.
            Me.fileVersion = CInt(iterator.Current.Value)
        End If
        'Get Processing Status - True or False
        iterator = nav.Select("/pribevan/ismonthlyprocessing")
        iterator.MoveNext()
        If iterator.Current.LocalName = "ismonthlyprocessing" Then
            ' CBool accepts text such as "True" or "false"; any other text throws.
            Me.isProcessing = CBool(iterator.Current.Value)
        End If
        'If processing file: check for data entry errors
        If Me.isProcessing Then
            'Get Processing Month - 1 ~ 12
            Dim txtValue As String
            iterator = nav.Select("/pribevan/processingmonth")
            iterator.MoveNext()
            If iterator.Current.LocalName = "processingmonth" Then
                txtValue = iterator.Current.Value
                Dim myInteger As Integer
                If Integer.TryParse(txtValue, myInteger) Then
                    Me.ProcessingMonth = myInteger
                Else
                    Throw New Exception("Incorrect processing month format at file header.")
                End If
            End If
            ' This range test runs after the parse block whether or not the tag matched. A month
            ' still at 0 therefore fails, and so do 13 and 0.
            If Me.ProcessingMonth < 1 Or Me.ProcessingMonth > 12 Then
                Throw New Exception("Incorrect processing month format at file header.")
            End If
            'Get Processing Year - 4 digits
            iterator = nav.Select("/pribevan/processingyear")
            iterator.MoveNext()
            If iterator.Current.LocalName = "processingyear" Then
                txtValue = iterator.Current.Value
                Dim myInteger As Integer
                If Integer.TryParse(txtValue, myInteger) Then
                    Me.ProcessingYear = myInteger
                Else
                    Throw New Exception("Incorrect processing year format at file header.")
                End If
            End If
            ' The year is checked by its number of characters: 1234 gives "1234", length 4, and
            ' passes; 123 gives length 3 and fails.
            If Len(Me.ProcessingYear.ToString) <> 4 Then
                Throw New Exception("Incorrect processing year format at file header.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Get data for a single F.A.C.T.A.V.E. Document
    ''' </summary>
    ''' <param name="docNumber">A position from 0 to NumberOfDocuments - 1</param>
    ''' <returns>A collection of data for the selected document</returns>
    Public Function GetDocument(ByVal docNumber As Integer)
        ' Goes to the handler left by the latest load, write or return-file call. If none of them
        ' has reached handler creation, myVersion is Nothing and this call throws.
        Return myVersion.GetDocument(docNumber)
    End Function

    ''' <summary>
    ''' Return a new empty collection for a list of F.A.C.T.A.V.E. Documents.
    ''' </summary>
    ''' <returns>An empty collection</returns>
    Public Function getListDocs()
        ' A Microsoft.VisualBasic Collection implements ICollection, so callers can fill it and
        ' pass it as the documents argument of WriteToXMLFile or CreateReturnFile.
        Return New Collection
    End Function

    ''' <summary>
    ''' Write a F.A.C.T.A.V.E. XML file with the list of documents given
    ''' </summary>
    ''' <param name="filePath">The full file path of the XML file</param>
    ''' <param name="documents">The documents collection</param>
    ''' <returns>False in case of error</returns>
    Public Function WriteToXMLFile(ByVal filePath As String, ByVal documents As System.Collections.ICollection) As Boolean
        WriteToXMLFile = True
        _errorMessage = String.Empty
        Try
            If String.IsNullOrEmpty(filePath) Then
                Throw New Exception("The file path is mandatory.")
            Else
                ' A path without an extension is taken as a folder: "C:\out" becomes "C:\out\" and
                ' that folder must exist. "C:\out\a.xml" only requires "C:\out" to exist. The
                ' changed path is what reaches WriteXML.
                If String.IsNullOrEmpty(Path.GetExtension(filePath)) Then
                    If Not filePath.EndsWith("\") Then filePath &= "\"
                    If Not Directory.Exists(filePath) Then
                        Throw New Exception("The file path doesn´t exist.")
                    End If
                Else
                    If Not Directory.Exists(Path.GetDirectoryName(filePath)) Then
                        Throw New Exception("The file path doesn´t exist.")
                    End If
                End If
            End If

            ' The checks below use the properties the caller set, or those left by the last
            ' LoadXMLFile, because nothing here reads them from a file.
            If String.IsNullOrEmpty(_applicationName) Then Throw New Exception("The application name is mandatory.")
            If _fileVersion < 1 Then Throw New Exception("XML file version not supported.")
            If _isProcessing Then

                ' This uses the same rules as GetFileHeader's header checks, so a month of 0 or a
                ' three-digit year is rejected before any writing.
                If _ProcessingMonth < 1 Or _ProcessingMonth > 12 Then
                    Throw New Exception("Insert a processing month between 1 and 12.")
                ElseIf Len(_ProcessingYear.ToString) <> 4 Then
                    Throw New Exception("Incorrect processing year value.")
                End If

            End If

            ' A Nothing collection throws here as well, and the Catch block turns that into False.
            If documents.Count = 0 Then Throw New Exception("The list of documents is empty. You need to insert at least one document.")

            Select Case _fileVersion
                Case 1
                    ' A new handler replaces any loaded one, so GetDocument calls made after this
                    ' go to this instance.
                    myVersion = New Version1(_applicationName)
                Case Else
                    Throw New Exception("File version not supported!")
            End Select
            myVersion.WriteXML(filePath, _isProcessing, _ProcessingMonth, _ProcessingYear, documents)
        Catch ex As Exception
            _errorMessage = ex.Message
            WriteToXMLFile = False
        End Try
    End Function

    ''' <summary>
    ''' Create a return file for the site with the list of documents given
    ''' </summary>
    ''' <param name="filePath">The full file path of the XML file</param>
    ''' <param name="documents">The documents collection</param>
    ''' <returns>False in case of error</returns>
    Public Function CreateReturnFile(ByVal filePath As String, ByVal documents As System.Collections.ICollection) As Boolean
        CreateReturnFile = True
        _errorMessage = String.Empty
        Try
            If String.IsNullOrEmpty(filePath) Then
                Throw New Exception("The file path is mandatory.")
            Else
                If String.IsNullOrEmpty(Path.GetExtension(filePath)) Then
                    If Not filePath.EndsWith("\") Then filePath &= "\"
                    If Not Directory.Exists(filePath) Then
                        Throw New Exception("The file path doesn´t exist.")
                    End If
                Else
                    If Not Directory.Exists(Path.GetDirectoryName(filePath)) Then
                        Throw New Exception("The file path doesn´t exist.")
                    End If
                End If
            End If

            ' Unlike WriteToXMLFile, this method neither checks nor passes the processing month
            ' and year, so isProcessing does not affect it.
            If String.IsNullOrEmpty(_applicationName) Then Throw New Exception("The application name is mandatory.")
            If _fileVersion < 1 Then Throw New Exception("XML file version not supported.")
            If documents.Count = 0 Then Throw New Exception("The list of documents is empty. You need to insert at least one document.")

            Select Case _fileVersion
                Case 1
                    myVersion = New Version1(_applicationName)
                Case Else
                    Throw New Exception("File version not supported!")
            End Select
            ' It receives the path, which may have had a trailing backslash added above, and the
            ' caller's collection unchanged.
            myVersion.CreateReturnFile(filePath, documents)
        Catch ex As Exception
            _errorMessage = ex.Message
            CreateReturnFile = False
        End Try
    End Function
End Class
