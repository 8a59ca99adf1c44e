''' <summary>
''' Holds a unit of measure's name, measurement label and quantity, divisor, multiplier and sequence
''' number. Every value except the id is set through a friend Set method, so outside the assembly
''' the type is read-only. Each Set method adds its bit from
''' UnitOfMeasureConditionalFieldUpdateFlags_Enum to UpdateFlags before storing the value.
''' </summary>
Public Class UnitOfMeasure
    Inherits JTObject

#Region " Class Global Variables "
    Private m_unitOfMeasureId As Integer
    Private m_unitOfMeasureName As String
    Private m_measurementLabel As String
    Private m_measurementQuantity As Integer
    Private m_seqNum As Integer
    Private m_divisor As Decimal
    Private m_multiplier As Decimal


#End Region

#Region " Friend Enums "


    'These are the conditional fields for the builtInFieldValues.
    'NOTE: When adding a new entry make sure to renumber the Post Ultimate flag accordingly
    Friend Enum UnitOfMeasureConditionalFieldUpdateFlags_Enum As Integer
        ''' <summary>
        ''' Powers of two, one per field; setting the name and the divisor gives 1 Or 8 = 9.
        ''' </summary>
        cfufName = 1
        cfufMeasurementLabel = 2
        cfufMeasurementQuantity = 4
        cfufDivisor = 8
        cfufMultiplier = 16
        cfufSeqNum = 32
        cfufPostUltimate_UnitOfMeasure = 64
    End Enum

#End Region

    Public Sub New(ByVal unitOfMeasureId_ As Integer)
        ' Only the id is set: the strings stay Nothing, the numbers stay zero, and no flags are
        ' raised.
        m_unitOfMeasureId = unitOfMeasureId_
    End Sub

    Public ReadOnly Property MeasurementLabel As String
        Get
            Return m_measurementLabel
        End Get
    End Property
    Friend Sub SetMeasurementLabel(ByVal value As String)
        ' Any call flags the label, even one with the current value.
        Me.UpdateFlags.AddUpdateFlag(UnitOfMeasureConditionalFieldUpdateFlags_Enum.cfufMeasurementLabel)
        m_measurementLabel = value
    End Sub


    Public ReadOnly Property MeasurementQuantity As Integer
        Get
            Return m_measurementQuantity
        End Get
    End Property
    Friend Sub SetMeasurementQuantity(ByVal value_ As Integer)
        Me.UpdateFlags.AddUpdateFlag(UnitOfMeasureConditionalFieldUpdateFlags_Enum.cfufMeasurementQuantity)
        m_measurementQuantity = value_
    End Sub


    Public ReadOnly Property Divisor As Decimal
        Get
            Return m_divisor
        End Get
    End Property
    Friend Sub SetDivisor(ByVal value As Decimal)
        ' The flag is added before storing; the value is stored as given.
        Me.UpdateFlags.AddUpdateFlag(UnitOfMeasureConditionalFieldUpdateFlags_Enum.cfufDivisor)
        m_divisor = value
    End Sub


    Public ReadOnly Property Multiplier As Decimal
        Get
            Return m_multiplier
        End Get
    End Property
    Friend Sub SetMultiplier(ByVal value As Decimal)
        Me.UpdateFlags.AddUpdateFlag(UnitOfMeasureConditionalFieldUpdateFlags_Enum.cfufMultiplier)
        m_multiplier = value
    End Sub


    Public ReadOnly Property SeqNum As Integer
        Get
            Return m_seqNum
        End Get
    End Property
    Friend Sub SetSeqNum(ByVal seqNum_ As Integer)
        ' Unlike ShipToLocation.SetSeqNum, this raises a flag.
        Me.UpdateFlags.AddUpdateFlag(UnitOfMeasureConditionalFieldUpdateFlags_Enum.cfufSeqNum)
        m_seqNum = seqNum_
    End Sub

    Public ReadOnly Property UnitOfMeasureId As Integer
        Get
            Return m_unitOfMeasureId
        End Get
    End Property

    Public ReadOnly Property UnitOfMeasureName As String
        Get
            Return m_unitOfMeasureName
        End Get
    End Property
    Friend Sub SetUnitOfMeasureName(ByVal value As String)
        ' Flags the name on every call, the same as the other Set methods here.
        Me.UpdateFlags.AddUpdateFlag(UnitOfMeasureConditionalFieldUpdateFlags_Enum.cfufName)
        m_unitOfMeasureName = value
    End Sub

End Class
