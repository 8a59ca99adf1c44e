''' <summary>
''' Represents a quantity adjustment against a serial number, with a date and a description, and
''' tracks which of those the caller changed. The Quantity, Description and AdjustmentDate setters
''' each add a bit from RemnantConditionalFieldUpdateFlags_Enum to UpdateFlags, and the matching
''' Modified properties read that bit back. Changes to the serial number are reported by that
''' object's own dirty state. The public constructor reads its integer one of two ways, depending on
''' the Boolean passed with it.
''' </summary>
Public Class SerialNumberInventoryAdjustment
    Inherits JTObject

#Region " Class Global Variables "

    Private m_serialNumberInventoryAdjustmentId As Integer
    Private m_quantity As Decimal
    Private m_adjustmentDate As Date
    Private m_description As String
    Private m_serialNumber As SerialNumber

#End Region

#Region " Friend Enums "

    ''' <summary>
    ''' Distinct bits; changing the date and the quantity together sets 2 Or 4 = 6.
    ''' </summary>
    Friend Enum RemnantConditionalFieldUpdateFlags_Enum
        cfufDescription = 1
        cfufAdjustmentDate = 2
        cfufQuantity = 4
        cfufPostUltimate_PurchaseOrder = 8
    End Enum

#End Region

    ''' <summary>
    ''' Assigns fields directly, so no flags are raised.
    ''' </summary>
    Friend Sub New(ByVal serialNumberInventoryAdjustmentId_ As Integer, ByVal adjustmentDate_ As Date, ByVal quantity_ As Decimal, ByVal description_ As String, ByVal serialNumber_ As SerialNumber)
        m_serialNumberInventoryAdjustmentId = serialNumberInventoryAdjustmentId_
        m_description = description_
        m_adjustmentDate = adjustmentDate_
        m_serialNumber = serialNumber_
        m_quantity = quantity_
    End Sub

    Public Sub New(ByVal serialNumberInventoryAdjustmentOrSerialNumberId_ As Integer, ByVal isNewSerialNumberInventoryAdjustment_ As Boolean)
        ' When the Boolean is True the integer is a serial number id, giving adjustment id 0 and
        ' SerialNumber(id); when it is False the integer is the adjustment id and SerialNumber
        ' gets 0. For example (42, True) gives adjustment 0 with SerialNumber(42), and (42, False)
        ' gives adjustment 42 with SerialNumber(0). The date is Now, including the time of day.
        Me.New(IIFG(isNewSerialNumberInventoryAdjustment_, 0, serialNumberInventoryAdjustmentOrSerialNumberId_), Now, 0D, "", New SerialNumber(IIFG(isNewSerialNumberInventoryAdjustment_, serialNumberInventoryAdjustmentOrSerialNumberId_, 0)))
    End Sub

    Public Property Quantity As Decimal
        Get
            Return m_quantity
        End Get
        Set(value As Decimal)
            ' Every assignment flags the quantity, even an unchanged value.
            Me.UpdateFlags.AddUpdateFlag(RemnantConditionalFieldUpdateFlags_Enum.cfufQuantity)
            m_quantity = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedQuantity As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(RemnantConditionalFieldUpdateFlags_Enum.cfufQuantity)
        End Get
    End Property

    Public ReadOnly Property SerialNumberInventoryAdjustmentId As Integer
        Get
            Return m_serialNumberInventoryAdjustmentId
        End Get
    End Property
    ''' <summary>
    ''' Sets the id without raising a flag.
    ''' </summary>
    Friend Sub SetSerialNumberInventoryAdjustmentId(ByVal serialNumberInventoryAdjustmentId_ As Integer)
        m_serialNumberInventoryAdjustmentId = serialNumberInventoryAdjustmentId_
    End Sub

    Public Property Description As String
        Get
            Return m_description
        End Get
        Set(value As String)
            Me.UpdateFlags.AddUpdateFlag(RemnantConditionalFieldUpdateFlags_Enum.cfufDescription)
            m_description = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedDescription As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(RemnantConditionalFieldUpdateFlags_Enum.cfufDescription)
        End Get
    End Property

    Public ReadOnly Property SerialNumber As SerialNumber
        Get
            Return m_serialNumber
        End Get
    End Property
    Friend ReadOnly Property ModifiedSerialNumber As Boolean
        Get
            If Not Me.SerialNumber Is Nothing Then
                ' Returns False when there is no SerialNumber; otherwise any of the five dirty
                ' checks makes it True.
                Return Me.SerialNumber.ModifiedBatchNumber Or _
                        Me.SerialNumber.ModifiedDescription Or _
                        Me.SerialNumber.ModifiedInventoryLocation Or _
                        Me.SerialNumber.ModifiedSerialNumberName Or _
                        Me.SerialNumber.CustomFieldValues.Modified
            End If
        End Get
    End Property
    ''' <summary>
    ''' Swaps the serial number without raising a flag.
    ''' </summary>
    Friend Sub SetSerialNumber(ByVal serialNumber_ As SerialNumber)
        m_serialNumber = serialNumber_
    End Sub

    Public Property AdjustmentDate As Date
        Get
            Return m_adjustmentDate
        End Get
        Set(value As Date)
            m_adjustmentDate = value
            ' Flagged after assignment; reassigning the same date still counts as modified.
            Me.UpdateFlags.AddUpdateFlag(RemnantConditionalFieldUpdateFlags_Enum.cfufAdjustmentDate)
        End Set
    End Property
    Friend ReadOnly Property ModifiedAdjustmentDate As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(RemnantConditionalFieldUpdateFlags_Enum.cfufAdjustmentDate)
        End Get
    End Property

End Class
