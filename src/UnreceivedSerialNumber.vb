''' <summary>
''' A serial number made for a purchase order line before its goods are received. Setters
''' raise an update flag per field so that only changed fields are sent.
''' </summary>
Public Class UnreceivedSerialNumber
    Inherits JTObject

    Private m_unreceivedSerialNumberId As Integer
    Private m_purchaseOrderId As Integer
    Private m_purchaseOrderLineId As Integer
    Private m_quantity As Decimal
    Private m_serialNumber As SerialNumber

    Friend Enum UnreceivedSerialNumberConditionalFieldUpdateFlags_Enum
        cfufQuantity = 1
    End Enum

    ''' <summary>
    ''' For creating unreceived serial numbers on a purchase order line.
    ''' </summary>
    Public Sub New(ByVal purchaseOrderLineId_ As Integer)
        m_purchaseOrderLineId = purchaseOrderLineId_
    End Sub

    ''' <summary>
    ''' Fields are assigned directly, so the object starts out unmodified.
    ''' </summary>
    Friend Sub New(ByVal unreceivedSerialNumberId_ As Integer, ByVal purchaseOrderId_ As Integer, ByVal purchaseOrderLineId_ As Integer, ByVal quantity_ As Decimal, ByVal serialNumber_ As SerialNumber)
        m_unreceivedSerialNumberId = unreceivedSerialNumberId_
        m_purchaseOrderId = purchaseOrderId_
        m_purchaseOrderLineId = purchaseOrderLineId_
        m_quantity = quantity_
        m_serialNumber = serialNumber_
    End Sub

    Public ReadOnly Property UnreceivedSerialNumberId() As Integer
        Get
            Return m_unreceivedSerialNumberId
        End Get
    End Property

    Friend Sub SetUnreceivedSerialNumberId(ByVal unreceivedSerialNumberId_ As Integer)
        m_unreceivedSerialNumberId = unreceivedSerialNumberId_
    End Sub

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

    Public Property Quantity() As Decimal
        Get
            Return m_quantity
        End Get
        Set(ByVal value As Decimal)
            UpdateFlags.AddUpdateFlag(UnreceivedSerialNumberConditionalFieldUpdateFlags_Enum.cfufQuantity)
            m_quantity = value
        End Set
    End Property

    Friend ReadOnly Property ModifiedQuantity() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(UnreceivedSerialNumberConditionalFieldUpdateFlags_Enum.cfufQuantity)
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As SerialNumber
        Get
            Return m_serialNumber
        End Get
    End Property

    Friend Sub SetSerialNumber(ByVal serialNumber_ As SerialNumber)
        m_serialNumber = serialNumber_
    End Sub

    ''' <summary>
    ''' Judged by the serial number's own flags, as on PurchaseOrderReceipt.
    ''' </summary>
    Friend ReadOnly Property ModifiedSerialNumber() As Boolean
        Get
            If SerialNumber Is Nothing Then Return False
            Return SerialNumber.ModifiedBatchNumber Or SerialNumber.ModifiedDescription Or _
                   SerialNumber.ModifiedInventoryLocation Or SerialNumber.ModifiedSerialNumberName Or _
                   SerialNumber.CustomFieldValues.Modified
        End Get
    End Property

End Class
