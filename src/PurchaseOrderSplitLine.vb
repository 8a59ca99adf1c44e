'  This class is used when splitting a purchase order line
Public Class PurchaseOrderSplitLine

    Private m_purchaseOrderLineId As Integer
    ''' <summary>
    ''' Starts empty and is filled only by the constructors. SplitMeasurements returns this same
    ''' list, so callers can change its entries afterwards.
    ''' </summary>
    Private m_splitMeasurements As New List(Of SplitMeasurement)

    ''' <summary>
    ''' One portion of the split. It holds a quantity and measurements and, in the longer
    ''' constructor, the receipts and unreceived serial numbers that move to the new line.
    ''' </summary>
    Public Class SplitMeasurement
        Private m_purchaseOrderReceiptIds As List(Of Integer)  'Ids of receipts being moved to the new line
        Private m_unreceivedSerialNumberIds As List(Of Integer)  'Ids of unreceived serial numbers being moved to the new line
        Private m_availableQuantity As Decimal?
        Private m_measurements As List(Of Measurement)
        ''' <summary>
        ''' Reads 0 until SetNewPurchaseOrderLineId is called.
        ''' </summary>
        Private m_newPurchaseOrderLineId As Integer   'Newly created purchase order line id

        ''' <summary>
        ''' This constructor leaves PurchaseOrderReceiptIds and UnreceivedSerialNumberIds as
        ''' Nothing, so readers of those properties must allow for a missing list.
        ''' </summary>
        Public Sub New(ByVal quantity_ As Decimal, ByVal measurements_ As IEnumerable(Of Measurement))
            m_availableQuantity = quantity_
            m_measurements = CreateListFromEnumeration(Of Measurement)(measurements_, False)
        End Sub
        ''' <summary>
        ''' Unlike the first constructor, availableQuantity_ may be Nothing here, and
        ''' AvailableQuantity then reads Nothing.
        ''' </summary>
        Public Sub New(ByVal availableQuantity_ As Decimal?, ByVal measurements_ As IEnumerable(Of Measurement), _
                       ByVal unreceivedSerialNumberIds_ As IEnumerable(Of Integer), ByVal purchaseOrderReceiptIds_ As IEnumerable(Of Integer))
            m_purchaseOrderReceiptIds = CreateListFromEnumeration(Of Integer)(purchaseOrderReceiptIds_, False)
            m_unreceivedSerialNumberIds = CreateListFromEnumeration(Of Integer)(unreceivedSerialNumberIds_, False)
            m_availableQuantity = availableQuantity_
            m_measurements = CreateListFromEnumeration(Of Measurement)(measurements_, False)
        End Sub
        Public ReadOnly Property PurchaseOrderReceiptIds() As List(Of Integer)
            Get
                Return m_purchaseOrderReceiptIds
            End Get
        End Property
        Public ReadOnly Property UnreceivedSerialNumberIds() As List(Of Integer)
            Get
                Return m_unreceivedSerialNumberIds
            End Get
        End Property
        Public ReadOnly Property AvailableQuantity() As Decimal?
            Get
                Return m_availableQuantity
            End Get
        End Property
        Public ReadOnly Property Measurements() As List(Of Measurement)
            Get
                Return m_measurements
            End Get
        End Property
        '  This property must be public for internal communication between assemblies.
        Public ReadOnly Property NewPurchaseOrderLineId() As Integer
            Get
                Return m_newPurchaseOrderLineId
            End Get
        End Property
        ''' <summary>
        ''' Friend, so only code in this assembly records the created line id, while other
        ''' assemblies read it through the public property.
        ''' </summary>
        Friend Sub SetNewPurchaseOrderLineId(ByVal value As Integer)
            m_newPurchaseOrderLineId = value
        End Sub
    End Class

    Public Sub New(ByVal purchaseOrderLineId_ As Integer, ByVal splitMeasurements_ As SplitMeasurement)
        ' Wraps the single item in a one-element array. A Nothing argument therefore becomes one
        ' Nothing entry in the list rather than an empty list.
        Me.New(purchaseOrderLineId_, New SplitMeasurement() {splitMeasurements_})
    End Sub
    Public Sub New(ByVal purchaseOrderLineId_ As Integer, ByVal splitMeasurements_ As IEnumerable(Of SplitMeasurement))
        m_purchaseOrderLineId = purchaseOrderLineId_
        ' A Nothing sequence leaves the split list empty instead of failing.
        If Not splitMeasurements_ Is Nothing Then
            For Each splitMeasurementItem As SplitMeasurement In splitMeasurements_
                m_splitMeasurements.Add(splitMeasurementItem)
            Next
        End If
    End Sub

    Public ReadOnly Property PurchaseOrderLineId() As Integer
        Get
            Return m_purchaseOrderLineId
        End Get
    End Property
    Public ReadOnly Property SplitMeasurements() As List(Of SplitMeasurement)
        Get
            Return m_splitMeasurements
        End Get
    End Property

End Class
