''' <summary>
''' Adds quantities, costs, units, delivery date, status and a taxable flag to a purchase order
''' line. Only OrderedQuantity, UnitCost and IsTaxable have public setters. Each of those raises its
''' own bit in UpdateFlags, which the matching Modified property reads. All other figures are
''' written through Friend Set methods that raise no bit. Status text is parsed with
''' PurchaseOrder.POStatusFromString, so a line accepts the same five status strings as its order.
''' </summary>
Public MustInherit Class PurchaseOrderMaterialLine
    Inherits PurchaseOrderLine

    ''' <summary>
    ''' Bits 1, 2 and 4 mark the three editable fields; 8 is the next free bit.
    ''' </summary>
    Friend Enum PurchaseOrderMaterialLineConditionalFieldUpdateFlags_Enum
        cfufOrderedQuantity = 1
        cfufUnitCost = 2
        cfufIsTaxable = 4
        cfufPostUltimate_PurchaseOrder = 8
    End Enum

    ''' <summary>
    ''' All five amounts share one declaration and start at 0.
    ''' </summary>
    Private m_orderedQuantity, m_totalUnits, m_unitCost, m_totalCost, m_receivedQuantity As Decimal
    Private m_unitName As String
    Private m_totalUnitsDescription As String
    Private m_deliveryDate As System.Nullable(Of System.DateTime)
    ''' <summary>
    ''' Starts as NotOrdered with StatusName Nothing until SetStatus runs.
    ''' </summary>
    Private m_statusId As PurchaseOrder.PurchaseOrderStatusType_Enum
    Private m_statusName As String
    Private m_isTaxable As Boolean

    Friend ReadOnly Property ModifiedIsTaxable() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(PurchaseOrderMaterialLineConditionalFieldUpdateFlags_Enum.cfufIsTaxable)
        End Get
    End Property

    Friend ReadOnly Property ModifiedOrderedQuantity() As Boolean
        Get
            ModifiedOrderedQuantity = UpdateFlags.AreFlagsSet(PurchaseOrderMaterialLineConditionalFieldUpdateFlags_Enum.cfufOrderedQuantity)
        End Get
    End Property

    Friend ReadOnly Property ModifiedUnitCost() As Boolean
        Get
            ModifiedUnitCost = UpdateFlags.AreFlagsSet(PurchaseOrderMaterialLineConditionalFieldUpdateFlags_Enum.cfufUnitCost)
        End Get
    End Property

    Friend Sub New(ByVal poId_ As Integer, ByVal poLineId_ As Integer, ByVal purchaseOrderLineType_ As PurchaseOrderLineType_Enum)
        MyBase.New(poId_, poLineId_, purchaseOrderLineType_)
    End Sub

    Public ReadOnly Property Status() As PurchaseOrder.PurchaseOrderStatusType_Enum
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
    ''' The string is parsed before either field changes, so an unknown status throws and leaves the
    ''' line's status as it was.
    ''' </summary>
    Friend Sub SetStatus(ByVal status_ As String)
        m_statusId = PurchaseOrder.POStatusFromString(status_)
        m_statusName = status_
    End Sub

    Public Property OrderedQuantity() As Decimal
        Get
            OrderedQuantity = m_orderedQuantity
        End Get
        Set(ByVal value_ As Decimal)
            ' The value is stored first and the bit raised after. Assigning the same quantity
            ' again still raises cfufOrderedQuantity.
            m_orderedQuantity = value_
            UpdateFlags.AddUpdateFlag(PurchaseOrderMaterialLineConditionalFieldUpdateFlags_Enum.cfufOrderedQuantity)
        End Set
    End Property

    Public ReadOnly Property ReceivedQuantity() As Decimal
        Get
            ReceivedQuantity = m_receivedQuantity
        End Get
    End Property

    ''' <summary>
    ''' Received quantity, like the other figures written by Set methods, is never flagged, so it
    ''' never shows up as modified.
    ''' </summary>
    Friend Sub SetReceivedQuantity(ByVal value_ As Decimal)
        m_receivedQuantity = value_
    End Sub

    Public ReadOnly Property DeliveryDate() As System.Nullable(Of System.DateTime)
        Get
            DeliveryDate = m_deliveryDate
        End Get
    End Property

    Friend Sub SetDeliveryDate(ByVal value_ As System.Nullable(Of System.DateTime))
        m_deliveryDate = value_
    End Sub

    ''' <summary>
    ''' TotalUnits is kept apart from OrderedQuantity and holds whatever SetTotalUnits last stored.
    ''' </summary>
    Public ReadOnly Property TotalUnits() As Decimal
        Get
            TotalUnits = m_totalUnits
        End Get
    End Property

    Friend Sub SetTotalUnits(ByVal value_ As Decimal)
        m_totalUnits = value_
    End Sub

    Public ReadOnly Property UnitName() As String
        Get
            UnitName = m_unitName
        End Get
    End Property

    Friend Sub SetUnitName(ByVal value_ As String)
        m_unitName = value_
    End Sub

    Public Property UnitCost() As Decimal
        Get
            Return m_unitCost
        End Get
        Set(ByVal value_ As Decimal)
            m_unitCost = value_
            ' Raised even when the cost is unchanged.
            UpdateFlags.AddUpdateFlag(PurchaseOrderMaterialLineConditionalFieldUpdateFlags_Enum.cfufUnitCost)
        End Set
    End Property

    Public ReadOnly Property TotalUnitsDescription() As String
        Get
            TotalUnitsDescription = m_totalUnitsDescription
        End Get
    End Property

    Friend Sub SetTotalUnitsDescription(ByVal value_ As String)
        m_totalUnitsDescription = value_
    End Sub

    ''' <summary>
    ''' Not derived from OrderedQuantity and UnitCost: changing UnitCost from 4 to 5 on a 10-unit
    ''' line leaves TotalCost at whatever SetTotalCost last stored.
    ''' </summary>
    Public ReadOnly Property TotalCost() As Decimal
        Get
            TotalCost = m_totalCost
        End Get
    End Property

    Friend Sub SetTotalCost(ByVal value_ As Decimal)
        m_totalCost = value_
    End Sub

    Public Property IsTaxable() As Boolean
        Get
            Return m_isTaxable
        End Get
        Set(ByVal value_ As Boolean)
            m_isTaxable = value_
            ' Assigning False still raises cfufIsTaxable, so clearing the flag counts as a change.
            UpdateFlags.AddUpdateFlag(PurchaseOrderMaterialLineConditionalFieldUpdateFlags_Enum.cfufIsTaxable)
        End Set
    End Property
End Class
