''' <summary>
''' Collects the criteria for a purchase order query, plus an optional view id. It holds
''' custom-field filters tagged as purchase-order or supplier fields, status filters, and built-in
''' text, date and list-of-values filters. Each built-in filter is paired with a member of its field
''' enum. The Add methods only append, and the Friend properties hand the stored lists to readers.
''' </summary>
Public Class PurchaseOrderFilter

    ''' <summary>
    ''' Members start at 1, so 0 is not a valid field in any of these three enums.
    ''' </summary>
    Public Enum PODateFilterFields_Enum
        OrderDate = 1
        ExpectedDeliveryDate = 2
        CompletionDate = 3
    End Enum
    Public Enum POTextFilterFields_Enum
        PurchaseOrderNumber = 1
    End Enum
    Public Enum POListOfValuesFilterFields_Enum
        ShipToLocation = 1
        CostList = 2
        Supplier = 3
    End Enum


    Private m_customFieldFilters As New CustomFieldFilters
    Private m_purchaseOrderStatusFilters As New List(Of PurchaseOrderStatusFilter)
    Private m_textFilters As New List(Of BuiltInTextFilter(Of POTextFilterFields_Enum))
    Private m_dateFilters As New List(Of BuiltInDateFilter(Of PODateFilterFields_Enum))
    Private m_lovFilters As New List(Of BuiltInListOfValuesFilter(Of POListOfValuesFilterFields_Enum))
    Private m_viewId As Integer?

    ''' <summary>
    ''' Both custom-field Add methods feed one CustomFieldFilters collection, told apart only by the
    ''' type tag passed with each filter.
    ''' </summary>
    Public Sub AddPurchaseOrderCustomFieldFilter(ByVal customFieldId_ As Integer, ByVal filter_ As ICustomFieldFilter)
        m_customFieldFilters.AddCustomFieldFilter(customFieldId_, filter_, CustomFieldType.CustomFieldType_Enum.PurchaseOrder)
    End Sub

    Public Sub AddSupplierCustomFieldFilter(ByVal customFieldId_ As Integer, ByVal filter_ As ICustomFieldFilter)
        m_customFieldFilters.AddCustomFieldFilter(customFieldId_, filter_, CustomFieldType.CustomFieldType_Enum.Supplier)
    End Sub

    ''' <summary>
    ''' No Nothing check here, so a Nothing status filter is stored as given.
    ''' </summary>
    Public Sub AddPurchaseOrderStatusFilter(ByVal purchaseOrderStatusFilter_ As PurchaseOrderStatusFilter)
        m_purchaseOrderStatusFilters.Add(purchaseOrderStatusFilter_)
    End Sub

    ''' <summary>
    ''' A Nothing filter is skipped without error; otherwise it is wrapped with its field. Adding
    ''' two filters for the same field keeps both.
    ''' </summary>
    Public Sub AddDateFilter(ByVal field_ As PODateFilterFields_Enum, ByVal dateFilter_ As DateFilter)
        If Not dateFilter_ Is Nothing Then
            m_dateFilters.Add(New BuiltInDateFilter(Of PODateFilterFields_Enum)(field_, dateFilter_))
        End If
    End Sub

    Public Sub AddListOfValuesFilter(ByVal field_ As POListOfValuesFilterFields_Enum, ByVal listOfValuesFilter_ As ListOfValuesFilter)
        If Not listOfValuesFilter_ Is Nothing Then
            m_lovFilters.Add(New BuiltInListOfValuesFilter(Of POListOfValuesFilterFields_Enum)(field_, listOfValuesFilter_))
        End If
    End Sub

    Public Sub AddTextFilter(ByVal field_ As POTextFilterFields_Enum, ByVal textFilter_ As TextFilter)
        If Not textFilter_ Is Nothing Then
            m_textFilters.Add(New BuiltInTextFilter(Of POTextFilterFields_Enum)(field_, textFilter_))
        End If
    End Sub

    ''' <summary>
    ''' Nothing means no view is selected; any value, including 0, is stored as given.
    ''' </summary>
    Public Property ViewId() As Integer?
        Get
            ViewId = m_viewId
        End Get
        Set(ByVal value_ As Integer?)
            m_viewId = value_
        End Set
    End Property

    Friend ReadOnly Property CustomFieldFilters() As List(Of CustomFieldFilter)
        Get
            Return m_customFieldFilters.CustomFieldFiltersRead
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored list itself, so items added later appear in it and callers can change it.
    ''' </summary>
    Friend ReadOnly Property DateFilters() As List(Of BuiltInDateFilter(Of PODateFilterFields_Enum))
        Get
            Return m_dateFilters
        End Get
    End Property

    Friend ReadOnly Property TextFilters() As List(Of BuiltInTextFilter(Of POTextFilterFields_Enum))
        Get
            Return m_textFilters
        End Get
    End Property

    Friend ReadOnly Property ListOfValuesFilters() As List(Of BuiltInListOfValuesFilter(Of POListOfValuesFilterFields_Enum))
        Get
            Return m_lovFilters
        End Get
    End Property

    Friend ReadOnly Property PurchaseOrderStatusFilters() As List(Of PurchaseOrderStatusFilter)
        Get
            Return m_purchaseOrderStatusFilters
        End Get
    End Property

    Public Sub New()

    End Sub
End Class
