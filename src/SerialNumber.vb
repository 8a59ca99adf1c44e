''' <summary>
''' Holds one serial number record. Its name, inventory location, batch number and description are
''' editable, and each edit flags a bit in the inherited UpdateFlags. Product, variant, quantity,
''' unit of measure, measurement description, source and remnant type can change only through Friend
''' Set methods, which raise no flags. PurchaseOrderReceipt.ModifiedSerialNumber combines the four
''' Modified properties here with CustomFieldValues.Modified. Setting InventoryLocationId publicly
''' clears the stored location name, while SetInventoryLocation stores the id and name together
''' without a flag.
''' </summary>
Public Class SerialNumber
    Inherits HasCustomFieldValues


    Public Enum RemnantType_Enum
        NotRemnant = 1 'Not a remnant in the OH simialar to the "Received" status, except that these records aren't refrenced directly in the OH, rather through measurements
        Remnant = 2 ' Derived from material that was originally in the OH, for instance, two portions of a SN produced when one remnant of a serialized piece is cut with another
        Import = 3 'The serial number was not produced in the shop itself.  Remnants created fromt he imports can be NotRemnant or Remant
    End Enum
    Public Enum SerialNumberSourceType_Enum
        Received = 1
        Unreceived = 2
        Remnant = 3
        Import = 4
    End Enum

    Friend Enum SerialNumberConditionalFieldUpdateFlags_Enum
        ''' <summary>
        ''' Distinct powers of two (1, 2, 4, 8, 16), so each editable field has its own bit.
        ''' </summary>
        cfufSerialNumberName = 1
        cfufInventoryLocation = 2
        cfufBatchNumber = 4
        cfufDescription = 8
        cfufPostUltimate_SerialNumber = 16
    End Enum


#Region "fields"
    Private m_serialNumberId As Integer

    '  Conditionally-updated fields
    Private m_serialNumberName As String
    ''' <summary>
    ''' Nullable, so Nothing is an allowed location, both from SetInventoryLocation and from the
    ''' public setter.
    ''' </summary>
    Private m_inventoryLocationId As Integer?
    ''' <summary>
    ''' Filled only by SetInventoryLocation and reset to Nothing by the public InventoryLocationId
    ''' setter.
    ''' </summary>
    Private m_inventoryLocationName As String
    Private m_batchNumber As String
    Private m_description As String

    '  Non-updatable fields
    Private m_purchaseProductId As Integer
    Private m_purchaseProductName As String
    Private m_quantity As Decimal
    Private m_measurementDescription As String
    Private m_purchaseProductVariantId As Integer
    Private m_purchaseProductVariantName As String
    Private m_unitOfMeasureId As Integer
    Private m_unitOfMeasureName As String
    ''' <summary>
    ''' Created with the object and never reassigned here, so Measurements is never Nothing; it
    ''' starts empty.
    ''' </summary>
    Private m_measurements As New ReadonlyMeasurementContainer
    ''' <summary>
    ''' This field and m_remnantType default to 0, which matches no member of either enum because
    ''' both enums start at 1. They stay at 0 until their Friend setters run.
    ''' </summary>
    Private m_serialNumberSourceType As SerialNumberSourceType_Enum
    Private m_serialNumberSourceId As Integer
    Private m_remnantType As RemnantType_Enum
