''' <summary>
''' An inventory quantity adjustment for one purchase product variant. Its date, quantity and
''' description setters flag changes in the inherited UpdateFlags. The constructor that takes a
''' PurchaseProductVariant identifies the variant in one of two ways: by a nonzero product variant
''' id, which sets PrepedToCreateByPVId, or, when that id is 0, by the product id plus the variant's
''' attribute values. The Friend constructor and the id-only constructor set fields directly and
''' raise no flags.
''' </summary>
Public Class PurchaseProductVariantInventoryAdjustment
    Inherits JTObject

#Region "Enums"
    ''' <summary>
    ''' Distinct bits 1, 2, 4 and 8, which the three setters below record and the Modified
    ''' properties test.
    ''' </summary>
    Friend Enum RemnantConditionalFieldUpdateFlags_Enum
        cfufDescription = 1
        cfufAdjustmentDate = 2
        cfufQuantity = 4
        cfufPostUltimate_PurchaseOrder = 8
    End Enum
#End Region


#Region "Fields"
    Private m_purchaseProductVariantInventoryAdjustmentId As Integer
    Private m_quantity As Decimal
    Private m_adjustmentDate As DateTime
    Private m_description As String
    Private m_purchaseProductVariant As PurchaseProductVariant

    '  Variables below only used for creating adjustment if purchase product variant id not used.


    Private m_purchaseProductVariantId As Integer
    Private m_purchaseProductId As Integer
    ''' <summary>
    ''' Created with the object and never reassigned, so ProductAttributeValues is never Nothing. It
    ''' is filled only on the product-id path.
    ''' </summary>
    Private m_productAttributeValues As New ProductAttributeValueContainer

#End Region


    ''' <summary>
    ''' Assigns the fields directly, so none of the Modified properties is flagged by construction.
    ''' </summary>
    Friend Sub New(ByVal purchaseProductVariantInventoryAdjustmentId_ As Integer, ByVal adjustmentDate_ As DateTime, ByVal quantity_ As Decimal, _
                   ByVal description_ As String, ByVal purchaseProductVariant_ As PurchaseProductVariant)
        m_purchaseProductVariantInventoryAdjustmentId = purchaseProductVariantInventoryAdjustmentId_
        m_description = description_
        m_adjustmentDate = adjustmentDate_
        m_purchaseProductVariant = purchaseProductVariant_
        m_quantity = quantity_
    End Sub
    Public Sub New(ByVal purchaseProductVariantInventoryAdjustmentId_ As Integer)
        ' Fills defaults: the current date and time, quantity 0, an empty description and a new
        ' PurchaseProductVariant built from 0.
        Me.New(purchaseProductVariantInventoryAdjustmentId_, Now, 0, "", New PurchaseProductVariant(0))
    End Sub
    ''' <summary>
    ''' Uses Now.Date, so the default adjustment date has no time part, unlike the id-only
    ''' constructor. Example: a variant with ProductVariantId 0 and ProductId 42 gives
    ''' PurchaseProductId 42, with its attribute values added here. A variant with ProductVariantId
    ''' 7 gives PurchaseProductVariantId 7 and PrepedToCreateByPVId True, and leaves
    ''' PurchaseProductId at 0. A Nothing variant fails at the ProductVariantId check.
    ''' </summary>
    Public Sub New(ByVal purchaseProductVariant_ As PurchaseProductVariant)
        Me.New(0, Now.Date, 0, "", purchaseProductVariant_)
        If purchaseProductVariant_.ProductVariantId = 0 Then
            m_purchaseProductId = purchaseProductVariant_.ProductId
            For Each pav As ProductAttributeValue In purchaseProductVariant_.ProductAttributeValues
                ' The product variant ID is not known, so if the caller was using the product variant to specify product attributes, use those attributes.
                ProductAttributeValues.AddProductAttributeValue(pav)
            Next pav
        Else
            ' The product variant was specified using a product variant ID.
            m_prepedToCreateByPVId = True
            m_purchaseProductVariantId = purchaseProductVariant_.ProductVariantId
        End If
    End Sub
    Public Property Quantity() As Decimal
        Get
            Return m_quantity
        End Get
        Set(ByVal value As Decimal)
            ' The flag is added even when the value is unchanged.
            UpdateFlags.AddUpdateFlag(RemnantConditionalFieldUpdateFlags_Enum.cfufQuantity)
            m_quantity = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedQuantity() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(RemnantConditionalFieldUpdateFlags_Enum.cfufQuantity)
        End Get
    End Property
    Public ReadOnly Property PurchaseProductVariantInventoryAdjustmentId() As Integer
        Get
            Return m_purchaseProductVariantInventoryAdjustmentId
        End Get
    End Property
    Friend Sub SetPurchaseProductVariantInventoryAdjustmentId(ByVal purchaseProductVariantInventoryAdjustmentId_ As Integer)
        m_purchaseProductVariantInventoryAdjustmentId = purchaseProductVariantInventoryAdjustmentId_
    End Sub
    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal value As String)
            UpdateFlags.AddUpdateFlag(RemnantConditionalFieldUpdateFlags_Enum.cfufDescription)
            m_description = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedDescription() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(RemnantConditionalFieldUpdateFlags_Enum.cfufDescription)
        End Get
    End Property
    Public ReadOnly Property PurchaseProductVariant() As PurchaseProductVariant
        Get
            Return m_purchaseProductVariant
        End Get
    End Property
    ''' <summary>
    ''' Replaces the variant without a flag. The product id, variant id and attribute values
    ''' captured by the constructor are left as they were.
    ''' </summary>
    Friend Sub SetPurchaseProductVariant(ByVal purchaseProductVariant_ As PurchaseProductVariant)
        m_purchaseProductVariant = purchaseProductVariant_
    End Sub
    Public Property AdjustmentDate() As DateTime
        Get
            Return m_adjustmentDate
        End Get
        Set(ByVal value As DateTime)
            ' Stores the value before flagging, the reverse of Quantity and Description; the flag
            ' is set either way.
            m_adjustmentDate = value
            UpdateFlags.AddUpdateFlag(RemnantConditionalFieldUpdateFlags_Enum.cfufAdjustmentDate)
        End Set
    End Property
    Friend ReadOnly Property ModifiedAdjustmentDate() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(RemnantConditionalFieldUpdateFlags_Enum.cfufAdjustmentDate)
        End Get
    End Property
    ''' <summary>
    ''' Set only by the variant-taking constructor when the variant id is nonzero; otherwise it
    ''' stays False.
    ''' </summary>
    Private m_prepedToCreateByPVId As Boolean
    Friend ReadOnly Property PrepedToCreateByPVId() As Boolean
        Get
            Return m_prepedToCreateByPVId
        End Get
    End Property

    ''' <summary>
    ''' Nonzero only when the object was built from a variant whose ProductVariantId was 0.
    ''' </summary>
    Friend ReadOnly Property PurchaseProductId() As Integer
        Get
            Return Me.m_purchaseProductId
        End Get
    End Property
    ''' <summary>
    ''' Stays 0 when the product-id path was taken.
    ''' </summary>
    Friend ReadOnly Property PurchaseProductVariantId() As Integer
        Get
            Return Me.m_purchaseProductVariantId
        End Get
    End Property
    Friend ReadOnly Property ProductAttributeValues() As ProductAttributeValueContainer
        Get
            Return Me.m_productAttributeValues
        End Get
    End Property

End Class
