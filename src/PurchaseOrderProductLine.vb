''' <summary>
''' A purchase order line for a product, tied to a PurchaseProductVariant, with its line type always
''' set to Product. Each constructor fits one case: loading an existing line, creating a new line on
''' an order, or referring to a line by id alone. ClearUpdateFlags resets the base bits and then the
''' variant's. Measurement changes are read from the measurement container's own Modified flag.
''' </summary>
Public Class PurchaseOrderProductLine
    Inherits PurchaseOrderMaterialLine

    Friend Enum PurchaseOrderProductLineConditionalFieldUpdateFlags_Enum
        cfufMeasurement = 1
        cfufPostUltimate_PurchaseOrderProductLine = 2
    End Enum

    Private m_serializableQuantity As Decimal
    Private m_purchaseProductVariant As PurchaseProductVariant
    Private m_isSerializable As Boolean
    Private m_isInventoried As Boolean
    ''' <summary>
    ''' Created with the line and never replaced by code in this file, so Measurements is not
    ''' Nothing.
    ''' </summary>
    Private m_measurements As New MeasurementContainer
    Private m_measurementDescription As String

    ''' <summary>
    ''' The variant is skipped when absent, as it is for lines built from a line id alone.
    ''' </summary>
    Friend Overloads Sub ClearUpdateFlags()
        MyBase.ClearUpdateFlags()
        If Not Me.PurchaseProductVariant Is Nothing Then
            Me.PurchaseProductVariant.ClearUpdateFlags()
        End If
    End Sub

    ''' <summary>
    ''' Loading form: takes an existing line id along with the order id and variant.
    ''' </summary>
    Friend Sub New(ByVal poId_ As Integer, ByVal poLineId_ As Integer, ByVal purchaseProductVariant_ As PurchaseProductVariant)
        MyBase.New(poId_, poLineId_, PurchaseOrderLineType_Enum.Product)
        m_purchaseProductVariant = purchaseProductVariant_
    End Sub

    ''' <summary>
    ''' New-line form: the line id is 0 until SetPurchaseOrderLineId assigns one.
    ''' </summary>
    Public Sub New(ByVal poId_ As Integer, ByVal purchaseProductVariant_ As PurchaseProductVariant)
        MyBase.New(poId_, 0, PurchaseOrderLineType_Enum.Product)
        m_purchaseProductVariant = purchaseProductVariant_
    End Sub

    ''' <summary>
    ''' Only the line id is set, so PurchaseOrderId is 0 and PurchaseProductVariant is Nothing.
    ''' </summary>
    Public Sub New(ByVal purchaseOrderLineId_ As Integer)
        MyBase.New(0, purchaseOrderLineId_, PurchaseOrderLineType_Enum.Product)
    End Sub

    Public ReadOnly Property MeasurementDescription() As String
        Get
            MeasurementDescription = m_measurementDescription
        End Get
    End Property

    Friend Sub SetMeasurementDescription(ByVal value_ As String)
        m_measurementDescription = value_
    End Sub

    Public ReadOnly Property Measurements() As MeasurementContainer
        Get
            Measurements = m_measurements
        End Get
    End Property

    ''' <summary>
    ''' Reads the container's own Modified flag, so adding measurements counts as a change without
    ''' any bit in UpdateFlags.
    ''' </summary>
    Friend ReadOnly Property ModifiedMeasurements() As Boolean
        Get
            ModifiedMeasurements = Measurements.Modified
        End Get
    End Property

    Public ReadOnly Property PurchaseProductVariant() As PurchaseProductVariant
        Get
            PurchaseProductVariant = m_purchaseProductVariant
        End Get
    End Property

    Public ReadOnly Property IsSerializable() As Boolean
        Get
            IsSerializable = m_isSerializable
        End Get
    End Property

    Friend Sub SetIsSerializable(ByVal value_ As Boolean)
        m_isSerializable = value_
    End Sub

    Public ReadOnly Property IsInventoried() As Boolean
        Get
            IsInventoried = m_isInventoried
        End Get
    End Property

    Friend Sub SetIsInventoried(ByVal value_ As Boolean)
        m_isInventoried = value_
    End Sub

    Public ReadOnly Property SerializableQuantity() As Decimal
        Get
            SerializableQuantity = m_serializableQuantity
        End Get
    End Property

    ''' <summary>
    ''' The serializable quantity is set only here and is kept apart from OrderedQuantity.
    ''' </summary>
    Friend Sub SetSerializableQuantity(ByVal value_ As Decimal)
        m_serializableQuantity = value_
    End Sub
End Class
