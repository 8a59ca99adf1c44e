''' <summary>
''' Holds a purchase order with change tracking on its editable fields. Each public setter records a
''' distinct bit in the inherited UpdateFlags, and the matching Modified property reads that bit
''' back. The Friend Set methods store loaded values, such as the id, status, or an id with its
''' display name, without recording any bit. Setting the supplier, ship-to location or cost list by
''' id alone discards the paired name, so a name is only present when a Set method supplied it.
''' </summary>
Public Class PurchaseOrder
    Inherits HasCustomFieldValues

    Private m_purchaseOrderId As Integer
    Private m_purchaseOrderNumber As String
    Private m_shipToLocationId As Integer
    Private m_shipToLocationName As String
    Private m_costListId As Integer
    Private m_costListName As String
    Private m_supplierId As Integer
    Private m_supplierName As String
    ''' <summary>
    ''' Status is kept both as an enum and as the text it was parsed from; SetStatus is the only
    ''' place that writes either, keeping them in step.
    ''' </summary>
    Private m_statusId As PurchaseOrderStatusType_Enum
    Private m_statusName As String
    Private m_orderDate As System.Nullable(Of DateTime)
    Private m_expectedDeliveryDate As System.Nullable(Of DateTime)
    Private m_taxRate As System.Nullable(Of Decimal)
    Private m_notes As String

    ''' <summary>
    ''' Each member is a distinct power of two, so several can be combined in one flag set;
    ''' cfufPostUltimate_PurchaseOrder, 512, is the bit right after cfufNotes.
    ''' </summary>
    Friend Enum PurchaseOrderConditionalFieldUpdateFlags_Enum
        cfufPurchaseOrderNumber = 1
        cfufShipToLocation = 2
        cfufCostList = 4
        cfufOrderDate = 8
        cfufExpectedDeliveryDate = 16
        cfufSupplier = 32
        cfufTaxRate = 64
        cfufStatus = 128
        cfufNotes = 256
        cfufPostUltimate_PurchaseOrder = 512
    End Enum

    ''' <summary>
    ''' The members have no explicit values, so they run from NotOrdered = 0 to OverFilled = 4. A
    ''' new order therefore reports Status NotOrdered while StatusName is still Nothing.
    ''' </summary>
    Public Enum PurchaseOrderStatusType_Enum
        NotOrdered
        Ordered
        PartiallyFilled
        Received
        OverFilled
    End Enum

    Friend ReadOnly Property ModifiedNotes() As Boolean
        Get
            ModifiedNotes = UpdateFlags.AreFlagsSet(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufNotes)
        End Get
    End Property

    ''' <summary>
    ''' Assigns through the public properties rather than the fields. A new order thus starts with
    ''' the cfufSupplier and cfufCostList bits set and both names Nothing.
    ''' </summary>
    Public Sub New(ByVal supplierId_ As Integer, ByVal costListId_ As Integer)
        SupplierId = supplierId_
        CostListId = costListId_
    End Sub

    ''' <summary>
    ''' Sets only the id through SetId, so no update bit is raised and all other fields keep their
    ''' defaults.
    ''' </summary>
    Public Sub New(ByVal purchaseOrderId_ As Integer)
        SetId(purchaseOrderId_)
    End Sub

    Public Property Notes() As String
        Get
            Notes = m_notes
        End Get
        Set(ByVal value_ As String)
            ' Any assignment raises the bit, even one that repeats the current value or assigns
            ' Nothing.
            UpdateFlags.AddUpdateFlag(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufNotes)
            m_notes = value_
        End Set
    End Property

    Public ReadOnly Property PurchaseOrderId() As Integer
        Get
            Return m_purchaseOrderId
        End Get
    End Property

    ''' <summary>
    ''' Writes the id without touching UpdateFlags, since PurchaseOrderId has no setter and is not
    ''' tracked.
    ''' </summary>
    Friend Sub SetId(ByVal purchaseOrderId_ As Integer)
        m_purchaseOrderId = purchaseOrderId_
    End Sub

    Public Property PurchaseOrderNumber() As String
        Get
            PurchaseOrderNumber = m_purchaseOrderNumber
        End Get
        Set(ByVal value_ As String)
            UpdateFlags.AddUpdateFlag(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufPurchaseOrderNumber)
            m_purchaseOrderNumber = value_
        End Set
    End Property

    Friend ReadOnly Property ModifiedPurchaseOrderNumber() As Boolean
        Get
            ModifiedPurchaseOrderNumber = UpdateFlags.AreFlagsSet(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufPurchaseOrderNumber)
        End Get
    End Property

    Public Property TaxRate() As System.Nullable(Of Decimal)
        Get
            TaxRate = m_taxRate
        End Get
        Set(ByVal value_ As System.Nullable(Of Decimal))
            ' Nothing is an accepted rate and still raises cfufTaxRate.
            UpdateFlags.AddUpdateFlag(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufTaxRate)
            m_taxRate = value_
        End Set
    End Property

    Friend ReadOnly Property ModifiedTaxRate() As Boolean
        Get
            ModifiedTaxRate = UpdateFlags.AreFlagsSet(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufTaxRate)
        End Get
    End Property

    Public ReadOnly Property Status() As PurchaseOrderStatusType_Enum
        Get
            Status = m_statusId
        End Get
    End Property

    Public ReadOnly Property StatusName() As String
        Get
            StatusName = m_statusName
        End Get
    End Property

    ''' <summary>
    ''' Only the five listed spellings map to a member. For example, "Over-Filled" gives OverFilled
    ''' (4), while "Over Filled" or Nothing throw.
    ''' </summary>
    Friend Shared Function POStatusFromString(ByVal poStatus_ As String) As PurchaseOrderStatusType_Enum
        Select Case poStatus_
            Case "Not Ordered" : POStatusFromString = PurchaseOrderStatusType_Enum.NotOrdered
            Case "Ordered" : POStatusFromString = PurchaseOrderStatusType_Enum.Ordered
            Case "Over-Filled" : POStatusFromString = PurchaseOrderStatusType_Enum.OverFilled
            Case "Partially Filled" : POStatusFromString = PurchaseOrderStatusType_Enum.PartiallyFilled
            Case "Received" : POStatusFromString = PurchaseOrderStatusType_Enum.Received
            Case Else : Throw New Exception("Unknown PO Status """ & poStatus_ & """!!!")
        End Select
    End Function

    ''' <summary>
    ''' Inverse of POStatusFromString: each member maps back to the exact text accepted there, so a
    ''' parse followed by this call returns the original string. An integer cast to the enum outside
    ''' 0 to 4 throws.
    ''' </summary>
    Friend Shared Function POStatusStringFromId(ByVal poStatus_ As PurchaseOrderStatusType_Enum) As String
        Select Case poStatus_
            Case PurchaseOrderStatusType_Enum.NotOrdered : POStatusStringFromId = "Not Ordered"
            Case PurchaseOrderStatusType_Enum.Ordered : POStatusStringFromId = "Ordered"
            Case PurchaseOrderStatusType_Enum.OverFilled : POStatusStringFromId = "Over-Filled"
            Case PurchaseOrderStatusType_Enum.PartiallyFilled : POStatusStringFromId = "Partially Filled"
            Case PurchaseOrderStatusType_Enum.Received : POStatusStringFromId = "Received"
            Case Else : Throw New Exception("Unknown PO Status, " & poStatus_ & "!!!")
        End Select
    End Function

    ''' <summary>
    ''' The string is parsed before either field is written, so an unknown status throws and leaves
    ''' both the old enum and the old name in place. No update bit is raised.
    ''' </summary>
    Friend Sub SetStatus(ByVal status_ As String)
        m_statusId = POStatusFromString(status_)
        m_statusName = status_
    End Sub

    Public Property SupplierId() As Integer
        Get
            SupplierId = m_supplierId
        End Get
        Set(ByVal value_ As Integer)
            ' The name is reset to Nothing so it can never describe a supplier other than the new
            ' id; only SetSupplier supplies a name.
            UpdateFlags.AddUpdateFlag(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufSupplier)
            m_supplierId = value_
            m_supplierName = Nothing
        End Set
    End Property

    Public ReadOnly Property SupplierName() As String
        Get
            SupplierName = m_supplierName
        End Get
    End Property

    Friend ReadOnly Property ModifiedSupplier() As Boolean
        Get
            ModifiedSupplier = UpdateFlags.AreFlagsSet(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufSupplier)
        End Get
    End Property

    ''' <summary>
    ''' Loads id and name as a pair without raising cfufSupplier, unlike the SupplierId setter.
    ''' </summary>
    Friend Sub SetSupplier(ByVal supplierId_ As Integer, ByVal supplierName_ As String)
        m_supplierId = supplierId_
        m_supplierName = supplierName_
    End Sub

    Public Property ShipToLocationId() As Integer
        Get
            ShipToLocationId = m_shipToLocationId
        End Get
        Set(ByVal value_ As Integer)
            UpdateFlags.AddUpdateFlag(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufShipToLocation)
            m_shipToLocationId = value_
            ' The location name is dropped as with SupplierId; SetShipToLocation is the only path
            ' that fills it.
            m_shipToLocationName = Nothing
        End Set
    End Property

    Public ReadOnly Property ShipToLocationName() As String
        Get
            ShipToLocationName = m_shipToLocationName
        End Get
    End Property

    Friend ReadOnly Property ModifiedShipToLocation() As Boolean
        Get
            ModifiedShipToLocation = UpdateFlags.AreFlagsSet(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufShipToLocation)
        End Get
    End Property

    ''' <summary>
    ''' Writes id and name as a pair with no update bit.
    ''' </summary>
    Friend Sub SetShipToLocation(ByVal shipToLocationId_ As Integer, ByVal shipToLocationName_ As String)
        m_shipToLocationId = shipToLocationId_
        m_shipToLocationName = shipToLocationName_
    End Sub

    Public Property CostListId() As Integer
        Get
            CostListId = m_costListId
        End Get
        Set(ByVal value_ As Integer)
            UpdateFlags.AddUpdateFlag(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufCostList)
            m_costListId = value_
            ' The name is reset just as for supplier and location; SetCostList is the only place
            ' that fills it.
            m_costListName = Nothing
        End Set
    End Property

    Public ReadOnly Property CostListName() As String
        Get
            CostListName = m_costListName
        End Get
    End Property

    Friend ReadOnly Property ModifiedCostList() As Boolean
        Get
            ModifiedCostList = UpdateFlags.AreFlagsSet(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufCostList)
        End Get
    End Property

    Friend Sub SetCostList(ByVal costListId_ As Integer, ByVal costListName_ As String)
        m_costListId = costListId_
        m_costListName = costListName_
    End Sub

    Public Property OrderDate() As System.Nullable(Of DateTime)
        Get
            OrderDate = m_orderDate
        End Get
        Set(ByVal value_ As System.Nullable(Of DateTime))
            ' A Nothing date is accepted and still raises cfufOrderDate.
            UpdateFlags.AddUpdateFlag(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufOrderDate)
            m_orderDate = value_
        End Set
    End Property

    Friend ReadOnly Property ModifiedOrderDate() As Boolean
        Get
            ModifiedOrderDate = UpdateFlags.AreFlagsSet(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufOrderDate)
        End Get
    End Property

    Public Property ExpectedDeliveryDate() As System.Nullable(Of DateTime)
        Get
            ExpectedDeliveryDate = m_expectedDeliveryDate
        End Get
        Set(ByVal value_ As System.Nullable(Of DateTime))
            UpdateFlags.AddUpdateFlag(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufExpectedDeliveryDate)
            m_expectedDeliveryDate = value_
        End Set
    End Property

    Friend ReadOnly Property ModifiedExpectedDeliveryDate() As Boolean
        Get
            ModifiedExpectedDeliveryDate = UpdateFlags.AreFlagsSet(PurchaseOrderConditionalFieldUpdateFlags_Enum.cfufExpectedDeliveryDate)
        End Get
    End Property

End Class
