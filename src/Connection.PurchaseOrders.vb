' Converts serial-number and purchase-order objects into XML command documents for the server, and
' converts the server's XML responses back into those objects. Every purchase-order query follows
' one path: the public GetPurchaseOrders overloads pass either an id list or a PurchaseOrderFilter
' with paging to a private overload. That overload fills a filter element through the Append
' helpers, adds paging and include elements, executes the command and parses each returned
' purchaseOrder element. Create, update and delete build a command with CreateCommandDocument and
' run it with ExecuteAndIfNecessaryTraceCommand. Where an object is involved, its update flags are
' cleared only after execution returns. Both parsing functions also end with ClearUpdateFlags, so
' objects built from a response start with no flagged changes.
#Region " Imports "

Imports System.Xml 

#End Region

Partial Public Class Connection

#Region " SerialNumber Functions "

    ''' <summary>
    ''' Builds a SerialNumber from one serialNumber response element. It reads the element's id
    ''' attribute, its named children and the nested name elements of its references, maps the
    ''' remnant and source-type strings onto enum values, and clears the update flags last.
    ''' </summary>
    Private Function GetSerialNumberFromSerialNumberElement( _
        ByVal serialNumberElement_ As XmlElement _
    ) As SerialNumber

        'Create a new SerialNumber object
        Dim serialNumberId As Integer = CInt( _
            serialNumberElement_.GetAttribute("id") _
        )
        ' CInt of the id attribute: a missing attribute gives an empty string, which CInt cannot
        ' convert, so an element without an id throws here before anything else is read.
        Dim newSerialNumber As New SerialNumber(serialNumberId)
        ' The id is read a second time through GetNullableIntFromAttribute with the path "." and
        ' the flag True; taking .Value means a Nothing result throws InvalidOperationException
        ' rather than storing an empty id.
        newSerialNumber.SetSerialNumberId( _
            GetNullableIntFromAttribute( _
                serialNumberElement_, "id", _
                True, _
                "." _
            ).Value _
        )
        'Get the attributes of the serial number into the object
        With newSerialNumber
            ' A missing name child falls back to an empty string, not Nothing.
            .SerialNumberName = GetTextOfChildIfThere( _
                serialNumberElement_, "name", "" _
            )
            ' Description and batch number both pass through
            ' CanonicalizeMultiLineTextFromResponse, so multi-line text from the response is
            ' stored in one form; a missing child gives an empty string.
            .Description = CanonicalizeMultiLineTextFromResponse(GetTextOfChildIfThere( _
                serialNumberElement_, "description", "" _
            ))
            .BatchNumber = CanonicalizeMultiLineTextFromResponse(GetTextOfChildIfThere( _
                serialNumberElement_, "batchNumber", "" _
            ))
            ' Inventory location is the only reference read with the flag False and without
            ' .Value, so a serial number with no inventoryLocation id hands Nothing to
            ' SetInventoryLocation, together with a Nothing name from the Nothing default.
            .SetInventoryLocation( _
                GetNullableIntFromAttribute( _
                    serialNumberElement_, "id", _
                    False, _
                    "inventoryLocation" _
                ), _
                GetTextOfChildIfThere( _
                    serialNumberElement_, "inventoryLocation/name", _
                    Nothing _
                ) _
            )
            ' Purchase product, variant, unit of measure and source are all read with True and
            ' .Value, so each must carry an id or loading throws; their names default to Nothing,
            ' except the unit of measure name, which defaults to an empty string.
            .SetPurchaseProduct( _
                GetNullableIntFromAttribute( _
                    serialNumberElement_, "id", _
                    True, _
                    "purchaseProduct" _
                ).Value, _
                GetTextOfChildIfThere( _
                    serialNumberElement_, "purchaseProduct/name", _
                    Nothing _
                ) _
            )
            ' The variant follows the purchase product's pattern: the id is required through
            ' .Value and the name may be Nothing.
            .SetProductVariant( _
                GetNullableIntFromAttribute( _
                    serialNumberElement_, "id", _
                    True, _
                    "purchaseProductVariant" _
                ).Value, _
                GetTextOfChildIfThere( _
                    serialNumberElement_, "purchaseProductVariant/name", _
                    Nothing _
                ) _
            )
            ' Custom field values come from the shared helper that reads them from the same
            ' element, so the include request must have asked for them.
            .SetCustomFieldValues( _
                GetCustomFieldValuesForObject(serialNumberElement_) _
            )
            ' The invariant culture reads the server's point as the decimal point, and an empty
            ' string throws. A serial number without a quantity element therefore fails to load.
            .SetQuantity(Decimal.Parse(GetTextOfChildIfThere( _
                serialNumberElement_, "quantity", "" _
            ), CultureInfo.InvariantCulture))
            ' Unlike the other reference names, a missing unit of measure name becomes an empty
            ' string.
            .SetUnitOfMeasure( _
                GetNullableIntFromAttribute( _
                    serialNumberElement_, "id", _
                    True, _
                    "unitOfMeasure" _
                ).Value, _
                GetTextOfChildIfThere( _
                    serialNumberElement_, "unitOfMeasure/name", "" _
                ) _
            )
            ' A missing measurementDescription child gives an empty string.
            .SetMeasurementDescription(GetTextOfChildIfThere( _
                serialNumberElement_, "measurementDescription", "" _
            ))
            Dim measurementElement As XmlElement
            ' Each measurement child is parsed with the invariant culture and added in document
            ' order; with no measurement children, the collection stays as the constructor left
            ' it, and non-numeric text throws FormatException.
            For Each measurementElement In _
                serialNumberElement_.SelectNodes("measurement")
                .Measurements.AddMeasurement( _
                    New Measurement(Decimal.Parse(measurementElement.InnerText, CultureInfo.InvariantCulture)) _
                )
            Next
            ' Only these three spellings are mapped, and "Imported Remnant" maps to Import. Any
            ' other value, including the empty string for a missing remnantType child, leaves the
            ' remnant type as the constructor set it.
            Select Case GetTextOfChildIfThere( _
                serialNumberElement_, "remnantType", "" _
            )
                Case "Not Remnant"
                    .SetRemnantType(SerialNumber.RemnantType_Enum.NotRemnant)
                Case "Remnant"
                    .SetRemnantType(SerialNumber.RemnantType_Enum.Remnant)
                Case "Imported Remnant"
                    .SetRemnantType(SerialNumber.RemnantType_Enum.Import)
            End Select
            ' The source type maps four values the same way, and an unmatched or missing
            ' source/type leaves it unchanged; the source type "Remnant" is separate from the
            ' remnant type above.
            Select Case GetTextOfChildIfThere( _
                serialNumberElement_, "source/type", "" _
            )
                Case "Received"
                    .SetSerialNumberSourceType( _
                        SerialNumber.SerialNumberSourceType_Enum.Received _
                    )
                Case "Unreceived"
                    .SetSerialNumberSourceType( _
                        SerialNumber.SerialNumberSourceType_Enum.Unreceived _
                    )
                Case "Import"
                    .SetSerialNumberSourceType( _
                        SerialNumber.SerialNumberSourceType_Enum.Import _
                    )
                Case "Remnant"
                    .SetSerialNumberSourceType( _
                        SerialNumber.SerialNumberSourceType_Enum.Remnant _
                    )
            End Select
            ' The source id is required through .Value even when the source type string was not
            ' recognised.
            .SetSerialNumberSourceId( _
                GetNullableIntFromAttribute( _
                    serialNumberElement_, "id", _
                    True, _
                    "source" _
                ).Value _
            )
            ' Runs after every setter, so nothing set during loading remains flagged as a change
            ' for a later update.
            .ClearUpdateFlags()
        End With
        Return newSerialNumber

    End Function

    'Update the object with the database
    Public Sub UpdateSerialNumber( _
        ByVal serialNumber_ As SerialNumber _
    )
        ' The connection is checked before the command is built, so a disconnected call fails
        ' without work.
        ValidateConnected()
        Dim commandRootElement As Xml.XmlElement = _
                CreateCommandDocument("serialNumberUpdate", "4")
        ' The helper appends the changed fields and returns the element that identifies the serial
        ' number; the id attribute set on it tells the server which record to change.
        AddUpdateSerialNumberElementsIfNecessary( _
            commandRootElement, serialNumber_ _
        ).SetAttribute("id", serialNumber_.SerialNumberId.ToString())
        'Execute the command
        ExecuteAndIfNecessaryTraceCommand( _
                "serialNumber update", commandRootElement.OwnerDocument _
            )
        ' Flags are cleared only after the command returns; if execution throws, this line is not
        ' reached and the flags stay set, so a repeated call sends the same changes again.
        serialNumber_.ClearUpdateFlags()
    End Sub

#End Region

#Region " PurchaseOrder Functions "

    ''' <summary>
    ''' Wraps the single id in a one-element array and reuses the id-list query.
    ''' </summary>
    Public Function GetPurchaseOrder( _
                ByVal purchaseOrderId_ As Integer) As PurchaseOrder

        'Return the purchase order
        Dim purchaseOrders As List(Of PurchaseOrder) = _
            GetPurchaseOrders({purchaseOrderId_})
        If purchaseOrders.Count = 0 Then
            ' The server returned no order for this id, so Nothing is returned instead of
            ' throwing.
            Return Nothing
        End If
        ' If the response held more than one order, only the first in response order is returned.
        Return purchaseOrders(0)

    End Function

    Public Function GetPurchaseOrders( _
                ByVal purchaseOrderIds_ As IEnumerable(Of Integer)) _
            As List(Of PurchaseOrder)

        'Return an empty list if no ids are given
        Dim noIds As Boolean = True
        ' Emptiness is tested by starting a fresh enumerator, so the sequence is enumerated here
        ' and again when the filter is built.
        If purchaseOrderIds_ IsNot Nothing _
                AndAlso purchaseOrderIds_.GetEnumerator().MoveNext() Then
            noIds = False
        End If
        ' A Nothing or empty id list returns an empty list with no server call; passing Nothing
        ' onward would instead select the filter path, which demands paging and throws.
        If noIds Then
            Return New List(Of PurchaseOrder)
        End If

        'Return purchase orders with those ids
        Return GetPurchaseOrders( _
            purchaseOrderIds_, Nothing, Nothing _
        )

    End Function

    ''' <summary>
    ''' Filter path: the private overload reads the filter's properties without a null check, and a
    ''' Nothing pagingOptions_ makes it throw, so both arguments must be supplied.
    ''' </summary>
    Public Function GetPurchaseOrders( _
                ByVal purchaseOrderFilter_ As PurchaseOrderFilter, _
                ByVal pagingOptions_ As PagingOptions) _
            As List(Of PurchaseOrder)

        'Return purchase orders
        Return GetPurchaseOrders( _
            Nothing, purchaseOrderFilter_, pagingOptions_ _
        )

    End Function

    ''' <summary>
    ''' Writes one element per CustomFieldFilter, named from the field type's prefix plus
    ''' "CustomFieldFilter". The element holds a prefixed CustomField reference with the field id
    ''' and exactly one filter body. A Nothing list appends nothing.
    ''' </summary>
    Private Sub AppendNecessaryCustomFilters( _
                ByVal filterElement_ As XmlElement, _
                ByVal customFieldFilters_ As List(Of CustomFieldFilter))

        'Append necessary custom filters
        If Not customFieldFilters_ Is Nothing Then
            Dim cff As CustomFieldFilter
            For Each cff In customFieldFilters_
                ' The same prefix names both the outer filter element and its CustomField child,
                ' so the two always agree for one field type.
                Dim prefix As String = _
                    CustomFieldType.PrefixFromCustomFieldType(cff.CustomFieldType)
                Dim cffElement As XmlElement = _
                    modXMLHelperFunctions.AppendElement( _
                        filterElement_, prefix & "CustomFieldFilter" _
                    )
                modXMLHelperFunctions.AppendElement( _
                    cffElement, prefix & "CustomField" _
                ).SetAttribute("id", cff.CustomFieldId.ToString())
                ' The branch follows cff.Filter.FilterType, while the typed filter object is read
                ' from the matching property (TextFilter, NumberFilter, DateFilter or
                ' ListOfValuesFilter).
                Select Case cff.Filter.FilterType
                    Case ICustomFieldFilter.CustomFieldFilterType_Enum.Text
                        Dim textFilter As TextFilter = cff.TextFilter
                        Dim textFilterElement As XmlElement = _
                            modXMLHelperFunctions.AppendElement( _
                                cffElement, "textFilter" _
                            )
                        AppendTextFilterContent( _
                            textFilterElement, textFilter _
                        )
                    Case ICustomFieldFilter.CustomFieldFilterType_Enum.Numbers
                        Dim numberFilter As NumberFilter = cff.NumberFilter
                        Dim numberFilterElement As XmlElement = _
                            modXMLHelperFunctions.AppendElement( _
                                cffElement, "numberFilter" _
                            )
                        ' Empty takes priority, so with Empty set any MinValue or MaxValue is
                        ' ignored. Otherwise each bound present is written with the invariant
                        ' culture, minValue before maxValue; for example, MinValue 2.5 gives the
                        ' text "2.5" whatever the thread culture.
                        If numberFilter.Empty Then
                            modXMLHelperFunctions.AppendElement( _
                                numberFilterElement, "empty" _
                            )
                        ElseIf Not numberFilter.MaxValue Is Nothing _
                                Or Not numberFilter.MinValue Is Nothing Then
                            If Not numberFilter.MinValue Is Nothing Then
                                modXMLHelperFunctions.AppendTextElementIfIsValue( _
                                    numberFilterElement, _
                                    "minValue", _
                                    numberFilter.MinValue.Value.ToString(CultureInfo.InvariantCulture) _
                                )
                            End If
                            If Not numberFilter.MaxValue Is Nothing Then
                                modXMLHelperFunctions.AppendTextElementIfIsValue( _
                                    numberFilterElement, _
                                    "maxValue", _
                                    numberFilter.MaxValue.Value.ToString(CultureInfo.InvariantCulture) _
                                )
                            End If
                        Else
                            ' Neither Empty nor any bound is set. The exception leaves
                            ' GetPurchaseOrders before the command executes, so the partly built
                            ' document is never sent.
                            Throw New System.Exception( _
                                "When using a NumberFilter, " & _
                                "either NumberFilter.Empty must be set " & _
                                "to True, or one of MinValue, MaxValue" & _
                                " must be non-null." _
                            )
                        End If
                    Case ICustomFieldFilter.CustomFieldFilterType_Enum.Dates
                        Dim dateFilter As DateFilter = cff.DateFilter
                        Dim dateFilterElement As XmlElement = _
                            modXMLHelperFunctions.AppendElement( _
                                cffElement, "dateFilter" _
                            )
                        AppendDateFilterContent( _
                            dateFilterElement, dateFilter _
                        )
                    Case ICustomFieldFilter.CustomFieldFilterType_Enum.ListOfValues
                        Dim listOfValuesFilter As ListOfValuesFilter = _
                            cff.ListOfValuesFilter
                        Dim listOfValuesFilterElement As XmlElement = _
                            modXMLHelperFunctions.AppendElement( _
                                cffElement, "listOfValuesFilter" _
                            )
                        AppendListOfValuesFilterContent( _
                            listOfValuesFilterElement, listOfValuesFilter _
                        )
                    Case Else
                        ' The message names the unrecognised type and the custom field id so the
                        ' offending filter can be found.
                        Throw New System.Exception( _
                            "Unsupported custom field filter type:  " & _
                            cff.Filter.FilterType.ToString() & _
                            " (custom field id=" & _
                            cff.CustomFieldId & _
                            ")" _
                        )
                End Select
            Next
        End If

    End Sub

    ''' <summary>
    ''' Shared by custom-field and built-in text filters. Empty writes a lone empty element.
    ''' Otherwise a searchText element holds SearchText, and exactMatch="1" is added only when
    ''' ExactMatch is set; the attribute is omitted otherwise.
    ''' </summary>
    Private Sub AppendTextFilterContent( _
                ByVal parentElement_ As XmlElement, _
                ByVal textFilter_ As TextFilter)

        'Append necessary text filters
        With textFilter_
            If .Empty Then
                modXMLHelperFunctions.AppendElement( _
                    parentElement_, "empty" _
                )
            Else
                Dim searchTextElement As XmlElement = _
                    modXMLHelperFunctions.AppendObjectAsTextElement( _
                        parentElement_, "searchText", .SearchText, True _
                    )
                If .ExactMatch Then
                    searchTextElement.SetAttribute( _
                        "exactMatch", "1" _
                        )
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Shared by custom-field and built-in list filters. Invert becomes invert="1" on the parent
    ''' element. The fieldValues element is written even when Values is empty, includeNone="1" marks
    ''' DoIncludeNone, and each value id becomes a fieldValue element in enumeration order.
    ''' </summary>
    Private Sub AppendListOfValuesFilterContent( _
                ByVal parentElement_ As XmlElement, _
                ByVal listOfValuesFilter_ As ListOfValuesFilter)

        'Append necessary list of values filter
        With listOfValuesFilter_
            If .Invert Then
                parentElement_.SetAttribute("invert", "1")
            End If
            Dim fieldValuesElement As XmlElement = _
                modXMLHelperFunctions.AppendElement( _
                    parentElement_, "fieldValues" _
                )
            If .Values.DoIncludeNone Then
                fieldValuesElement. _
                    SetAttribute("includeNone", "1")
            End If
            Dim currentValue As Integer
            For Each currentValue In .Values.Values
                modXMLHelperFunctions.AppendElement( _
                    fieldValuesElement, "fieldValue" _
                ).SetAttribute("id", currentValue.ToString())
            Next
        End With

    End Sub

    ''' <summary>
    ''' Shared by custom-field and built-in date filters. Empty takes priority over every bound.
    ''' Otherwise each non-null bound gets its own atLeast or atMost element, so setting both
    ''' AtLeastDate and AtLeastDaysAgo produces two sibling atLeast elements, each with one child.
    ''' </summary>
    Private Sub AppendDateFilterContent( _
                ByVal parentElement_ As XmlElement, _
                ByVal dateFilter_ As DateFilter)

        'Append necessary date filter
        With dateFilter_
            If .Empty Then
                modXMLHelperFunctions.AppendElement( _
                    parentElement_, "empty" _
                )
            ElseIf Not .AtLeastDate Is Nothing _
                    Or Not .AtLeastDaysAgo Is Nothing _
                    Or Not .AtLeastDaysFromToday Is Nothing _
                    Or Not .AtMostDate Is Nothing _
                    Or Not .AtMostDaysAgo Is Nothing _
                    Or Not .AtMostDaysFromToday Is Nothing Then
                'AtLeast Date
                If Not .AtLeastDate Is Nothing Then
                    Dim atLeastParentElement As XmlElement = _
                        modXMLHelperFunctions.AppendElement( _
                            parentElement_, "atLeast" _
                        )
                    ' Dates are written as a four-digit year, two-digit month and two-digit day
                    ' joined by hyphens; the time of day is dropped.
                    modXMLHelperFunctions.AppendTextElementIfIsValue( _
                        atLeastParentElement, "date", _
                        Format(.AtLeastDate, "yyyy-MM-dd") _
                    )
                End If
                'AtLeast DaysAgo
                If Not .AtLeastDaysAgo Is Nothing Then
                    Dim atLeastParentElement As XmlElement = _
                        modXMLHelperFunctions.AppendElement( _
                            parentElement_, "atLeast" _
                        )
                    ' Day counts are written with ToString of the nullable value, so only whole
                    ' numbers reach the element.
                    modXMLHelperFunctions.AppendTextElementIfIsValue( _
                        atLeastParentElement, "daysAgo", _
                        .AtLeastDaysAgo.ToString() _
                    )
                End If
                'AtLeast DaysFromToday
                If Not .AtLeastDaysFromToday Is Nothing Then
                    Dim atLeastParentElement As XmlElement = _
                        modXMLHelperFunctions.AppendElement( _
                            parentElement_, "atLeast" _
                        )
                    modXMLHelperFunctions.AppendTextElementIfIsValue( _
                        atLeastParentElement, "daysFromToday", _
                        .AtLeastDaysFromToday.ToString() _
                    )
                End If
                'AtMost Date
                If Not .AtMostDate Is Nothing Then
                    ' The atMost bounds mirror the atLeast ones in order: date, then daysAgo, then
                    ' daysFromToday.
                    Dim atMostParentElement As XmlElement = _
                        modXMLHelperFunctions.AppendElement( _
                            parentElement_, "atMost" _
                        )
                    modXMLHelperFunctions.AppendTextElementIfIsValue( _
                        atMostParentElement, "date", _
                        Format(.AtMostDate, "yyyy-MM-dd") _
                    )
                End If
                'AtMost DaysAgo
                If Not .AtMostDaysAgo Is Nothing Then
                    Dim atMostParentElement As XmlElement = _
                        modXMLHelperFunctions.AppendElement( _
                            parentElement_, "atMost" _
                        )
                    modXMLHelperFunctions.AppendTextElementIfIsValue( _
                        atMostParentElement, "daysAgo", _
                        .AtMostDaysAgo.ToString() _
                    )
                End If
                'AtMost DaysFromToday
                If Not .AtMostDaysFromToday Is Nothing Then
                    Dim atMostParentElement As XmlElement = _
                        modXMLHelperFunctions.AppendElement( _
                            parentElement_, "atMost" _
                        )
                    modXMLHelperFunctions.AppendTextElementIfIsValue( _
                        atMostParentElement, "daysFromToday", _
                        .AtMostDaysFromToday.ToString() _
                    )
                End If
            Else
                ' No bound and no Empty flag: the exception stops the query before the command
                ' executes.
                Throw New System.Exception( _
                    "When using a DateFilter, " & _
                    "either DateFilter.Empty must be set " & _
                    "to True, or one of AtLeastDate, AtLeastDaysAgo, " & _
                    "AtLeastDaysFromNow, AtMostDate, AtMostDaysAgo " & _
                    "and AtMostDaysFromNow must be non-null." _
                )
            End If
        End With

    End Sub

    ''' <summary>
    ''' Adds a pageView element with the view id only when a view id is given; Nothing leaves the
    ''' filter unchanged.
    ''' </summary>
    Private Sub AppendViewFilterIfNecessary( _
                ByVal filterElement_ As XmlElement, _
                ByVal viewId_ As Integer?)

        'Append the view filter if necessary
        If viewId_ IsNot Nothing Then
            modXMLHelperFunctions.AppendElement( _
                filterElement_, _
                "pageView" _
            ).SetAttribute("id", viewId_.ToString())
        End If

    End Sub

    ''' <summary>
    ''' Each AccountStatusFilter becomes its own accountStatus element, inverted with invert="1"
    ''' when asked. Each status enum value becomes a fieldValue element whose text comes from
    ''' Account.AccountStatusStringFromId, not from the enum's numeric value.
    ''' </summary>
    Private Sub AppendAccountStatusFilterIfNecessary( _
                ByVal filterElement_ As XmlElement, _
                ByVal accountStatusFilters_ As List(Of AccountStatusFilter))

        'Append necessary account status filter
        If Not accountStatusFilters_ Is Nothing Then
            Dim asf As AccountStatusFilter
            For Each asf In accountStatusFilters_
                Dim asfElement As XmlElement = _
                    modXMLHelperFunctions.AppendElement( _
                        filterElement_, "accountStatus" _
                    )
                If asf.Invert Then
                    asfElement.SetAttribute("invert", "1")
                End If
                Dim statusType As Account.AccountStatusType_Enum
                For Each statusType In asf.Values
                    modXMLHelperFunctions.AppendElement( _
                        asfElement, "fieldValue" _
                    ).InnerText = _
                        Account.AccountStatusStringFromId(statusType)
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Works the same way as the account status filter. Each PurchaseOrderStatusFilter becomes a
    ''' purchaseOrderStatus element, and its statuses become fieldValue text through
    ''' PurchaseOrder.POStatusStringFromId.
    ''' </summary>
    Private Sub AppendPOStatusFilterIfNecessary( _
                ByVal filterElement_ As XmlElement, _
                ByVal purchaseOrderStatusFilters_ As List(Of PurchaseOrderStatusFilter))

        'Append necessary purchase order status filter
        If Not purchaseOrderStatusFilters_ Is Nothing Then
            Dim posf As PurchaseOrderStatusFilter
            For Each posf In purchaseOrderStatusFilters_
                Dim posfElement As XmlElement = _
                    modXMLHelperFunctions.AppendElement( _
                        filterElement_, "purchaseOrderStatus" _
                    )
                If posf.Invert Then
                    posfElement.SetAttribute("invert", "1")
                End If
                Dim statusType As PurchaseOrder.PurchaseOrderStatusType_Enum
                For Each statusType In posf.Values
                    modXMLHelperFunctions.AppendElement( _
                        posfElement, "fieldValue" _
                    ).InnerText = _
                        PurchaseOrder.POStatusStringFromId(statusType)
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Generic over the field enum F: the enum member's name, with its first letter lowercased,
    ''' becomes the element name. For example, a field named OrderDate becomes an orderDate element,
    ''' and the date filter body goes inside it.
    ''' </summary>
    Private Sub AppendBuiltInDateFilters(Of F)( _
                ByVal filterElement_ As XmlElement, _
                ByVal bidfs_ As List(Of BuiltInDateFilter(Of F)))

        'Append necessary built-in date filters
        If Not bidfs_ Is Nothing Then
            For Each bidf As BuiltInDateFilter(Of F) In bidfs_
                Dim fieldName As String = bidf.Field.ToString()
                ' Only the first character is lowercased, so a name such as ExpectedDeliveryDate
                ' becomes expectedDeliveryDate, with its inner capitals kept.
                fieldName = fieldName.Substring(0, 1).ToLower() & _
                    fieldName.Substring(1)
                AppendDateFilterContent( _
                    modXMLHelperFunctions.AppendElement( _
                        filterElement_, fieldName), _
                    bidf.Filter)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same naming rule as the date version, with the text filter body written inside each field
    ''' element.
    ''' </summary>
    Private Sub AppendBuiltInTextFilters(Of F)( _
                ByVal filterElement_ As XmlElement, _
                ByVal bitfs_ As List(Of BuiltInTextFilter(Of F)))

        'Append necessary built-in text filters
        If Not bitfs_ Is Nothing Then
            For Each bitf As BuiltInTextFilter(Of F) In bitfs_
                Dim fieldName As String = bitf.Field.ToString()
                fieldName = fieldName.Substring(0, 1).ToLower() & _
                    fieldName.Substring(1)
                AppendTextFilterContent( _
                    modXMLHelperFunctions.AppendElement( _
                        filterElement_, fieldName), _
                    bitf.Filter)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same naming rule again, with the list-of-values body written inside each field element.
    ''' </summary>
    Private Sub AppendBuiltInListOfValuesFilters(Of F)( _
                ByVal filterElement_ As XmlElement, _
                ByVal bilfs_ As List(Of BuiltInListOfValuesFilter(Of F)))

        'Append necessary built-in list of values filters
        If Not bilfs_ Is Nothing Then
            For Each bilf As BuiltInListOfValuesFilter(Of F) In bilfs_
                Dim fieldName As String = bilf.Field.ToString()
                fieldName = fieldName.Substring(0, 1).ToLower() & _
                    fieldName.Substring(1)
                AppendListOfValuesFilterContent( _
                    modXMLHelperFunctions.AppendElement( _
                        filterElement_, fieldName), _
                    bilf.Filter)
            Next
        End If

    End Sub

    'Get purchase orders with the given criteria
    Private Function GetPurchaseOrders( _
                ByVal purchaseOrderIds_ As IEnumerable(Of Integer), _
                ByVal purchaseOrderFilter_ As PurchaseOrderFilter, _
                ByVal pagingOptions_ As PagingOptions) _
            As List(Of PurchaseOrder)

        'Store whether custom field values are asked for
        Dim includeCustomFields As Boolean = True

        'Create the new list to store the purchase orders
        Dim purchaseOrderList As New List(Of PurchaseOrder)

        'Create the base xml of the command
        Dim commandXmlDocument As XmlElement = _
            CreateCommandDocument("purchaseOrderQuery", "4")
        'Create the filtering element
        Dim filterElement As Xml.XmlElement = _
            modXMLHelperFunctions.AppendElement( _
                commandXmlDocument, "filter" _
            )

        'Determine the given parameters
        If purchaseOrderIds_ Is Nothing Then
            'Make sure paging is set
            If pagingOptions_ Is Nothing Then
                ' Without ids the query must be paged; the filter's properties are read right
                ' after, so purchaseOrderFilter_ must also be non-null on this path.
                Throw New System.Exception( _
                    "Paging is required unless querying " & _
                    "for a specific set of purchase orders by id." _
                )
            End If

            'We are not getting purchase orders based on an id list

            ' ***** Create the filter element *****

            'Add necessary filters

            'View
            AppendViewFilterIfNecessary( _
                filterElement, purchaseOrderFilter_.ViewId _
            )

            'Custom fields
            AppendNecessaryCustomFilters( _
                filterElement, purchaseOrderFilter_.CustomFieldFilters _
            )

            'Purchase order status filters
            AppendPOStatusFilterIfNecessary( _
                filterElement, _
                purchaseOrderFilter_.PurchaseOrderStatusFilters _
            )

            'Built-in date filters
            AppendBuiltInDateFilters(Of _
                PurchaseOrderFilter. _
                    PODateFilterFields_Enum _
                )( _
                    filterElement, purchaseOrderFilter_.DateFilters _
                )

            'Built-in text filters
            AppendBuiltInTextFilters(Of _
                PurchaseOrderFilter. _
                    POTextFilterFields_Enum _
                )( _
                    filterElement, purchaseOrderFilter_.TextFilters _
                )

            'Built-in list of values filters
            AppendBuiltInListOfValuesFilters(Of _
                PurchaseOrderFilter. _
                    POListOfValuesFilterFields_Enum _
                )( _
                    filterElement, purchaseOrderFilter_.ListOfValuesFilters _
                )

        Else
            'The purchase order id's are given, so just add them to the filter
            For Each poId As Integer In purchaseOrderIds_
                ' Each id becomes its own purchaseOrder element in enumeration order; duplicate
                ' ids are sent as given.
                modXMLHelperFunctions.AppendElement( _
                    filterElement, "purchaseOrder" _
                ).SetAttribute( _
                    "id", poId.ToString() _
                )
            Next
        End If

        'Add the paging
        If Not pagingOptions_ Is Nothing Then
            ' Paging is appended whenever options are given, on either path; the public id-list
            ' overload passes Nothing, so id queries are unpaged.
            AppendPagingSpec( _
                commandXmlDocument, _
                pagingOptions_.FirstRecord, _
                pagingOptions_.PageSize _
            )
        End If

        'Check to ensure connectedness
        ValidateConnected()

        'Append the include specification for each requested field

        'Append the include element
        Dim includeElement As XmlElement = _
            modXMLHelperFunctions.AppendElement( _
                commandXmlDocument, "include" _
            )

        'Add the fields
        modXMLHelperFunctions.AppendElements( _
            includeElement, _
            "purchaseOrderNumber", _
            "taxRate", _
            "orderDate", _
            "expectedDeliveryDate", _
            "notes", _
            "status" _
        )

        ' Asking for the nested name of shipToLocation, costList and supplier makes the response
        ' carry the name children that the parser reads.
        modXMLHelperFunctions.AppendElement( _
            modXMLHelperFunctions.AppendElement( _
                includeElement, _
                "shipToLocation"), _
            "name")

        modXMLHelperFunctions.AppendElement( _
            modXMLHelperFunctions.AppendElement( _
                includeElement, "costList"), _
            "name")

        modXMLHelperFunctions.AppendElement( _
            modXMLHelperFunctions.AppendElement( _
                includeElement, "supplier"), _
            "name")

        ' totalRecords is requested only when the caller's paging options already hold a
        ' TotalRecords value.
        If Not pagingOptions_ Is Nothing _
                AndAlso Not pagingOptions_.TotalRecords Is Nothing Then
            modXMLHelperFunctions.AppendElement( _
                includeElement, _
                "totalRecords" _
            )
        End If

        'Add custom fields if necessary
        If includeCustomFields Then
            ' includeCustomFields is fixed at True above, so custom field values are always
            ' requested for purchase orders.
            AddObjectCustomFieldIncludeElements( _
                includeElement, "purchaseOrder" _
            )
        End If

        'Execute the command
        Dim commandResponseXmlDocument As XmlDocument = _
            ExecuteAndIfNecessaryTraceCommand( _
                "PurchaseOrder query", _
                commandXmlDocument.OwnerDocument _
            )

        ' After every paged query, SetTotalRecords receives the purchaseOrderQuery element's
        ' totalRecords attribute, read as optional, so a response without that attribute sets
        ' Nothing.
        If Not pagingOptions_ Is Nothing Then
            pagingOptions_.SetTotalRecords( _
                GetNullableIntFromAttribute( _
                    modXMLHelperFunctions. _
                        GetChildElementIfThere( _
                            commandResponseXmlDocument.DocumentElement, _
                            "purchaseOrderQuery"), _
                    "totalRecords", False, Nothing))
        End If

        'Interpret each sub-element of response's purchaseOrderQuery child
        Dim purchaseOrderElement As XmlElement
        ' Orders are parsed and added in the order the response lists them, which is the order of
        ' the returned list.
        For Each purchaseOrderElement In _
            commandResponseXmlDocument. _
            DocumentElement.SelectNodes( _
                "purchaseOrderQuery/purchaseOrder" _
            )
            purchaseOrderList.Add( _
                GetPurchaseOrderFromPurchaseOrderElement(purchaseOrderElement) _
            )
        Next

        Return purchaseOrderList

    End Function

    ''' <summary>
    ''' Builds a PurchaseOrder from one purchaseOrder response element, reading the fields requested
    ''' by the include list above, and clears the update flags at the end.
    ''' </summary>
    Private Function GetPurchaseOrderFromPurchaseOrderElement( _
                ByVal purchaseOrderElement_ As XmlElement) As PurchaseOrder

        'Create a new PurchaseOrder object
        Dim purchaseOrderId As Integer = CInt( _
            purchaseOrderElement_.GetAttribute("id") _
        )
        ' As with serial numbers, a missing id attribute makes CInt throw before the object
        ' exists.
        Dim newPurchaseOrder As New PurchaseOrder(purchaseOrderId)

        'Get the attributes of the purchase order into the object
        newPurchaseOrder.PurchaseOrderNumber = _
            GetTextOfChildIfThere( _
                purchaseOrderElement_, "purchaseOrderNumber", "" _
            )
        newPurchaseOrder.Notes = _
            CanonicalizeMultiLineTextFromResponse(GetTextOfChildIfThere( _
                purchaseOrderElement_, "notes", "" _
            ))
        ' A missing taxRate child passes an empty string to ParseDecimalIfThere, which decides
        ' what an absent rate becomes.
        newPurchaseOrder.TaxRate = _
            ParseDecimalIfThere(GetTextOfChildIfThere( _
                purchaseOrderElement_, "taxRate", "" _
            ))
        ' Both dates go through ParseDate with an empty string when the child is missing.
        newPurchaseOrder.OrderDate = _
            ParseDate(GetTextOfChildIfThere( _
                purchaseOrderElement_, "orderDate", "" _
            ))
        newPurchaseOrder.ExpectedDeliveryDate = _
            ParseDate(GetTextOfChildIfThere( _
                purchaseOrderElement_, "expectedDeliveryDate", "" _
            ))
        ' The raw status text is handed to SetStatus, which does the mapping to a status value.
        newPurchaseOrder.SetStatus(GetTextOfChildIfThere( _
            purchaseOrderElement_, "status", "" _
            ))

        'virtual attributes
        Dim supplierElement As XmlElement = _
            modXMLHelperFunctions.GetChildElementIfThere( _
                purchaseOrderElement_, "supplier" _
            )
        ' The query always includes supplier, costList and shipToLocation, so each is read as
        ' present: its id attribute is passed through CInt, and its name defaults to an empty
        ' string.
        newPurchaseOrder.SetSupplier( _
            CInt(supplierElement.GetAttribute("id")), _
            modXMLHelperFunctions.GetTextOfChildIfThere( _
                supplierElement, "name", "" _
            ) _
        )

        Dim costListElement As XmlElement = _
            modXMLHelperFunctions.GetChildElementIfThere( _
                purchaseOrderElement_, "costList" _
            )
        newPurchaseOrder.SetCostList( _
            CInt(costListElement.GetAttribute("id")), _
            modXMLHelperFunctions.GetTextOfChildIfThere( _
                costListElement, "name", "" _
            ) _
        )

        Dim shipToLocationElement As XmlElement = _
            modXMLHelperFunctions.GetChildElementIfThere( _
                purchaseOrderElement_, "shipToLocation" _
            )
        newPurchaseOrder.SetShipToLocation( _
            CInt(shipToLocationElement.GetAttribute("id")), _
            modXMLHelperFunctions.GetTextOfChildIfThere( _
                shipToLocationElement, "name", "" _
            ) _
        )

        'Custom fields
        newPurchaseOrder.SetCustomFieldValues( _
            GetCustomFieldValuesForObject(purchaseOrderElement_) _
        )

        ' Clearing after every setter leaves the loaded order with no flagged changes.
        newPurchaseOrder.ClearUpdateFlags()
        Return newPurchaseOrder

    End Function

    ''' <summary>
    ''' Deletes by id alone; no object is updated and nothing is returned.
    ''' </summary>
    Public Sub DeletePurchaseOrder(ByVal purchaseOrderId_ As Integer)

        'Check to ensure connectedness
        ValidateConnected()

        'Create the base xml of the command
        Dim commandRootElement As Xml.XmlElement = _
                CreateCommandDocument("purchaseOrderDelete", "4")

        'Add the purchase order to be deleted
        modXMLHelperFunctions.AppendElement( _
            commandRootElement, "purchaseOrder" _
        ).SetAttribute("id", purchaseOrderId_.ToString())

        'Execute the command
        ExecuteAndIfNecessaryTraceCommand( _
                "PurchaseOrder delete", _
                commandRootElement.OwnerDocument _
            )

    End Sub

    ''' <summary>
    ''' Wraps the single id in a one-element array for the batch delete.
    ''' </summary>
    Public Sub DeletePurchaseOrderLine( _
                ByVal purchaseOrderLineId_ As Integer)

        'Delete the given purchase order line
        DeletePurchaseOrderLines({purchaseOrderLineId_})

    End Sub

    ''' <summary>
    ''' Delegates to the shared DeleteByIds with the element name and a readable label.
    ''' </summary>
    Public Sub DeletePurchaseOrderLines( _
                ByVal purchaseOrderLineIds_ As IEnumerable(Of Integer))

        'Delete the given purchase order lines
        DeleteByIds(Of Integer)(purchaseOrderLineIds_, "purchaseOrderLine", "Purchase Order Line", Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Builds a purchaseOrderCreate command, runs it and writes the server's new id back into the
    ''' object passed in, which is changed in place. It returns that id.
    ''' </summary>
    Public Function CreatePurchaseOrder( _
                ByVal purchaseOrder_ As PurchaseOrder) As Integer

        'Check to ensure connectedness
        ValidateConnected()

        'Create the base xml of the command
        Dim commandRootElement As XmlElement = _
            CreateCommandDocument("purchaseOrderCreate", "4")
        'Container element
        Dim poElement As XmlElement = modXMLHelperFunctions.AppendElement( _
            commandRootElement, "purchaseOrder" _
        )

        'Add required child elements
        modXMLHelperFunctions.AppendElement( _
            poElement, "supplier" _
        ).SetAttribute("id", purchaseOrder_.SupplierId.ToString())
        ' The supplier, cost list and ship-to location ids are written unconditionally, whatever
        ' values the object holds.
        modXMLHelperFunctions.AppendElement( _
            poElement, "costList" _
        ).SetAttribute("id", purchaseOrder_.CostListId.ToString())
        modXMLHelperFunctions.AppendElement( _
            poElement, "shipToLocation" _
        ).SetAttribute("id", purchaseOrder_.ShipToLocationId.ToString())

        'Add optional child elements
        modXMLHelperFunctions.AppendObjectAsTextElement( _
            poElement, _
            "purchaseOrderNumber", purchaseOrder_.PurchaseOrderNumber, False _
        )
        ' Purchase order number, notes and tax rate go through AppendObjectAsTextElement with the
        ' flag False, which decides whether an empty value is written.
        modXMLHelperFunctions.AppendObjectAsTextElement( _
            poElement, _
            "notes", purchaseOrder_.Notes, False _
        )
        modXMLHelperFunctions.AppendObjectAsTextElement( _
            poElement, _
            "taxRate", purchaseOrder_.TaxRate, False _
        )
        ' Dates are written only when set, in the year-month-day form used by the date filters.
        If Not purchaseOrder_.OrderDate Is Nothing Then
            modXMLHelperFunctions.AppendTextElementIfIsValue( _
                poElement, _
                "orderDate", Format(purchaseOrder_.OrderDate, _
                    "yyyy-MM-dd" _
                ) _
            )
        End If
        If Not purchaseOrder_.ExpectedDeliveryDate Is Nothing Then
            modXMLHelperFunctions.AppendTextElementIfIsValue( _
                poElement, _
                "expectedDeliveryDate", Format(purchaseOrder_.ExpectedDeliveryDate, _
                    "yyyy-MM-dd" _
                ) _
            )
        End If

        'Add custom fields
        AddCustomFieldsUpdateOrCreationElement( _
            poElement, purchaseOrder_.CustomFieldValues, "purchaseOrder" _
        )

        'Execute the command
        Dim commandResponseXmlDocument As XmlDocument = _
            ExecuteAndIfNecessaryTraceCommand( _
                "PurchaseOrder create", _
                commandRootElement.OwnerDocument _
            )

        'Set the new id in the object
        Dim purchaseOrderElement As XmlElement = _
            commandResponseXmlDocument. _
            DocumentElement.SelectSingleNode("purchaseOrderCreate/purchaseOrder")
        ' The new id is read from purchaseOrderCreate/purchaseOrder in the response, and CInt
        ' throws if that attribute is missing.
        purchaseOrder_.SetId( _
            CInt(purchaseOrderElement.GetAttribute("id")) _
        )
        ' Flags are cleared only after the id is stored, so a failure before this point leaves the
        ' object still marked as changed.
        purchaseOrder_.ClearUpdateFlags()

        ' Returns the id just stored in the object.
        Return purchaseOrder_.PurchaseOrderId

    End Function

#End Region

End Class
