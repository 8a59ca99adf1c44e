''' <summary>
''' Represents a product with its line, family, unit of measure, variant count and attribute types.
''' Public code can only read these values, while Friend setters let code in the assembly change
''' them. Only SetName and SetVariantCount record update flags, so the other setters change values
''' without marking them modified. ClearUpdateFlags resets the product's own flags and the modified
''' flag of its attribute-type container together.
''' </summary>
Public Class Product
  Inherits JTObject

#Region " Enumerations "

  Friend Enum ProductConditionalFieldUpdateFlags_Enum As Int32
    ''' <summary>
    ''' Each flag is a separate bit (1, 2 and 4), so several can be set at once.
    ''' </summary>
    cfufName = 1
    cfufVariantCount = 2

    cfufPostUltimate_Product = 4
  End Enum

#End Region


#Region " Member variables "

  Private m_productId As Int32
  Private m_productName As String
  Private m_isInactive As Boolean
  Private m_productLineId As Int32
  Private m_productLineName As String
  Private m_productFamilyId As Int32
  Private m_productFamilyName As String
  Private m_unitOfMeasureId As Int32
  Private m_unitOfMeasureName As String
  Private m_variantCount As Int32

  ''' <summary>
  ''' The container is created empty along with the product, so a new product's container reports no
  ''' modification.
  ''' </summary>
  Private m_ProductAttributeTypes As New ProductAttributeTypeContainer

#End Region

  ''' <summary>
  ''' This method is not declared Overrides, so it runs only when called through a Product-typed
  ''' reference; a call through a JTObject-typed reference reaches just the base method.
  ''' </summary>
  Friend Sub ClearUpdateFlags()
    MyBase.ClearUpdateFlags()
    If ProductAttributeTypes IsNot Nothing Then
      ProductAttributeTypes.ClearUpdateFlags()
    End If
  End Sub

  ''' <summary>
  ''' The argument order puts variantCount_ before the unit-of-measure pair, which differs from the
  ''' field order; nothing here sets update flags.
  ''' </summary>
  Friend Sub New(ByVal productId_ As Int32, ByVal productName_ As String, ByVal productLineId_ As Int32, ByVal productLineName_ As String, ByVal productFamilyId_ As Int32, ByVal productFamilyName_ As String, ByVal variantCount_ As Int32, ByVal unitOfMeasureId_ As Int32, ByVal unitOfMeasureName_ As String, ByVal isInactive_ As Boolean)
    MyBase.New()
    m_productId = productId_
    m_productName = productName_
    m_productFamilyId = productFamilyId_
    m_productFamilyName = productFamilyName_
    m_productLineId = productLineId_
    m_productLineName = productLineName_
    m_variantCount = variantCount_
    m_unitOfMeasureId = unitOfMeasureId_
    m_unitOfMeasureName = unitOfMeasureName_
    m_isInactive = isInactive_
  End Sub

  Public ReadOnly Property VariantCount() As Int32
    Get
      Return m_variantCount
    End Get
  End Property

  Friend Sub SetVariantCount(ByVal value As Int32)
    ' Follows the same pattern as SetName: any call sets the variant-count flag, even when the
    ' value is unchanged.
    UpdateFlags.AddUpdateFlag(ProductConditionalFieldUpdateFlags_Enum.cfufVariantCount)
    m_variantCount = value
  End Sub

  Public ReadOnly Property ProductId() As Int32
    Get
      Return m_productId
    End Get
  End Property

  Friend Sub SetProductId(ByVal productId_ As Int32)
    ' Changes the id without recording an update flag, unlike SetName.
    m_productId = productId_
  End Sub

  Public ReadOnly Property ProductLineId() As Int32
    Get
      Return m_productLineId
    End Get
  End Property

  Friend Sub SetProductLineId(ByVal productLineId_ As Int32)
    m_productLineId = productLineId_
  End Sub

  Public ReadOnly Property ProductLineName() As String
    Get
      Return m_productLineName
    End Get
  End Property

  Friend Sub SetProductLineName(ByVal productLineName_ As String)
    m_productLineName = productLineName_
  End Sub

  Public ReadOnly Property ProductFamilyId() As Int32
    Get
      Return m_productFamilyId
    End Get
  End Property

  Friend Sub SetProductFamilyId(ByVal productFamilyId_ As Int32)
    m_productFamilyId = productFamilyId_
  End Sub

  Public ReadOnly Property ProductFamilyName() As String
    Get
      Return m_productFamilyName
    End Get
  End Property

  Friend Sub SetProductFamilyName(ByVal productFamilyName_ As String)
    m_productFamilyName = productFamilyName_
  End Sub

  Public ReadOnly Property UnitOfMeasureId() As Int32
    Get
      Return m_unitOfMeasureId
    End Get
  End Property

  Friend Sub SetUnitOfMeasureId(ByVal unitOfMeasureId_ As Int32)
    m_unitOfMeasureId = unitOfMeasureId_
  End Sub

  Public ReadOnly Property UnitOfMeasureName() As String
    Get
      Return m_unitOfMeasureName
    End Get
  End Property

  Friend Sub SetUnitOfMeasureName(ByVal unitOfMeasureName_ As String)
    m_unitOfMeasureName = unitOfMeasureName_
  End Sub

  Public ReadOnly Property ProductName() As String
    Get
      Return m_productName
    End Get
  End Property

  Friend Sub SetName(ByVal value As String)
    ' Marks the name as changed without comparing it to the old value, so setting the same name
    ' still flags it.
    UpdateFlags.AddUpdateFlag(ProductConditionalFieldUpdateFlags_Enum.cfufName)
    m_productName = value
  End Sub

  Public ReadOnly Property ProductAttributeTypes() As ProductAttributeTypeContainer
    Get
      Return m_ProductAttributeTypes
    End Get
  End Property

  Public ReadOnly Property IsInactive() As Boolean
    Get
      Return m_isInactive
    End Get
  End Property

End Class
