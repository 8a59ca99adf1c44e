''' <summary>
''' Represents the assignment of a <see cref="PriceList">PriceList</see> to a given <see cref="Account">Account</see>
''' </summary>
Public Class AccountPriceList

   ''' <summary>
   ''' Does not inherit JTObject, so each constructor must create its own UpdateFlags; without it
   ''' the first setter or Modified* read would dereference Nothing.
   ''' </summary>
   Friend Sub New(accountId_ As Int32, accountName_ As String, priceList_ As PriceList)
      m_updateFlags = New UpdateFlags()

      m_accountId = accountId_
      m_priceList = priceList_
      m_accountName = accountName_
   End Sub

   ''' <summary>
   ''' Wraps the id in a new PriceList whose other arguments are an empty string, Nothing and False,
   ''' so only the id is meaningful; AccountName stays Nothing on this path.
   ''' </summary>
   Public Sub New(accountId_ As Int32, priceListId_ As Int32)
      m_updateFlags = New UpdateFlags()

      m_accountId = accountId_
      m_priceList = New PriceList(priceListId_, "", Nothing, False)

   End Sub

#Region "Update flags"
   ''' <summary>
   ''' Resets every bit in this object's own flags; there is no nested object to clear.
   ''' </summary>
   Friend Sub ClearUpdateFlags()
      UpdateFlags.ClearUpdateFlags()
   End Sub

   Friend ReadOnly Property UpdateFlags As UpdateFlags
      Get
         Return m_updateFlags
      End Get
   End Property

   ''' <summary>
   ''' Each of the three Modified* checks tests a single bit, so it stays correct when other
   ''' properties changed as well.
   ''' </summary>
   Friend ReadOnly Property ModifiedTaxPercent As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AccountPriceListConditionalFieldUpdateFlags_Enum.cfufTaxPercent))
      End Get
   End Property

   Friend ReadOnly Property ModifiedIsInactive As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AccountPriceListConditionalFieldUpdateFlags_Enum.cfufIsInactive))
      End Get
   End Property

   Friend ReadOnly Property ModifiedDiscountPercent As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AccountPriceListConditionalFieldUpdateFlags_Enum.cfufDiscountPercent))
      End Get
   End Property
#End Region

   Private m_priceList As PriceList
   Private m_accountId As Int32
   Private m_accountName As String
   Private m_taxPercent As Decimal?
   Private m_discountPercent As Decimal?
   Private m_isInactive As Boolean

   Private m_updateFlags As UpdateFlags

   ''' <summary>
   ''' Gets the price list
   ''' </summary>
   Public ReadOnly Property PriceList As PriceList
      Get
         Return m_priceList
      End Get
   End Property

   Public ReadOnly Property AccountId As Int32
      Get
         Return m_accountId
      End Get
   End Property


   Public ReadOnly Property AccountName As String
      Get
         Return m_accountName
      End Get
   End Property

   ''' <summary>
   ''' TaxPercent and DiscountPercent are nullable, so assigning Nothing is a flagged change that
   ''' clears the value rather than leaving the field out.
   ''' </summary>
   Public Property TaxPercent As Decimal?
      Get
         Return m_taxPercent
      End Get
      Set(value As Decimal?)
         UpdateFlags.AddUpdateFlag(CInt(AccountPriceListConditionalFieldUpdateFlags_Enum.cfufTaxPercent))
         m_taxPercent = value
      End Set
   End Property

   Public Property DiscountPercent As Decimal?
      Get
         Return m_discountPercent
      End Get
      Set(value As Decimal?)
         UpdateFlags.AddUpdateFlag(CInt(AccountPriceListConditionalFieldUpdateFlags_Enum.cfufDiscountPercent))
         m_discountPercent = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets whether this account list price list is inactive
   ''' </summary>
   Public Property IsInactive As Boolean
      Get
         Return m_isInactive
      End Get
      Set(value As Boolean)
         UpdateFlags.AddUpdateFlag(CInt(AccountPriceListConditionalFieldUpdateFlags_Enum.cfufIsInactive))
         m_isInactive = value
      End Set
   End Property

   ''' <summary>
   ''' One power of two per settable property: setting tax and inactive marks 1 and 4, together 5.
   ''' cfufPostUltimate_AccountPriceList is the next bit, 8, and no property here sets it.
   ''' </summary>
   Friend Enum AccountPriceListConditionalFieldUpdateFlags_Enum
      cfufTaxPercent = 1
      cfufDiscountPercent = 2
      cfufIsInactive = 4
      cfufPostUltimate_AccountPriceList = 8
   End Enum
End Class
