''' <summary>
''' Represents one product attribute type with its id, name, description and custom-sort setting.
''' All values come from the Friend constructor and are read-only to public code; only the id has a
''' Friend setter, and that setter records no update flag.
''' </summary>
Public Class ProductAttributeType
  Inherits JTObject

#Region " Member variables "

  Private m_productAttributeTypeId As Int32
  Private m_productAttributeTypeName As String
  Private m_description As String
  ''' <summary>
  ''' Exposed unchanged through IsCustomSort; this class does no sorting itself.
  ''' </summary>
  Private m_isCustomSort As Boolean

#End Region

  Friend Sub New(ByVal productAttributeTypeid_ As Int32, ByVal productAttributeTypeName_ As String, ByVal description_ As String, ByVal isCustomSort_ As Boolean)
    MyBase.New()
    m_productAttributeTypeId = productAttributeTypeid_
    m_productAttributeTypeName = productAttributeTypeName_
    m_description = description_
    m_isCustomSort = isCustomSort_
  End Sub

  Public ReadOnly Property IsCustomSort() As Boolean
    Get
      Return m_isCustomSort
    End Get
  End Property

  Public ReadOnly Property ProductAttributeTypeId() As Int32
    Get
      Return m_productAttributeTypeId
    End Get
  End Property

  Friend Sub SetProductAttributeTypeId(ByVal productAttributeTypeId_ As Int32)
    m_productAttributeTypeId = productAttributeTypeId_
  End Sub

  Public ReadOnly Property ProductAttributeTypeName() As String
    Get
      Return m_productAttributeTypeName
    End Get
  End Property

  Public ReadOnly Property Description() As String
    Get
      Return m_description
    End Get
  End Property


End Class
