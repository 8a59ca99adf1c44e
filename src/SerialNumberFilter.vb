''' <summary>
''' Collects criteria for serial numbers: text filters on name, description or batch number,
''' list-of-values filters on inventory location, and custom field filters. Each text or
''' list-of-values adder wraps the filter with its field and appends it, silently ignoring a Nothing
''' filter. The Friend properties hand these live lists to code in the same assembly. Custom field
''' filters are always tagged with the SerialNumber custom field type.
''' </summary>
Public Class SerialNumberFilter

    Private m_customFieldFilters As New CustomFieldFilters

    Public Enum SerialNumberTextFilterFields_Enum
        Name = 1
        Description = 2
        BatchNumber = 3
    End Enum
    Private m_textFilters As New List(Of BuiltInTextFilter(Of _
     SerialNumberFilter.SerialNumberTextFilterFields_Enum))
    Public Sub AddTextFilter(ByVal field_ As _
     SerialNumberTextFilterFields_Enum, _
      ByVal textFilter_ As TextFilter)
        ' Adding the same field twice keeps both entries, because nothing replaces an earlier
        ' filter.
        If textFilter_ IsNot Nothing Then
            m_textFilters.Add(New BuiltInTextFilter(Of _
             SerialNumberFilter.SerialNumberTextFilterFields_Enum)( _
             field_, textFilter_))
        End If
    End Sub
    Friend ReadOnly Property TextFilters() As List(Of BuiltInTextFilter(Of _
     SerialNumberFilter.SerialNumberTextFilterFields_Enum))
        Get
            Return m_textFilters
        End Get
    End Property

    Public Enum SerialNumberListOfValuesFilterFields_Enum
        InventoryLocation = 1
    End Enum
    Private m_lovFilters As New List(Of BuiltInListOfValuesFilter(Of _
     SerialNumberFilter.SerialNumberListOfValuesFilterFields_Enum))
    Public Sub AddListOfValuesFilter(ByVal field_ As _
     SerialNumberListOfValuesFilterFields_Enum, _
     ByVal listOfValuesFilter_ As ListOfValuesFilter)
        If listOfValuesFilter_ IsNot Nothing Then
            m_lovFilters.Add(New BuiltInListOfValuesFilter( _
             Of SerialNumberFilter.SerialNumberListOfValuesFilterFields_Enum)( _
             field_, listOfValuesFilter_))
        End If
    End Sub
    Friend ReadOnly Property ListOfValuesFilters() As List(Of BuiltInListOfValuesFilter(Of _
     SerialNumberFilter.SerialNumberListOfValuesFilterFields_Enum))
        Get
            Return m_lovFilters
        End Get
    End Property


#Region " Custom Field Filters "

    Friend ReadOnly Property CustomFieldFilters() As List(Of CustomFieldFilter)
        Get
            Return m_customFieldFilters.CustomFieldFiltersRead
        End Get
    End Property

    ''' <summary>
    ''' Always passes SerialNumber as the custom field type, so callers supply only the field id and
    ''' the filter.
    ''' </summary>
    Public Sub AddSerialNumberCustomFieldFilter(ByVal customFieldId_ As Integer, _
                                                ByVal filter_ As ICustomFieldFilter)
        m_customFieldFilters.AddCustomFieldFilter(customFieldId_, filter_, _
                                                  CustomFieldType.CustomFieldType_Enum. _
                                                   SerialNumber)
    End Sub

#End Region

End Class
