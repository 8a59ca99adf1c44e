''' <summary>
''' Abstract base for a purchase order line. The purchase order id and the line type are fixed at
''' construction. The line id and the description can be set later through Friend methods. It raises
''' no update bits of its own.
''' </summary>
Public MustInherit Class PurchaseOrderLine
    Inherits JTObject

    Private m_purchaseOrderLineId As Integer
    Private m_purchaseOrderId As Integer
    Private m_purchaseOrderLineType As PurchaseOrderLineType_Enum
    Private m_lineDescription As String

    ''' <summary>
    ''' Starts at 1, so a line type of 0 matches no member.
    ''' </summary>
    Public Enum PurchaseOrderLineType_Enum
        Miscellaneous = 1
        Product = 2
    End Enum

    Friend Sub New(ByVal purchaseOrderId_ As Integer, ByVal purchaseOrderLineId_ As Integer, ByVal purchaseOrderLineType_ As PurchaseOrderLineType_Enum)
        m_purchaseOrderId = purchaseOrderId_
        m_purchaseOrderLineId = purchaseOrderLineId_
        m_purchaseOrderLineType = purchaseOrderLineType_
    End Sub

    Public ReadOnly Property PurchaseOrderId() As Integer
        Get
            PurchaseOrderId = m_purchaseOrderId
        End Get
    End Property

    Public ReadOnly Property PurchaseOrderLineId() As Integer
        Get
            Return m_purchaseOrderLineId
        End Get
    End Property

    ''' <summary>
    ''' A line built with 0 as its id, as PurchaseOrderProductLine's public constructor does, can
    ''' receive its real id here.
    ''' </summary>
    Friend Sub SetPurchaseOrderLineId(ByVal purchaseOrderLineId_ As Integer)
        m_purchaseOrderLineId = purchaseOrderLineId_
    End Sub

    Public ReadOnly Property PurchaseOrderLineType() As PurchaseOrderLineType_Enum
        Get
            Return m_purchaseOrderLineType
        End Get
    End Property

    Public ReadOnly Property LineDescription() As String
        Get
            Return m_lineDescription
        End Get
    End Property

    Friend Sub SetLineDescription(ByVal value_ As String)
        m_lineDescription = value_
    End Sub
End Class
