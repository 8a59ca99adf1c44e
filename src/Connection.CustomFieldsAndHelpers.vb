' Builds API objects from elements of server response XML and runs commands for the Connection
' class. One creator class per custom field kind gives the same six-argument factory through
' ICustomFieldTypeCreator, and only the job creator uses the processes element. The product
' variant and purchase order line readers get their required ids through
' GetNullableIntFromAttribute, which throws on a missing or non-integer value, and they end with
' ClearUpdateFlags. GetDisplayOptions checks the connection, builds a query and sends it through
' ExecuteAndIfNecessaryTraceCommand. That method hands the request and response to any tracer and
' then checks the response for an error.
Imports Velberix.JobTrackerAPI4.DevelopmentAssistance


Partial Public Class Connection


#Region "Custom Fields"

#Region "Custom Field Types"


    ''' <summary>
    ''' Turns the processes element into a list of process ids with BuildProcessIdList and passes it
    ''' as the sixth constructor argument; no other creator here makes its result depend on
    ''' processesElement_.
    ''' </summary>
    Private Class JobCustomFieldTypeCreator
        Implements ICustomFieldTypeCreator(Of JobCustomFieldType)
        Public Function CreateCustomField(ByVal customFieldTypeId_ As Integer, _
 ByVal customFieldTypeName_ As String, _
 ByVal isInactive_ As Boolean, _
 ByVal isCustomSort_ As Boolean, _
 ByVal customFieldDataType_ As String, _
 ByVal processesElement_ As System.Xml.XmlElement) As JobCustomFieldType Implements ICustomFieldTypeCreator(Of JobCustomFieldType).CreateCustomField
            Dim processIdList As List(Of Integer) = BuildProcessIdList(processesElement_)
            Return New JobCustomFieldType(customFieldTypeId_, _
                 customFieldTypeName_, _
                 isInactive_, _
                 isCustomSort_, _
                 customFieldDataType_, _
                 processIdList)
        End Function
    End Class

    ''' <summary>
    ''' This creator and each one after it ignore processesElement_ and forward the other five
    ''' values unchanged to the matching constructor.
    ''' </summary>
    Private Class JobActivityCustomFieldTypeCreator
        Implements ICustomFieldTypeCreator(Of JobActivityCustomFieldType)
        Public Function CreateCustomField(ByVal customFieldTypeId_ As Integer, _
 ByVal customFieldTypeName_ As String, _
 ByVal isInactive_ As Boolean, _
 ByVal isCustomSort_ As Boolean, _
 ByVal customFieldDataType_ As String, _
 ByVal processesElement_ As System.Xml.XmlElement) As JobActivityCustomFieldType Implements ICustomFieldTypeCreator(Of JobActivityCustomFieldType).CreateCustomField
            Return New JobActivityCustomFieldType(customFieldTypeId_, _
                 customFieldTypeName_, _
                 isInactive_, _
                 isCustomSort_, _
                 customFieldDataType_)
        End Function
    End Class

    Private Class SupplierCustomFieldTypeCreator
        Implements ICustomFieldTypeCreator(Of SupplierCustomFieldType)
        Public Function CreateCustomField(ByVal customFieldTypeId_ As Integer, _
 ByVal customFieldTypeName_ As String, _
 ByVal isInactive_ As Boolean, _
 ByVal isCustomSort_ As Boolean, _
 ByVal customFieldDataType_ As String, _
 ByVal processesElement_ As System.Xml.XmlElement) As SupplierCustomFieldType Implements ICustomFieldTypeCreator(Of SupplierCustomFieldType).CreateCustomField
            Return New SupplierCustomFieldType(customFieldTypeId_, _
                 customFieldTypeName_, _
                 isInactive_, _
                 isCustomSort_, _
                 customFieldDataType_)
        End Function
    End Class
    Private Class PurchaseOrderCustomFieldTypeCreator
        Implements ICustomFieldTypeCreator(Of PurchaseOrderCustomFieldType)
        Public Function CreateCustomField(ByVal customFieldTypeId_ As Integer, _
 ByVal customFieldTypeName_ As String, _
 ByVal isInactive_ As Boolean, _
 ByVal isCustomSort_ As Boolean, _
 ByVal customFieldDataType_ As String, _
 ByVal processesElement_ As System.Xml.XmlElement) As PurchaseOrderCustomFieldType Implements ICustomFieldTypeCreator(Of PurchaseOrderCustomFieldType).CreateCustomField
            Return New PurchaseOrderCustomFieldType(customFieldTypeId_, _
                 customFieldTypeName_, _
                 isInactive_, _
                 isCustomSort_, _
                 customFieldDataType_)
        End Function
    End Class
    Private Class AccountCustomFieldTypeCreator
        Implements ICustomFieldTypeCreator(Of AccountCustomFieldType)
        Public Function CreateCustomField(ByVal customFieldTypeId_ As Integer, _
 ByVal customFieldTypeName_ As String, _
 ByVal isInactive_ As Boolean, _
 ByVal isCustomSort_ As Boolean, _
 ByVal customFieldDataType_ As String, _
 ByVal processesElement_ As System.Xml.XmlElement) As AccountCustomFieldType Implements ICustomFieldTypeCreator(Of AccountCustomFieldType).CreateCustomField
            Return New AccountCustomFieldType(customFieldTypeId_, _
                 customFieldTypeName_, _
                 isInactive_, _
                 isCustomSort_, _
                 customFieldDataType_)
        End Function
    End Class
    Private Class FileCustomFieldTypeCreator
        Implements ICustomFieldTypeCreator(Of FileCustomFieldType)
        Public Function CreateCustomField(ByVal customFieldTypeId_ As Integer, _
 ByVal customFieldTypeName_ As String, _
 ByVal isInactive_ As Boolean, _
 ByVal isCustomSort_ As Boolean, _
 ByVal customFieldDataType_ As String, _
 ByVal processesElement_ As System.Xml.XmlElement) As FileCustomFieldType Implements ICustomFieldTypeCreator(Of FileCustomFieldType).CreateCustomField
            Return New FileCustomFieldType(customFieldTypeId_, _
                 customFieldTypeName_, _
                 isInactive_, _
                 isCustomSort_, _
                 customFieldDataType_)
        End Function
    End Class
    Private Class QuoteCustomFieldTypeCreator
        Implements ICustomFieldTypeCreator(Of QuoteCustomFieldType)
        Public Function CreateCustomField(ByVal customFieldTypeId_ As Integer, _
 ByVal customFieldTypeName_ As String, _
 ByVal isInactive_ As Boolean, _
 ByVal isCustomSort_ As Boolean, _
 ByVal customFieldDataType_ As String, _
 ByVal processesElement_ As System.Xml.XmlElement) As QuoteCustomFieldType Implements ICustomFieldTypeCreator(Of QuoteCustomFieldType).CreateCustomField
            Return New QuoteCustomFieldType(customFieldTypeId_, _
                 customFieldTypeName_, _
                 isInactive_, _
                 isCustomSort_, _
                 customFieldDataType_)
        End Function
    End Class
    Private Class SerialNumberCustomFieldTypeCreator
        Implements ICustomFieldTypeCreator(Of SerialNumberCustomFieldType)
        Public Function CreateCustomField(ByVal customFieldTypeId_ As Integer, _
 ByVal customFieldTypeName_ As String, _
 ByVal isInactive_ As Boolean, _
 ByVal isCustomSort_ As Boolean, _
 ByVal customFieldDataType_ As String, _
 ByVal processesElement_ As System.Xml.XmlElement) As SerialNumberCustomFieldType Implements ICustomFieldTypeCreator(Of SerialNumberCustomFieldType).CreateCustomField
            Return New SerialNumberCustomFieldType(customFieldTypeId_, _
                 customFieldTypeName_, _
                 isInactive_, _
                 isCustomSort_, _
                 customFieldDataType_)
        End Function
    End Class

    ''' <summary>
    ''' One factory signature for every custom field kind, with T limited to CustomFieldType
    ''' subclasses, so code holding a creator gets back the concrete type without casting.
    ''' </summary>
    Private Interface ICustomFieldTypeCreator(Of T As CustomFieldType)
        Function CreateCustomField(ByVal customFieldTypeId_ As Integer, _
ByVal customFieldTypeName_ As String, _
ByVal isInactive_ As Boolean, _
ByVal isCustomSort_ As Boolean, _
ByVal customFieldDataType_ As String, _
ByVal processesElement_ As System.Xml.XmlElement) As T
    End Interface


#End Region

#End Region


#Region "Products"
    ''' <summary>
    ''' Reads a product variant and its parent product, then adds one ProductAttributeValue for each
    ''' productAttributeValue child, in document order. purchaseProducts_ picks the child name
    ''' prefix: True reads the parent from purchaseProduct and builds a PurchaseProductVariant, and
    ''' False reads sellProduct and builds a SellProductVariant. Both ids are required, so a missing
    ''' or non-integer id throws instead of returning a partial object.
    ''' </summary>
    Private Function GetProductVariantFromPVElement(ByVal pvElement_ As System.Xml.XmlElement, ByVal purchaseProducts_ As Boolean) As ProductVariant
        Dim result As ProductVariant
        result = Nothing
        Dim prefix As String = If(purchaseProducts_, "purchase", "sell")
        Dim pvId As Integer = GetNullableIntFromAttribute(pvElement_, "id", True).Value
        Dim pvName As String = GetTextOfChildIfThere(pvElement_, "name", "")

        ' The parent id comes from the id attribute of the child named by the prefix; for example,
        ' prefix "sell" reads the id on sellProduct.
        Dim ppId As Integer = GetNullableIntFromAttribute(pvElement_, "id", True, prefix & "Product").Value
        Dim ppName As String = GetTextOfChildIfThere(pvElement_, prefix & "Product/name", "")
        If purchaseProducts_ Then
            result = New PurchaseProductVariant(pvId, pvName, ppId, ppName)
        Else
            result = New SellProductVariant(pvId, pvName, ppId, ppName)
        End If
        For Each pavElement As System.Xml.XmlElement In pvElement_.SelectNodes("productAttributeValue")
            Dim pavId As Integer = GetNullableIntFromAttribute(pavElement, "id", True).Value
            Dim pavValue As String = GetTextOfChildIfThere(pavElement, "value", "")
            Dim pavDescription As String = GetTextOfChildIfThere(pavElement, "description", "")
            ' seqNum is optional and stays Nothing when it is absent or blank.
            Dim pavSeqNum As System.Nullable(Of Integer) = GetNullableIntFromAttribute(pavElement, "seqNum", False)
            Dim pavIsInactive As Boolean = GetBooleanFromAttribute(pavElement, "isInactive", False)

            ' If this lookup gives Nothing, the required id read below throws the
            ' missing-parameter exception, because GetNullableIntFromAttribute treats a Nothing
            ' element as having no value.
            Dim patElement As System.Xml.XmlElement = GetChildElementIfThere(pavElement, "productAttributeType")
            Dim patId As Integer = GetNullableIntFromAttribute(patElement, "id", True).Value
            Dim patName As String = GetTextOfChildIfThere(patElement, "name", "")

            Dim pav As New ProductAttributeValue(pavId, pavValue, pavDescription, _
                  pavSeqNum, patId, patName, pavIsInactive)
            result.ProductAttributeValues.AddProductAttributeValue(pav)
        Next
        ' Cleared last, after every attribute value has been added, so the new object carries no
        ' update flags from loading.
        result.ClearUpdateFlags()
        Return result
    End Function

