' Holds one entry of an inventory count: a quantity and count type, plus the item identified by
' serial number name, serial number id or purchase product variant id. Public code has two ways to
' build one. The name-keyed constructor is for changing an existing entry. The id-keyed
' constructor is for first-time creation and records in IdTypeOnCreate which kind of id it was
' given. Nearly every value is read-only to callers and is filled by Friend Set methods, which
' record no change flag. Only the Location setter marks a flag in the UpdateFlags inherited from
' JTObject.
Option Strict On


Public Class InventoryCountDetail
    Inherits JTObject

    Private m_location As String
    Private m_countType As String
    Private m_quantity As Decimal
    Private m_purchaseProductVariantId As Integer
    Private m_purchaseProductVariantName As String
    Private m_purchaseProductId As Integer
    Private m_purchaseProductName As String
    Private m_serialNumberName As String
    ''' <summary>
    ''' Nothing unless a serial number id is supplied, so the name-keyed and variant-id paths both
    ''' leave SerialNumberId as Nothing.
    ''' </summary>
    Private m_serialNumberId As Integer?
    ''' <summary>
    ''' Nullable so an unassigned id can be told apart internally, although the Id property hides
    ''' this by returning Guid.Empty.
    ''' </summary>
    Private m_id As Guid?
    Private m_countedBy As String
    Private m_countTimestamp As DateTime
    Private m_inventoryCountId As Integer
    ''' <summary>
    ''' Set only by the id-keyed constructor, so Nothing marks an object built any other way.
    ''' </summary>
    Private m_idTypeOnCreate As IdType_Enum?

    ''' <summary>
    ''' Leaves every field at its default so internal code can fill it through the Set methods
    ''' without touching any update flag.
    ''' </summary>
    Friend Sub New()
    End Sub

    'this form is used to modify only, is keyed by name
    Public Sub New(ByVal inventoryCountId_ As Integer, ByVal serialNumberName_ As String, ByVal quantity_ As Decimal, ByVal countType_ As String)
        m_inventoryCountId = inventoryCountId_
        m_quantity = quantity_
        m_countType = countType_
        ' The name is the only key set here, so PurchaseProductVariantId reads 0 and
        ' SerialNumberId stays Nothing.
        m_serialNumberName = serialNumberName_
    End Sub

    'is used to initialize the location for the first time, and has serialized or unserialized id available
    Public Sub New(ByVal inventoryCountId_ As Integer, ByVal id_ As Integer, ByVal idType_ As IdType_Enum, ByVal quantity_ As Decimal, ByVal countType_ As String)
        m_inventoryCountId = inventoryCountId_
        m_quantity = quantity_
        m_countType = countType_
        ' The id goes into exactly one field chosen by idType_. For example, SerialNumber_IdType
        ' with id_ = 42 gives SerialNumberId = 42 and leaves PurchaseProductVariantId at 0.
        Select Case idType_
            Case IdType_Enum.PurchaseProductVariant_IdType
                m_purchaseProductVariantId = id_
            Case IdType_Enum.SerialNumber_IdType
                m_serialNumberId = id_
            Case Else
                ' An IdType_Enum variable can hold any Integer, so values other than 1 or 2 reach
                ' this branch, and the constructor throws before returning an object.
                Throw New Exception("Invalid IdType=" & idType_.ToString)
        End Select
        ' Placed after the Select so it is only recorded for an id kind that was accepted.
        m_idTypeOnCreate = idType_
    End Sub

    Public Property Location() As String
        Get
            Return m_location
        End Get
        Set(ByVal value As String)
            m_location = value
            ' The flag is added on every assignment, including one that repeats the current value.
            UpdateFlags.AddUpdateFlag(InventoryCountDetailConditionalFieldUpdateFlags_Enum.cfufLocation)
        End Set
    End Property

    Public ReadOnly Property CountType() As String
        Get
            Return m_countType
        End Get
    End Property

    Friend Sub SetCountType(ByVal value As String)
        m_countType = value
    End Sub

    Public ReadOnly Property Quantity() As Decimal
        Get
            Return m_quantity
        End Get
    End Property

    Friend Sub SetQuantity(ByVal value As Decimal)
        m_quantity = value
    End Sub

    Public ReadOnly Property PurchaseProductVariantId() As Integer
        Get
            Return m_purchaseProductVariantId
        End Get
    End Property

    Friend Sub SetPurchaseProductVariantId(ByVal value As Integer)
        m_purchaseProductVariantId = value
    End Sub

    Public ReadOnly Property PurchaseProductVariantName() As String
        Get
            Return m_purchaseProductVariantName
        End Get
    End Property

    Friend Sub SetPurchaseProductVariantName(ByVal value As String)
        m_purchaseProductVariantName = value
    End Sub

    Public ReadOnly Property PurchaseProductId() As Integer
        Get
            Return m_purchaseProductId
        End Get
    End Property

    Friend Sub SetPurchaseProductId(ByVal value As Integer)
        m_purchaseProductId = value
    End Sub

    Public ReadOnly Property PurchaseProductName() As String
        Get
            Return m_purchaseProductName
        End Get
    End Property

    Friend Sub SetPurchaseProductName(ByVal value As String)
        m_purchaseProductName = value
    End Sub

    Public ReadOnly Property CountedBy() As String
        Get
            Return m_countedBy
        End Get
    End Property

    Friend Sub SetCountedBy(ByVal value As String)
        m_countedBy = value
    End Sub

    Public ReadOnly Property CountTimestamp() As DateTime
        Get
            Return m_countTimestamp
        End Get
    End Property

    Friend Sub SetCountTimestamp(ByVal value As DateTime)
        m_countTimestamp = value
    End Sub

    Public ReadOnly Property Id() As Guid
        Get
            ' Returns Guid.Empty until SetId has been called.
            Return m_id.GetValueOrDefault
        End Get
    End Property

    Friend Sub SetId(ByVal id_ As Guid)
        m_id = id_
    End Sub

    Public ReadOnly Property SerialNumberName() As String
        Get
            Return m_serialNumberName
        End Get
    End Property

    Friend Sub SetSerialNumberName(ByVal value As String)
        m_serialNumberName = value
    End Sub

    Public ReadOnly Property SerialNumberId() As Integer?
        Get
            Return m_serialNumberId
        End Get
    End Property

    Friend Sub SetSerialNumberId(ByVal value As Integer?)
        m_serialNumberId = value
    End Sub

    Public ReadOnly Property InventoryCountId() As Integer
        Get
            Return m_inventoryCountId
        End Get
    End Property

    Friend Sub SetInventoryCountId(ByVal value As Integer)
        m_inventoryCountId = value
    End Sub

#If True Then
    Friend ReadOnly Property IdTypeOnCreate() As IdType_Enum?
        Get
            Return m_idTypeOnCreate
        End Get
    End Property
#End If

    Public Enum IdType_Enum As Integer
        PurchaseProductVariant_IdType = 1
        SerialNumber_IdType = 2
    End Enum

    ''' <summary>
    ''' Each value is a distinct power of two so that several flags can be held together in one set.
    ''' </summary>
    Friend Enum InventoryCountDetailConditionalFieldUpdateFlags_Enum As Integer
        cfufLocation = 1
        cfufCountType = 2
        cfufQuantity = 4
        cfufPostUltimate_InventoryCountDetail = 8
    End Enum

End Class
