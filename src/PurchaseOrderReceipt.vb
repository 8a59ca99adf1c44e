''' <summary>
''' Holds one receipt against a purchase order, which can be built from a receipt id, a purchase
''' order id, a purchase order line id or an unreceived serial number id. The public constructors
''' lead into a private one, which stores the id in the field that matches the chosen IdType_Enum
''' and keeps that type for IdTypeUsedAtCreation. The Friend constructor sets the ids, quantity,
''' date and serial number directly and raises no change flags. The Quantity and DeliveryDate
''' setters record bits in the inherited UpdateFlags, which the matching Modified properties read
''' back. ModifiedSerialNumber instead combines the attached SerialNumber's own change checks.
''' </summary>
Public Class PurchaseOrderReceipt
    Inherits JTObject

#Region "Enumerations"

    '  IDType:  Used to create a PurchaseOrderReceipt via a PurchaseOrderReceiptId, a PurchaseOrderId, or a PurchaseOrderLineId

    Public Enum IdType_Enum
        ''' <summary>
        ''' The private constructor's Select Case sends each of these four values to its own id
        ''' field.
        ''' </summary>
        PurchaseOrderReceipt_IdType = 1
        PurchaseOrder_IdType = 2
        PurchaseOrderLine_IdType = 3
        UnreceivedSerialNumber_IdType = 4
    End Enum
#End Region

    Private m_purchaseOrderReceiptId As Integer
    Private m_purchaseOrderId As Integer

    '  Only one of PurchaseOrderLineId or UnreceivedSerialNumberId is valid at a given time.
    Private m_purchaseOrderLineId As Integer
    Private m_unreceivedSerialNumberId As Integer?

    Private m_deliveryDate As DateTime
    Private m_quantity As Decimal
    Private m_serialNumber As SerialNumber
    ''' <summary>
    ''' Records which construction path built the object; the Friend full constructor reports
    ''' PurchaseOrderReceipt_IdType even though it also fills the order and line ids.
    ''' </summary>
    Private m_idTypeUsedAtCreation As IdType_Enum

    ''' <summary>
    ''' Only the receipt-id path attaches a fresh empty SerialNumber. For the order, line and
    ''' unreceived types m_serialNumber stays Nothing, so ModifiedSerialNumber reports False for
    ''' them.
    ''' </summary>
    Public Sub New(ByVal id_ As Integer, ByVal idType_ As IdType_Enum)
        Me.New(id_, idType_, Nothing)
        If idType_ = IdType_Enum.PurchaseOrderReceipt_IdType Then
            m_serialNumber = New SerialNumber()
        End If
    End Sub
    ''' <summary>
    ''' Leaves quantity at 0 with no update flag and every other id at its default. The given
    ''' SerialNumber reference is stored as passed.
    ''' </summary>
    Public Sub New(ByVal unreceivedSerialNumberId_ As Integer, ByVal serialNumber_ As SerialNumber)

        m_unreceivedSerialNumberId = unreceivedSerialNumberId_
        m_idTypeUsedAtCreation = IdType_Enum.UnreceivedSerialNumber_IdType
        m_serialNumber = serialNumber_

    End Sub
    ''' <summary>
    ''' Exactly one id field is written, chosen by idType_. A value outside the four enum members
    ''' writes no id but is still stored as the creation type.
    ''' </summary>
    Private Sub New(ByVal id_ As Integer, ByVal idType_ As IdType_Enum, ByVal serialNumber_ As SerialNumber)
        Select Case idType_
            Case IdType_Enum.PurchaseOrderReceipt_IdType
                m_purchaseOrderReceiptId = id_
            Case IdType_Enum.PurchaseOrder_IdType
                m_purchaseOrderId = id_
            Case IdType_Enum.PurchaseOrderLine_IdType
                m_purchaseOrderLineId = id_
            Case IdType_Enum.UnreceivedSerialNumber_IdType
                m_unreceivedSerialNumberId = id_
        End Select

        m_idTypeUsedAtCreation = idType_

        m_serialNumber = serialNumber_

    End Sub
    ''' <summary>
    ''' Goes through the (id, IdType_Enum) overload, so no serial number is attached. Quantity is
    ''' set through the property, not the field, which raises cfufQuantity, so ModifiedQuantity
    ''' reads True afterwards.
    ''' </summary>
    Public Sub New(ByVal purchaseOrderLineId_ As Integer, ByVal quantity_ As Decimal)
        Me.New(purchaseOrderLineId_, IdType_Enum.PurchaseOrderLine_IdType)
        Me.Quantity = quantity_
    End Sub
    ''' <summary>
    ''' The id ends up in m_purchaseOrderLineId or m_unreceivedSerialNumberId according to the
    ''' IdType_Enum value that IIfg returns for isPurchaseOrderLine_. The quantity is flagged as
    ''' modified, as in the line-id constructor.
    ''' </summary>
    Public Sub New(ByVal purchaseOrderLineOrUnreceivedSerialNumberId_ As Integer, ByVal isPurchaseOrderLine_ As Boolean, ByVal quantity_ As Decimal, ByVal serialNumber_ As SerialNumber)
        Me.New(purchaseOrderLineOrUnreceivedSerialNumberId_, IIfg(Of IdType_Enum)(isPurchaseOrderLine_, IdType_Enum.PurchaseOrderLine_IdType, IdType_Enum.UnreceivedSerialNumber_IdType), serialNumber_)
        Me.Quantity = quantity_
    End Sub
    ''' <summary>
    ''' Writes the fields directly rather than through the properties, so no update flag is raised
    ''' here, and UnreceivedSerialNumberId stays Nothing.
    ''' </summary>
    Friend Sub New(ByVal purchaseOrderReceiptId_ As Integer, ByVal purchaseOrderId_ As Integer, ByVal purchaseOrderLineId_ As Integer, ByVal quantity_ As Decimal, ByVal deliveryDate_ As Date, ByVal serialNumber_ As SerialNumber)

        m_purchaseOrderReceiptId = purchaseOrderReceiptId_
        m_purchaseOrderId = purchaseOrderId_
        m_purchaseOrderLineId = purchaseOrderLineId_
        m_quantity = quantity_
        m_deliveryDate = deliveryDate_
        m_serialNumber = serialNumber_
        m_idTypeUsedAtCreation = IdType_Enum.PurchaseOrderReceipt_IdType

    End Sub
    Public ReadOnly Property PurchaseOrderReceiptId() As Integer
        Get
            Return m_purchaseOrderReceiptId
        End Get
    End Property
    ''' <summary>
    ''' No update flag is added, so assigning a receipt id is not tracked as a change.
    ''' </summary>
    Friend Sub SetPurchaseOrderReceiptId(ByVal purchaseOrderReceiptId_ As Integer)
        m_purchaseOrderReceiptId = purchaseOrderReceiptId_
    End Sub

    '  Quantity
    Friend Enum PurchaseOrderReceiptConditionalFieldUpdateFlags_Enum
        ''' <summary>
        ''' The values are distinct powers of two (1, 2, 4), so each field has its own bit.
        ''' </summary>
        cfufQuantity = 1
        cfufDeliveryDate = 2
        cfufPostUltimate_PurchaseOrder = 4
    End Enum
    Public Property Quantity() As Decimal
        Get
            Return m_quantity
        End Get
        Set(ByVal value As Decimal)
            UpdateFlags.AddUpdateFlag(PurchaseOrderReceiptConditionalFieldUpdateFlags_Enum.cfufQuantity)
            m_quantity = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedQuantity() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(PurchaseOrderReceiptConditionalFieldUpdateFlags_Enum.cfufQuantity)
        End Get
    End Property

    '  SerialNumber
    Public ReadOnly Property SerialNumber() As SerialNumber
        Get
            Return m_serialNumber
        End Get
    End Property
    ''' <summary>
    ''' Uses Or rather than OrElse, so every check is evaluated, CustomFieldValues.Modified
    ''' included. Without a serial number it returns Nothing, which a Boolean reads as False.
    ''' </summary>
    Friend ReadOnly Property ModifiedSerialNumber() As Boolean
        Get
            If Not Me.SerialNumber Is Nothing Then
                Return Me.SerialNumber.ModifiedBatchNumber Or _
                         Me.SerialNumber.ModifiedDescription Or _
                         Me.SerialNumber.ModifiedInventoryLocation Or _
                         Me.SerialNumber.ModifiedSerialNumberName Or _
                         Me.SerialNumber.CustomFieldValues.Modified
            Else
                Return Nothing
            End If
        End Get
    End Property
    Friend Sub SetSerialNumber(ByVal serialNumber_ As SerialNumber)
        m_serialNumber = serialNumber_
    End Sub

    Public Property DeliveryDate() As Date
        Get
            Return m_deliveryDate
        End Get
        Set(ByVal value As Date)
            ' Stores the value before flagging, the reverse of Quantity. Either order records the
            ' flag even when the date is unchanged.
            m_deliveryDate = value
            UpdateFlags.AddUpdateFlag(PurchaseOrderReceiptConditionalFieldUpdateFlags_Enum.cfufDeliveryDate)
        End Set
    End Property
    Friend ReadOnly Property ModifiedDeliveryDate() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(PurchaseOrderReceiptConditionalFieldUpdateFlags_Enum.cfufDeliveryDate)
        End Get
    End Property
    Public ReadOnly Property PurchaseOrderId() As Integer
        Get
            Return m_purchaseOrderId
        End Get
    End Property
    Public ReadOnly Property PurchaseOrderLineId() As Integer
        Get
            Return m_purchaseOrderLineId
        End Get
    End Property
    Public ReadOnly Property UnreceivedSerialNumberId() As Integer?
        Get
            Return m_unreceivedSerialNumberId
        End Get
    End Property

    Friend ReadOnly Property IdTypeUsedAtCreation() As IdType_Enum
        Get
            Return m_idTypeUsedAtCreation
        End Get
    End Property
End Class