#End Region


#Region "Attribute Helpers"

    ''' <summary>
    ''' Reads an integer attribute, optionally from a child found first through xpath_. The text is
    ''' trimmed. An absent element, an absent attribute or blank text gives Nothing. Any text that
    ''' Integer.Parse rejects, including an overflow such as 2147483648, is rethrown as a plain
    ''' Exception naming the attribute and the value. With requireValue_ True, a Nothing result
    ''' throws instead: id=" 42 " returns 42, but id="" throws "Missing expected parameter".
    ''' </summary>
    Friend Shared Function GetNullableIntFromAttribute(ByVal element_ As System.Xml.XmlElement, _
 ByVal attrName_ As String, _
 Optional ByVal requireValue_ As Boolean = False, _
 Optional ByVal xpath_ As String = Nothing) As System.Nullable(Of Integer)
        Dim result As System.Nullable(Of Integer) = Nothing
        ' Only the local copy of element_ is replaced, and a blank xpath_ reads the attribute from
        ' element_ itself.
        If element_ IsNot Nothing AndAlso xpath_ IsNot Nothing AndAlso xpath_.Length > 0 Then
            element_ = GetChildElementIfThere(element_, xpath_)
        End If
        Dim attrText As String
        Dim message As String
        If element_ IsNot Nothing AndAlso element_.HasAttribute(attrName_) Then
            attrText = element_.GetAttribute(attrName_).Trim()
            If attrText.Length > 0 Then
                Try
                    result = Integer.Parse(attrText)
                Catch ex As Exception
                    Throw New Exception("Expected the """ & attrName_ & """ attribute to be an integer.  (Value=" & attrText & ")")
                End Try
            End If
        End If
        If requireValue_ And Not result.HasValue Then
            message = "Missing expected parameter, """ & attrName_ & """."
            ' The xpath is added whenever xpath_ is not Nothing, so an empty xpath_ still shows
            ' "(xpath used=)".
            If xpath_ IsNot Nothing Then
                message = message & "  (xpath used=" & xpath_ & ")"
            End If
            Throw New Exception(message)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same rules as GetNullableIntFromAttribute, but parsed by Decimal.Parse in the invariant
    ''' culture, so a point is the decimal point whatever the caller's culture.
    ''' </summary>
    Friend Shared Function GetNullableDecimalFromAttribute(ByVal element_ As System.Xml.XmlElement, _
 ByVal attrName_ As String, _
 Optional ByVal requireValue_ As Boolean = False, _
 Optional ByVal xpath_ As String = Nothing) As System.Nullable(Of Decimal)
        Dim result As System.Nullable(Of Decimal) = Nothing
        If element_ IsNot Nothing AndAlso xpath_ IsNot Nothing AndAlso xpath_.Length > 0 Then
            element_ = GetChildElementIfThere(element_, xpath_)
        End If
        Dim attrText As String
        Dim message As String
        If element_ IsNot Nothing AndAlso element_.HasAttribute(attrName_) Then
            attrText = element_.GetAttribute(attrName_).Trim()
            If attrText.Length > 0 Then
                Try
                    ' Parsed with the invariant culture and the default number style, so "12.50"
                    ' gives 12.5 and "1,234.5" gives 1234.5 whatever the caller's culture.
                    result = Decimal.Parse(attrText, CultureInfo.InvariantCulture)
                Catch ex As Exception
                    Throw New Exception("Expected the """ & attrName_ & """ attribute to be an number.  (Value=" & attrText & ")")
                End Try
            End If
        End If
        If requireValue_ And Not result.HasValue Then
            message = "Missing expected parameter, """ & attrName_ & """."
            If xpath_ IsNot Nothing Then
                message = message & "  (xpath used=" & xpath_ & ")"
            End If
            Throw New Exception(message)
        End If
        Return result
    End Function

#End Region


#Region "Purchase Orders"
    ''' <summary>
    ''' Builds one purchase order line. A purchaseProductVariant id decides the kind. With an id,
    ''' the line is a PurchaseOrderProductLine holding the variant, its measurements and its serial
    ''' and inventory settings. Without one, it is a PurchaseOrderMiscellaneousLine holding
    ''' miscItemDescription. The line id and the purchase order id are both required. Fields common
    ''' to both kinds are set once after the branch, and update flags are cleared at the end.
    ''' </summary>
    Private Function GetPurchaseOrderLineFromPurchaseOrderLineElement(ByVal purchaseOrderLineElement_ As System.Xml.XmlElement) As PurchaseOrderLine
        Dim purchaseOrderLine As PurchaseOrderLine
        Dim pol As PurchaseOrderMaterialLine
        Dim miscLine As PurchaseOrderMiscellaneousLine
        Dim productLine As PurchaseOrderProductLine
        Dim d As String
        Dim id As Integer = GetNullableIntFromAttribute(purchaseOrderLineElement_, "id", True).Value
        Dim poId As Integer = GetNullableIntFromAttribute(purchaseOrderLineElement_, "id", True, "purchaseOrder").Value
        Dim purchaseProductVariant As PurchaseProductVariant
        ' Optional, unlike the two ids above: Nothing here is what selects a miscellaneous line.
        Dim purchaseProductVariantId As System.Nullable(Of Integer) = GetNullableIntFromAttribute(purchaseOrderLineElement_, "id", False, "purchaseProductVariant")
        purchaseProductVariant = Nothing
        If purchaseProductVariantId.HasValue Then
            ' The variant's own name and its parent product are read through paths from the line
            ' element, not from a separate variant element.
            Dim pvName As String = GetTextOfChildIfThere(purchaseOrderLineElement_, "purchaseProductVariant/name", "")
            Dim ppId As Integer = GetNullableIntFromAttribute(purchaseOrderLineElement_, "id", True, "purchaseProductVariant/purchaseProduct").Value
            Dim ppName As String = GetTextOfChildIfThere(purchaseOrderLineElement_, "purchaseProductVariant/purchaseProduct/name", "")
            purchaseProductVariant = New PurchaseProductVariant(purchaseProductVariantId.Value, pvName, ppId, ppName)
            For Each pavElement As System.Xml.XmlElement In purchaseOrderLineElement_.SelectNodes("purchaseProductVariant/productAttributeValue")
                Dim patElement As System.Xml.XmlElement = GetChildElementIfThere(pavElement, "productAttributeType")
                ' Read with CInt on the raw attribute instead of the helper, so a missing or
                ' non-numeric id throws InvalidCastException rather than the helper's message.
                Dim pavId As Integer = CInt(pavElement.GetAttribute("id"))
                Dim pavValue As String = GetTextOfChildIfThere(pavElement, "value", "")
                Dim pavDescription As String = GetTextOfChildIfThere(pavElement, "description", "")
                Dim pavSeqNum As System.Nullable(Of Integer) = GetNullableIntFromAttribute(pavElement, "seqNum", False)
                Dim patId As Integer = GetNullableIntFromAttribute(patElement, "id", True).Value
                Dim patName As String = GetTextOfChildIfThere(patElement, "name", "")
                Dim pavIsInactive As Boolean = GetBooleanFromAttribute(pavElement, "isInactive", False)

                Dim pav As New ProductAttributeValue(pavId, pavValue, pavDescription, _
                      pavSeqNum, patId, patName, pavIsInactive)
                purchaseProductVariant.ProductAttributeValues.AddProductAttributeValue(pav)
            Next
        End If
        If purchaseProductVariant Is Nothing Then
            miscLine = New PurchaseOrderMiscellaneousLine(poId, id)
            miscLine.MiscItemDescription = GetTextOfChildIfThere(purchaseOrderLineElement_, "miscItemDescription", "")
            purchaseOrderLine = miscLine
            ' purchaseOrderLine and pol refer to this same object, typed as PurchaseOrderLine and
            ' PurchaseOrderMaterialLine, so the shared setters after the If reach either kind of
            ' line.
            pol = miscLine
        Else
            productLine = New PurchaseOrderProductLine(poId, id, purchaseProductVariant)
            productLine.SetMeasurementDescription(GetTextOfChildIfThere(purchaseOrderLineElement_, "measurementDescription", ""))
            ' Decimal.Parse fails on empty text, so the "" fallback does not turn a missing
            ' serializableQty into zero; the element must hold a number.
            productLine.SetSerializableQuantity(Decimal.Parse(GetTextOfChildIfThere(purchaseOrderLineElement_, "serializableQty", ""), CultureInfo.InvariantCulture))
            productLine.SetIsSerializable(GetBooleanFromAttribute(purchaseOrderLineElement_, "isSerializable", False))
            productLine.SetIsInventoried(GetBooleanFromAttribute(purchaseOrderLineElement_, "isInventoried", False))
            ' Measurements are added in document order, each converted from the element text with
            ' Decimal.Parse.
            For Each measurementElement As System.Xml.XmlElement In purchaseOrderLineElement_.SelectNodes("measurement")
                productLine.Measurements.AddMeasurement(New Measurement(Decimal.Parse(measurementElement.InnerText, CultureInfo.InvariantCulture)))
            Next

            purchaseOrderLine = productLine
            pol = productLine
        End If
        purchaseOrderLine.SetLineDescription(GetTextOfChildIfThere(purchaseOrderLineElement_, "lineDescription", ""))
        pol.SetStatus(GetTextOfChildIfThere(purchaseOrderLineElement_, "status", ""))
        ' The same holds for receivedQty, totalUnits, totalCost, unitCost and orderedQty: each is
        ' parsed with the invariant culture and must be present and numeric, or Decimal.Parse
        ' throws.
        pol.SetReceivedQuantity(Decimal.Parse(GetTextOfChildIfThere(purchaseOrderLineElement_, "receivedQty", ""), CultureInfo.InvariantCulture))
        pol.SetTotalUnitsDescription(GetTextOfChildIfThere(purchaseOrderLineElement_, "totalUnitsDescription", ""))
        pol.SetTotalUnits(Decimal.Parse(GetTextOfChildIfThere(purchaseOrderLineElement_, "totalUnits", ""), CultureInfo.InvariantCulture))
        pol.SetTotalCost(Decimal.Parse(GetTextOfChildIfThere(purchaseOrderLineElement_, "totalCost", ""), CultureInfo.InvariantCulture))
        pol.SetUnitName(GetTextOfChildIfThere(purchaseOrderLineElement_, "unitName", ""))
        pol.UnitCost = Decimal.Parse(GetTextOfChildIfThere(purchaseOrderLineElement_, "unitCost", ""), CultureInfo.InvariantCulture)
        pol.OrderedQuantity = Decimal.Parse(GetTextOfChildIfThere(purchaseOrderLineElement_, "orderedQty", ""), CultureInfo.InvariantCulture)
        pol.IsTaxable = GetBooleanFromAttribute(purchaseOrderLineElement_, "isTaxable", False)
        d = GetTextOfChildIfThere(purchaseOrderLineElement_, "deliveryDate", "")
        pol.SetDeliveryDate(ParseDate(d))
        ' Cleared only after every setter and property assignment above, so any flags raised while
        ' loading are dropped.
        purchaseOrderLine.ClearUpdateFlags()
        Return purchaseOrderLine
    End Function

