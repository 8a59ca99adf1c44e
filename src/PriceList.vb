''' <summary>
''' Represents a price list with a fixed id and name, plus an inactive flag and an optional default
''' tax percent that callers may change.
''' </summary>
Public Class PriceList
  Inherits JTObject

  Private m_priceListId As Int32
  Private m_priceListName As String
  Private m_isInactive As Boolean
  Private m_defaultTaxPercent As Decimal?

  Public Sub New(ByVal id_ As Int32, ByVal name_ As String, ByVal defaultTaxPercent_ As Decimal?, ByVal isInactive_ As Boolean)
    MyBase.New()
    ' The id goes through SetPriceListId, the Friend setter that is the only way to change the id
    ' after construction.
    SetPriceListId(id_)
    m_priceListName = name_
    IsInactive = isInactive_
    ' Nothing means there is no default tax percent; these setters record no update flags.
    DefaultTaxPercent = defaultTaxPercent_
  End Sub

#Region " Properties "

  Public Property IsInactive() As Boolean
    Get
      Return m_isInactive
    End Get
    Set(ByVal Value As Boolean)
      m_isInactive = Value
    End Set
  End Property

  Public Property DefaultTaxPercent() As Decimal?
    Get
      Return m_defaultTaxPercent
    End Get
    Set(ByVal value As Decimal?)
      m_defaultTaxPercent = value
    End Set
  End Property

  Public ReadOnly Property PriceListId() As Int32
    Get
      Return m_priceListId
    End Get
  End Property

  Friend Sub SetPriceListId(ByVal id_ As Int32)
    m_priceListId = id_
  End Sub

  Public ReadOnly Property PriceListName() As String
    Get
      Return m_priceListName
    End Get
  End Property

#End Region

End Class
