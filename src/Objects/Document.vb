' Holds the header data of one commercial document together with its lines, as a COM-visible
' object that callers fill in and read back. The properties only store and return values in
' private backing fields, with no validation and no calculation. Totals, tax values and flags are
' therefore kept exactly as set, and no totals are derived from the rows. The lines are
' DocumentRow objects in the public docRows list. NumberOfRows and GetRow read that same list.
Namespace Objects
''' <summary>
''' ComClass makes Visual Basic generate COM interfaces for this class, so renaming or changing the
''' signature of a public member changes what COM clients see.
''' </summary>
<ComClass()> _
Public Class Document

#Region "Properties"
    ''' <summary>
    ''' Marked Overridable, like documentType, clientNIF and documentDate, so a subclass can replace
    ''' the storage behaviour. This base version just keeps the value, which starts at 0.
    ''' </summary>
    Public Overridable Property sequenceNumber() As Long
        Set(ByVal Value As Long)
            _sequenceNumber = Value
        End Set
        Get
            Return _sequenceNumber
        End Get
    End Property
    Private _sequenceNumber As Long = 0

    Public Overridable Property documentType() As String
        Set(ByVal Value As String)
            _documentType = Value
        End Set
        Get
            Return _documentType
        End Get
    End Property
    ''' <summary>
    ''' String fields start as String.Empty, so an unset text property reads as empty rather than
    ''' Nothing, unless a caller explicitly assigns Nothing.
    ''' </summary>
    Private _documentType As String = String.Empty

    Public Property docNumber() As String
        Set(ByVal Value As String)
            _docNumber = Value
        End Set
        Get
            Return _docNumber
        End Get
    End Property
    Private _docNumber As String = String.Empty

    Public Overridable Property clientNIF() As String
        Set(ByVal Value As String)
            _clientNIF = Value
        End Set
        Get
            Return _clientNIF
        End Get
    End Property
    Private _clientNIF As String = String.Empty

    Public Overridable Property documentDate() As DateTime
        Set(ByVal Value As DateTime)
            _documentDate = Value
        End Set
        Get
            Return _documentDate
        End Get
    End Property
    ''' <summary>
    ''' There is no initializer, so an unset date reads as DateTime.MinValue. The same holds for
    ''' expirationDate, expeditionDate and deliveryDate.
    ''' </summary>
    Private _documentDate As DateTime

    Public Property expirationDate() As DateTime
        Set(ByVal Value As DateTime)
            _expirationDate = Value
        End Set
        Get
            Return _expirationDate
        End Get
    End Property
    Private _expirationDate As DateTime

    ''' <summary>
    ''' The month and year are free text with no format or range check, so any string is accepted as
    ''' given.
    ''' </summary>
    Public Property processingMonth() As String
        Set(ByVal Value As String)
            _processingMonth = Value
        End Set
        Get
            Return _processingMonth
        End Get
    End Property
    Private _processingMonth As String = String.Empty

    Public Property processingYear() As String
        Set(ByVal Value As String)
            _processingYear = Value
        End Set
        Get
            Return _processingYear
        End Get
    End Property
    Private _processingYear As String = String.Empty

    Public Property Description() As String
        Set(ByVal Value As String)
            _Description = Value
        End Set
        Get
            Return _Description
        End Get
    End Property
    Private _Description As String = String.Empty

    ''' <summary>
    ''' netTotal, taxAmount and grossTotal are independent stored values. Setting netTotal to 100
    ''' and taxAmount to 23 leaves grossTotal at whatever was last assigned, so the caller must keep
    ''' the three consistent.
    ''' </summary>
    Public Property netTotal() As Decimal
        Set(ByVal Value As Decimal)
            _netTotal = Value
        End Set
        Get
            Return _netTotal
        End Get
    End Property
    ''' <summary>
    ''' Assigning Nothing to a Decimal gives 0, so these totals start at zero.
    ''' </summary>
    Private _netTotal As Decimal = Nothing

    Public Property taxRetainedValue() As Decimal
        Set(ByVal Value As Decimal)
            _taxRetainedValue = Value
        End Set
        Get
            Return _taxRetainedValue
        End Get
    End Property
    Private _taxRetainedValue As Decimal

    Public Property taxAmount() As Decimal
        Set(ByVal Value As Decimal)
            _taxAmount = Value
        End Set
        Get
            Return _taxAmount
        End Get
    End Property
    Private _taxAmount As Decimal = Nothing

    Public Property grossTotal() As Decimal
        Set(ByVal Value As Decimal)
            _grossTotal = Value
        End Set
        Get
            Return _grossTotal
        End Get
    End Property
    Private _grossTotal As Decimal = Nothing

    Public Property Observations() As String
        Set(ByVal Value As String)
            _observations = Value
        End Set
        Get
            Return _observations
        End Get
    End Property
    Private _observations As String = String.Empty

    Public Property taxRetained() As Boolean
        Set(ByVal Value As Boolean)
            _taxRetained = Value
        End Set
        Get
            Return _taxRetained
        End Get
    End Property
    ''' <summary>
    ''' Nothing for a Boolean is False, so taxRetained, taxIncluded and genMBReference all start
    ''' False.
    ''' </summary>
    Private _taxRetained As Boolean = Nothing

    ''' <summary>
    ''' This percentage is not linked to taxRetainedValue or to the taxRetained flag. Changing one
    ''' leaves the others untouched.
    ''' </summary>
    Public Property taxRetainedPercentage() As Decimal
        Set(ByVal Value As Decimal)
            _taxRetainedPercentage = Value
        End Set
        Get
            Return _taxRetainedPercentage
        End Get
    End Property
    Private _taxRetainedPercentage As Decimal = Nothing

    Public Property taxIncluded() As Boolean
        Set(ByVal Value As Boolean)
            _taxIncluded = Value
        End Set
        Get
            Return _taxIncluded
        End Get
    End Property
    Private _taxIncluded As Boolean = Nothing

    Public Property genMBReference() As Boolean
        Set(ByVal Value As Boolean)
            _genMBReference = Value
        End Set
        Get
            Return _genMBReference
        End Get
    End Property
    Private _genMBReference As Boolean = Nothing

    Public Property taxExemption() As String
        Set(ByVal Value As String)
            _taxExemption = Value
        End Set
        Get
            Return _taxExemption
        End Get
    End Property
    Private _taxExemption As String = String.Empty

    Public Property shipFrom() As String
        Set(ByVal Value As String)
            _shipFrom = Value
        End Set
        Get
            Return _shipFrom
        End Get
    End Property
    Private _shipFrom As String = String.Empty

    Public Property shipTo() As String
        Set(ByVal Value As String)
            _shipTo = Value
        End Set
        Get
            Return _shipTo
        End Get
    End Property
    Private _shipTo As String = String.Empty

    Public Property expeditionDate() As DateTime
        Set(ByVal Value As DateTime)
            _expeditionDate = Value
        End Set
        Get
            Return _expeditionDate
        End Get
    End Property
    Private _expeditionDate As DateTime

    Public Property deliveryDate() As DateTime
        Set(ByVal Value As DateTime)
            _deliveryDate = Value
        End Set
        Get
            Return _deliveryDate
        End Get
    End Property
    Private _deliveryDate As DateTime

    ''' <summary>
    ''' Kept as a string separate from expeditionDate. Setting it does not alter the time part of
    ''' that DateTime.
    ''' </summary>
    Public Property expeditionTime() As String
        Set(ByVal Value As String)
            _expeditionTime = Value
        End Set
        Get
            Return _expeditionTime
        End Get
    End Property
    Private _expeditionTime As String = String.Empty

    Public Property vehicleRegistration() As String
        Set(ByVal Value As String)
            _vehicleRegistration = Value
        End Set
        Get
            Return _vehicleRegistration
        End Get
    End Property
    Private _vehicleRegistration As String = String.Empty

    ''' <summary>
    ''' This public field starts as an empty list, so a new document reports 0 rows. Callers add
    ''' rows directly. Assigning Nothing here would make NumberOfRows and GetRow throw
    ''' NullReferenceException.
    ''' </summary>
    Public docRows As New List(Of DocumentRow)
#End Region

#Region "Functions"
    Public ReadOnly Overridable Property NumberOfRows() As Integer
        Get
            ' Reads the list count on each call, so it reflects rows added or removed after
            ' construction.
            Return Me.docRows.Count
        End Get

    End Property

    Public Overridable Function GetRow(ByVal rowNumber As Integer) As DocumentRow

        ' The index is zero-based, so valid values run from 0 to NumberOfRows - 1, and anything
        ' outside throws ArgumentOutOfRangeException. The returned DocumentRow is the same object
        ' held in the list, so changing it changes the document's row.
        Return docRows.Item(rowNumber)

    End Function
#End Region


End Class
End Namespace