#End Region


#Region "Display Options"

    ''' <summary>
    ''' Checks the connection first, then asks only for currencySymbol and dateFormat. Both are read
    ''' from the displayOptionsQuery element of the response, with "" as the fallback passed to
    ''' GetTextOfChildIfThere.
    ''' </summary>
    Public Function GetDisplayOptions() As DisplayOptions
        ValidateConnected()
        Dim doc As System.Xml.XmlElement = CreateCommandDocument("displayOptionsQuery", "4")
        Dim includeElement As System.Xml.XmlElement = AppendElement(doc, "include")
        AppendElements(includeElement, "currencySymbol", "dateFormat")

        ' The command is built as an element, so its owning document is what gets sent.
        Dim responseDoc As System.Xml.XmlDocument = ExecuteAndIfNecessaryTraceCommand("Display options query", doc.OwnerDocument)

        Return New DisplayOptions(GetTextOfChildIfThere(responseDoc.DocumentElement, "displayOptionsQuery/currencySymbol", ""), _
           GetTextOfChildIfThere(responseDoc.DocumentElement, "displayOptionsQuery/dateFormat", ""))
    End Function


#End Region


#Region "Cost Lists"

#End Region

    ''' <summary>
    ''' Sends doc_ and returns the response, with optional tracing around the call. When a tracer is
    ''' set, the request is first replaced by the result of BeautifyXml, and that document is the
    ''' one executed. Tracer exceptions are caught and dropped, so tracing cannot stop a command.
    ''' The response is traced before TestForErrorResponse runs, so error responses reach the tracer
    ''' too.
    ''' </summary>
    Private Function ExecuteAndIfNecessaryTraceCommand(ByVal commandDescription_ As String, _
 ByVal doc_ As System.Xml.XmlDocument) As System.Xml.XmlDocument
        If m_commandTracer IsNot Nothing Then
            doc_ = BeautifyXml(doc_)
            Try
                m_commandTracer.Command(commandDescription_, doc_.OuterXml)
            Catch ex As Exception

            End Try
        End If
        Dim responseDoc As System.Xml.XmlDocument = ExecuteCommand(doc_, False)
        If m_commandTracer IsNot Nothing Then
            Try
                m_commandTracer.CommandResponse(commandDescription_, BeautifyXmlToText(responseDoc))
            Catch ex As Exception

            End Try
        End If
        TestForErrorResponse(responseDoc)
        Return responseDoc
    End Function

    ''' <summary>
    ''' Setting Nothing turns tracing off; ExecuteAndIfNecessaryTraceCommand checks this field on
    ''' each call, so a change takes effect from the next command.
    ''' </summary>
    Public Property CommandTracer() As ICommandTracer
        Get
            Return m_commandTracer
        End Get
        Set(ByVal value As ICommandTracer)
            m_commandTracer = value
        End Set
    End Property

    Public Property CompressRequests() As Boolean
        Get
            Return m_compressRequests
        End Get
        Set(ByVal value As Boolean)
            m_compressRequests = value
        End Set
    End Property

    Public Property CompressResponses() As Boolean
        Get
            Return m_compressResponses
        End Get
        Set(ByVal value As Boolean)
            m_compressResponses = value
        End Set
    End Property

    ''' <summary>
    ''' True when every bit of flagsToTestFor_ is set in flagsToTest_. For example, 5 (binary 101)
    ''' against 7 gives 5 And 7 = 5, so True; against 4 it gives 4, so False. A flagsToTestFor_ of 0
    ''' always gives True.
    ''' </summary>
    Friend Shared Function AreAllFlagsSet(ByVal flagsToTestFor_ As Integer, ByVal flagsToTest_ As Integer) As Boolean
        Return (flagsToTestFor_ And flagsToTest_) = flagsToTestFor_
    End Function

    ''' <summary>
    ''' True when at least one bit is shared: 5 against 4 gives 4, so True, and 5 against 2 gives 0,
    ''' so False. A flagsToTestFor_ of 0 always gives False.
    ''' </summary>
    Friend Shared Function AreAnyFlagsSet(ByVal flagsToTestFor_ As Integer, ByVal flagsToTest_ As Integer) As Boolean
        Return Not ((flagsToTestFor_ And flagsToTest_) = 0)
    End Function

    Public Enum GetJobForm_FieldInclusionType_Enum
        'NOTE:  Do NOT renumber
        NoFields = 0
        ExcludeEmptyFields = 1
        AllFields = 2
    End Enum

    Private Enum JobActivityCreationType_Enum
        jactNoSeries = 0
        jactNewSeries = 1
        jactExistingSeries = 2
    End Enum

    Private Enum JobActivityUpdateType_Enum
        jautNoSeriesChanges = 0
        jautRemoveFromSeries = 1
        jautNewSeries = 2
        jautExistingSeries = 3
        jautExtendSeries = 4
    End Enum

End Class
