' Holds one line of a Document: product id, description, unit price, tax, quantity, discount and
' line net total. Each property just stores and returns its value, and every field starts at 0 or
' String.Empty.
Namespace Objects
<ComClass()> _
Public Class DocumentRow

#Region "Properties"
Public Property productID() As Integer
    Set(ByVal Value As Integer)
        _productID = Value
    End Set
    Get
        Return _productID
    End Get
End Property
Private _productID As Integer = 0

Public Property Description() As String
    Set(ByVal Value As String)
        _description = Value
    End Set
    Get
        Return _description
    End Get
End Property
Private _description As String = String.Empty

Public Property unitPrice() As Decimal
    Set(ByVal Value As Decimal)
        _unitPrice = Value
    End Set
    Get
        Return _unitPrice
    End Get
End Property
Private _unitPrice As Decimal = 0

Public Property Tax() As Decimal
    Set(ByVal Value As Decimal)
        _Tax = Value
    End Set
    Get
        Return _Tax
    End Get
End Property
Private _Tax As Decimal = 0

''' <summary>
''' Quantity is Decimal, so fractional amounts such as 2.5 are accepted.
''' </summary>
Public Property Quantity() As Decimal
    Set(ByVal Value As Decimal)
        _Quantity = Value
    End Set
    Get
        Return _Quantity
    End Get
End Property
Private _Quantity As Decimal = 0

Public Property Discount() As Decimal
    Set(ByVal Value As Decimal)
        _Discount = Value
    End Set
    Get
        Return _Discount
    End Get
End Property
Private _Discount As Decimal = 0

''' <summary>
''' Stored as given and not computed from unitPrice, Quantity, Discount or Tax. The caller must set
''' it to match those values.
''' </summary>
Public Property lineNetTotal() As Decimal
    Set(ByVal Value As Decimal)
        _lineNetTotal = Value
    End Set
    Get
        Return _lineNetTotal
    End Get
End Property
Private _lineNetTotal As Decimal = 0

#End Region
#Region "Methods"


#End Region
End Class
End Namespace
