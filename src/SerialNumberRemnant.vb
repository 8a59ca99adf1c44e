''' <summary>
''' Holds a remnant record linked to a parent serial number id, with its own id, unit cost, creation
''' date, quantity, serial number and measurements. The Quantity, UnitCost and CreationDate setters
''' add bits from RemnantConditionalFieldUpdateFlags_Enum to UpdateFlags, and the Modified
''' properties read them back. Serial number and measurement changes come from those objects' own
''' dirty state. ParentSerialNumberId is fixed at construction and has no setter.
''' </summary>
Public Class SerialNumberRemnant
    Inherits JTObject

#Region " Class Global Variables "

    Private m_quantity As Decimal
    Private m_serialNumberRemnantId As Integer
    Private m_parentSerialNumberId As Integer
    Private m_creationDate As Date
    Private m_unitCost As Decimal
    Private m_serialNumber As SerialNumber
    Private m_measurements As New MeasurementContainer

#End Region

#Region " Friend Enums "

    ''' <summary>
    ''' Distinct bits; changing unit cost and quantity together sets 1 Or 4 = 5.
    ''' </summary>
    Friend Enum RemnantConditionalFieldUpdateFlags_Enum
        cfufUnitCost = 1
        cfufCreationDate = 2
        cfufQuantity = 4
        cfufPostUltimate_PurchaseOrder = 8
    End Enum

#End Region

    ''' <summary>
    ''' Direct assignment with no flags raised.
    ''' </summary>
    Friend Sub New(ByVal serialNumberRemnantId_ As Integer, ByVal parentSerialNumberId_ As Integer, ByVal unitCost_ As Decimal, ByVal creationDate_ As Date, ByVal serialNumber_ As SerialNumber, ByVal quantity_ As Decimal)
        m_serialNumberRemnantId = serialNumberRemnantId_
        m_parentSerialNumberId = parentSerialNumberId_
        m_unitCost = unitCost_
        m_creationDate = creationDate_
        m_serialNumber = serialNumber_
        m_quantity = quantity_
    End Sub

    Public Sub New(ByVal parentOrSerialNumberRemnantId_ As Integer, ByVal isParentSerialNumberId_ As Boolean)
        ' The Boolean chooses which slot the integer fills: (7, True) gives remnant id 0 and
        ' parent 7, while (7, False) gives remnant id 7 and parent 0. The other values default to
        ' zero cost and quantity, today's date with no time part, and a new SerialNumber.
        Me.New(IIFG(isParentSerialNumberId_, 0, parentOrSerialNumberRemnantId_), IIFG(isParentSerialNumberId_, parentOrSerialNumberRemnantId_, 0), 0D, Now.Date, New SerialNumber, 0D)
    End Sub

    Public Property Quantity As Decimal
        Get
            Return m_quantity
        End Get
        Set(value As Decimal)
            ' The flag is added before storing; any assignment marks the quantity changed.
            Me.UpdateFlags.AddUpdateFlag(RemnantConditionalFieldUpdateFlags_Enum.cfufQuantity)
            m_quantity = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedQuantity As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(RemnantConditionalFieldUpdateFlags_Enum.cfufQuantity)
        End Get
    End Property

    Public ReadOnly Property SerialNumberRemnantId As Integer
        Get
            Return m_serialNumberRemnantId
        End Get
    End Property
    ''' <summary>
    ''' Sets the id without touching the update flags.
    ''' </summary>
    Friend Sub SetSerialNumberRemnantId(ByVal serialNumberRemnantId_ As Integer)
        m_serialNumberRemnantId = serialNumberRemnantId_
    End Sub

    Public Property UnitCost As Decimal
        Get
            Return m_unitCost
        End Get
        Set(value As Decimal)
            ' Any assignment flags the unit cost, including one that repeats the current value.
            Me.UpdateFlags.AddUpdateFlag(RemnantConditionalFieldUpdateFlags_Enum.cfufUnitCost)
            m_unitCost = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedUnitCost As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(RemnantConditionalFieldUpdateFlags_Enum.cfufUnitCost)
        End Get
    End Property

    Public ReadOnly Property SerialNumber As SerialNumber
        Get
            Return m_serialNumber
        End Get
    End Property
    Friend ReadOnly Property ModifiedSerialNumber As Boolean
        Get
            ' Returns False when there is no SerialNumber; otherwise it is True if any of the five
            ' dirty checks is True.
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
    ''' Replaces the serial number without raising a flag.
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
            Me.UpdateFlags.AddUpdateFlag(RemnantConditionalFieldUpdateFlags_Enum.cfufCreationDate)
        End Set
    End Property
    Friend ReadOnly Property ModifiedCreationDate As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(RemnantConditionalFieldUpdateFlags_Enum.cfufCreationDate)
        End Get
    End Property

    Public ReadOnly Property Measurements As MeasurementContainer
        Get
            Return m_measurements
        End Get
    End Property
    Friend ReadOnly Property ModifiedMeasurements As Boolean
        Get
            ' Reports the measurement container's own dirty flag; the enum has no bit for it.
            Return Measurements.Modified
        End Get
    End Property

    ''' <summary>
    ''' Comes only from the constructors; it is 0 when the public constructor is called with False.
    ''' </summary>
    Public ReadOnly Property ParentSerialNumberId As Integer
        Get
            Return m_parentSerialNumberId
        End Get
    End Property

End Class