#End Region

    '  Constructor
    Public Sub New(ByVal serialNumberId_ As Integer)
        ' Uses the Friend setter, so no flag is raised. The parameterless constructor leaves the
        ' id at 0 and every other field at its default.
        SetSerialNumberId(serialNumberId_)
    End Sub
    Public Sub New()
    End Sub

    '  Conditionally-updated properties
    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal value As String)
            ' Like the other editable setters, this flags the field even when the new value equals
            ' the old one.
            UpdateFlags.AddUpdateFlag(SerialNumberConditionalFieldUpdateFlags_Enum.cfufDescription)
            m_description = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedDescription() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(SerialNumberConditionalFieldUpdateFlags_Enum.cfufDescription)
        End Get
    End Property
    Public Property BatchNumber() As String
        Get
            Return m_batchNumber
        End Get
        Set(ByVal value As String)
            UpdateFlags.AddUpdateFlag(SerialNumberConditionalFieldUpdateFlags_Enum.cfufBatchNumber)
            m_batchNumber = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedBatchNumber() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(SerialNumberConditionalFieldUpdateFlags_Enum.cfufBatchNumber)
        End Get
    End Property
    Public ReadOnly Property SerialNumberId() As Integer
        Get
            Return m_serialNumberId
        End Get
    End Property

    Friend Sub SetSerialNumberId(ByVal serialNumberId_ As Integer)
        m_serialNumberId = serialNumberId_
    End Sub
    Public Property SerialNumberName() As String
        Get
            Return m_serialNumberName
        End Get
        Set(ByVal value As String)
            UpdateFlags.AddUpdateFlag(SerialNumberConditionalFieldUpdateFlags_Enum.cfufSerialNumberName)
            m_serialNumberName = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedSerialNumberName() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(SerialNumberConditionalFieldUpdateFlags_Enum.cfufSerialNumberName)
        End Get
    End Property

    Public ReadOnly Property PurchaseProductId() As Integer
        Get
            Return m_purchaseProductId
        End Get
    End Property
    Public ReadOnly Property PurchaseProductName() As String
        Get
            Return m_purchaseProductName
        End Get
    End Property

    ''' <summary>
    ''' Sets the id and name together without a flag. These fields have no Modified counterpart, so
    ''' changing them is not tracked.
    ''' </summary>
    Friend Sub SetPurchaseProduct(ByVal purchaseproductId_ As Integer, ByVal purchaseProductName_ As String)
        m_purchaseProductId = purchaseproductId_
        m_purchaseProductName = purchaseProductName_
    End Sub

    Public ReadOnly Property PurchaseProductVariantId() As Integer
        Get
            Return m_purchaseProductVariantId
        End Get
    End Property
    Public ReadOnly Property PurchaseProductVariantName() As String
        Get
            Return m_purchaseProductVariantName
        End Get
    End Property

    Friend Sub SetProductVariant(ByVal purchaseProductVariantId_ As Integer, ByVal purchaseProductVariantName_ As String)
        m_purchaseProductVariantId = purchaseProductVariantId_
        m_purchaseProductVariantName = purchaseProductVariantName_
    End Sub

    Public ReadOnly Property Quantity() As Decimal
        Get
            Return m_quantity
        End Get
    End Property

    ''' <summary>
    ''' The public Quantity is read-only and untracked, so this is the only way to change it.
    ''' </summary>
    Friend Sub SetQuantity(ByVal quantity_ As Decimal)
        m_quantity = quantity_
    End Sub

    Public ReadOnly Property MeasurementDescription() As String
        Get
            Return m_measurementDescription
        End Get
    End Property

    Friend Sub SetMeasurementDescription(ByVal measurementDescription_ As String)
        m_measurementDescription = measurementDescription_
    End Sub

    Public ReadOnly Property Measurements() As ReadonlyMeasurementContainer
        Get
            Return m_measurements
        End Get
    End Property

    Public ReadOnly Property UnitOfMeasureId() As Integer
        Get
            Return m_unitOfMeasureId
        End Get
    End Property
    Public ReadOnly Property UnitOfMeasureName() As String
        Get
            Return m_unitOfMeasureName
        End Get
    End Property

    Friend Sub SetUnitOfMeasure(ByVal unitOfMeasureId_ As Integer, ByVal unitOfMeasureName_ As String)
        m_unitOfMeasureId = unitOfMeasureId_
        m_unitOfMeasureName = unitOfMeasureName_
    End Sub

    Public Property InventoryLocationId() As Integer?
        Get
            Return m_inventoryLocationId
        End Get
        Set(ByVal value As Integer?)
            UpdateFlags.AddUpdateFlag(SerialNumberConditionalFieldUpdateFlags_Enum.cfufInventoryLocation)
            m_inventoryLocationId = value
            ' Clears the name, so InventoryLocationName reads Nothing until SetInventoryLocation
            ' supplies a name for the new id.
            m_inventoryLocationName = Nothing
        End Set
    End Property
    Public ReadOnly Property InventoryLocationName() As String
        Get
            Return m_inventoryLocationName
        End Get
    End Property
    Friend ReadOnly Property ModifiedInventoryLocation() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(SerialNumberConditionalFieldUpdateFlags_Enum.cfufInventoryLocation)
        End Get
    End Property

    Friend Sub SetInventoryLocation(ByVal inventoryLocationId_ As Integer?, ByVal inventoryLocationName_ As String)
        ' Does not raise cfufInventoryLocation, so loading a location here leaves
        ' ModifiedInventoryLocation unaffected.
        m_inventoryLocationId = inventoryLocationId_
        m_inventoryLocationName = inventoryLocationName_
    End Sub
    Public ReadOnly Property SerialNumberSourceType() As SerialNumberSourceType_Enum
        Get
            Return m_serialNumberSourceType
        End Get
    End Property
    Friend Sub SetSerialNumberSourceType(ByVal serialNumberSourceType_ As SerialNumberSourceType_Enum)
        m_serialNumberSourceType = serialNumberSourceType_
    End Sub
    Public ReadOnly Property SerialNumberSourceId() As Integer
        Get
            Return m_serialNumberSourceId
        End Get
    End Property
    Friend Sub SetSerialNumberSourceId(ByVal serialNumberSourceId_ As Integer)
        m_serialNumberSourceId = serialNumberSourceId_
    End Sub
    Public ReadOnly Property RemnantType() As RemnantType_Enum
        Get
            Return m_remnantType
        End Get
    End Property
    Friend Sub SetRemnantType(ByVal remnantType_ As RemnantType_Enum)
        m_remnantType = remnantType_
    End Sub
End Class
