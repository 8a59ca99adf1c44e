''' <summary>
''' Holds one import record (quantity, unit cost, creation date, remnant flag, serial number,
''' measurements) and records which fields the caller changed. Each public setter adds one bit from
''' ImportConditionalFieldUpdateFlags_Enum to UpdateFlags, and the matching friend Modified property
''' tests that bit. ModifiedSerialNumber and ModifiedMeasurements instead defer to the dirty state
''' of the owned objects. Constructors assign fields directly, so constructor values never count as
''' modified.
''' </summary>
Public Class SerialNumberImport
    Inherits JTObject

#Region " Class Global Variables "

    Private m_quantity As Decimal
    Private m_serialNumberImportId As Integer
    Private m_creationDate As Date
    Private m_isRemnant As Boolean
    Private m_unitCost As Decimal
    Private m_serialNumber As SerialNumber
    Private m_measurements As New MeasurementContainer
    Private m_purchaseProductVariantId As Integer
    Private m_purchaseProductId As Integer
    Private m_productAttributeValues As New ProductAttributeValueContainer
    Private m_prepedToCreateByPVId As Boolean

#End Region

#Region " Friend Enums "

    ''' <summary>
    ''' Each value is a separate bit so several can be set at once; changing quantity and unit cost
    ''' sets 4 Or 1 = 5.
    ''' </summary>
    Friend Enum ImportConditionalFieldUpdateFlags_Enum
        cfufUnitCost = 1
        cfufCreationDate = 2
        cfufQuantity = 4
        cfufIsRemnant = 8
        cfufPostUltimate_PurchaseOrder = 16
    End Enum

#End Region

    ''' <summary>
    ''' Bypasses the setters, so no update flags are raised; the purchase product id and attribute
    ''' values are left empty.
    ''' </summary>
    Friend Sub New(ByVal serialNumberImportId_ As Integer, ByVal purchaseProductVariantId_ As Integer, ByVal unitCost_ As Decimal, ByVal creationDate_ As Date, ByVal serialNumber_ As SerialNumber, ByVal quantity_ As Decimal, ByVal isRemnant_ As Boolean)
        m_serialNumberImportId = serialNumberImportId_
        m_purchaseProductVariantId = purchaseProductVariantId_
        m_unitCost = unitCost_
        m_creationDate = creationDate_
        m_serialNumber = serialNumber_
        m_quantity = quantity_
        m_isRemnant = isRemnant_
    End Sub

    Public Sub New(ByVal serialNumberImportId_ As Integer)
        ' Defaults to zero variant id, cost and quantity, today's date with no time part, a new
        ' SerialNumber, and not a remnant.
        Me.New(serialNumberImportId_, 0, 0D, Now.Date, New SerialNumber, 0D, False)
    End Sub

    Public Sub New(ByVal purchaseProductVariant_ As PurchaseProductVariant)
        ' Dereferences the argument immediately, so passing Nothing raises NullReferenceException.
        Me.New(0, purchaseProductVariant_.ProductVariantId, 0D, Now.Date, New SerialNumber, 0D, False)
        ' A zero ProductVariantId means no variant id is available, so the import carries the
        ' product id instead, and each attribute value is copied into its own container.
        If purchaseProductVariant_.ProductVariantId = 0 Then
            m_purchaseProductId = purchaseProductVariant_.ProductId
            For Each productAttributeValue As ProductAttributeValue In purchaseProductVariant_.ProductAttributeValues
                Me.ProductAttributeValues.AddProductAttributeValue(productAttributeValue)
            Next
        Else
            ' Otherwise it marks the import as built from an existing variant id;
            ' PrepedToCreateByPVId reports this choice.
            m_prepedToCreateByPVId = True
            m_purchaseProductVariantId = purchaseProductVariant_.ProductVariantId
        End If
    End Sub

    Public Property Quantity As Decimal
        Get
            Return m_quantity
        End Get
        Set(value As Decimal)
            ' The flag is raised on every assignment, even when the new value equals the old one.
            Me.UpdateFlags.AddUpdateFlag(ImportConditionalFieldUpdateFlags_Enum.cfufQuantity)
            m_quantity = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedQuantity As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(ImportConditionalFieldUpdateFlags_Enum.cfufQuantity)
        End Get
    End Property

    Public ReadOnly Property SerialNumberImportId As Integer
        Get
            Return m_serialNumberImportId
        End Get
    End Property
    ''' <summary>
    ''' Friend setter that raises no update flag, so assigning the id does not mark the record
    ''' changed.
    ''' </summary>
    Friend Sub SetSerialNumberImportId(ByVal serialNumberImportId_ As Integer)
        m_serialNumberImportId = serialNumberImportId_
    End Sub

    Public Property UnitCost As Decimal
        Get
            Return m_unitCost
        End Get
        Set(value As Decimal)
            Me.UpdateFlags.AddUpdateFlag(ImportConditionalFieldUpdateFlags_Enum.cfufUnitCost)
            m_unitCost = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedUnitCost As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(ImportConditionalFieldUpdateFlags_Enum.cfufUnitCost)
        End Get
    End Property

    Public ReadOnly Property SerialNumber As SerialNumber
        Get
            Return m_serialNumber
        End Get
    End Property
    Friend ReadOnly Property ModifiedSerialNumber As Boolean
        Get
            ' With no SerialNumber the getter falls through and returns False. Or evaluates all
            ' five checks, with no short-circuit.
            If Not Me.SerialNumber Is Nothing Then
                Return Me.SerialNumber.ModifiedBatchNumber Or _
                        Me.SerialNumber.ModifiedDescription Or _
                        Me.SerialNumber.ModifiedInventoryLocation Or _
                        Me.SerialNumber.ModifiedSerialNumberName Or _
                        Me.SerialNumber.CustomFieldValues.Modified
            End If
        End Get
    End Property
    ''' <summary>
    ''' Replaces the serial number without raising a flag; later modification checks read the new
    ''' object's own state.
    ''' </summary>
    Friend Sub SetSerialNumber(ByVal serialNumber_ As SerialNumber)
        m_serialNumber = serialNumber_
    End Sub

    Public Property CreationDate As Date
        Get
            Return m_creationDate
        End Get
        Set(value As Date)
            m_creationDate = value
            ' The flag is added after the assignment; any assignment counts as a change.
            Me.UpdateFlags.AddUpdateFlag(ImportConditionalFieldUpdateFlags_Enum.cfufCreationDate)
        End Set
    End Property
    Friend ReadOnly Property ModifiedCreationDate As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(ImportConditionalFieldUpdateFlags_Enum.cfufCreationDate)
        End Get
    End Property

    Public Property IsRemnant As Boolean
        Get
            Return m_isRemnant
        End Get
        Set(value As Boolean)
            m_isRemnant = value
            Me.UpdateFlags.AddUpdateFlag(ImportConditionalFieldUpdateFlags_Enum.cfufIsRemnant)
        End Set
    End Property
    Friend ReadOnly Property ModifiedIsRemnant As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(ImportConditionalFieldUpdateFlags_Enum.cfufIsRemnant)
        End Get
    End Property

    Public ReadOnly Property Measurements As MeasurementContainer
        Get
            Return m_measurements
        End Get
    End Property
    Friend ReadOnly Property ModifiedMeasurements As Boolean
        Get
            ' Delegates to the container's own dirty flag; the enum has no bit for measurements.
            Return Measurements.Modified
        End Get
    End Property

    ''' <summary>
    ''' True only when the PurchaseProductVariant constructor received a nonzero ProductVariantId.
    ''' </summary>
    Friend ReadOnly Property PrepedToCreateByPVId As Boolean
        Get
            Return m_prepedToCreateByPVId
        End Get
    End Property

    ''' <summary>
    ''' Set only by the PurchaseProductVariant constructor when the variant id is zero; otherwise it
    ''' stays 0.
    ''' </summary>
    Friend ReadOnly Property PurchaseProductId As Integer
        Get
            Return m_purchaseProductId
        End Get
    End Property

    Friend ReadOnly Property PurchaseProductVariantId As Integer
        Get
            Return m_purchaseProductVariantId
        End Get
    End Property

    Friend ReadOnly Property ProductAttributeValues As ProductAttributeValueContainer
        Get
            Return m_productAttributeValues
        End Get
    End Property

End Class
