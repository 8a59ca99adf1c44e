' Builds XML command documents for purchase orders, purchase order lines and product variants,
' sends them through ExecuteAndIfNecessaryTraceCommand, and reads ids or objects back out of the
' returned XmlDocument. Each command starts from CreateCommandDocument with a command name and
' version "4", gets child elements through AppendElement and its text helpers, and is then
' executed once. Update methods send only fields whose Modified flag is set, then call
' ClearUpdateFlags. Create methods write the new server id back into the caller's object. The many
' public overloads funnel into a few Friend or Private workers that hold the real logic.
Imports System.Xml
Imports System.Reflection

Partial Public Class Connection


#Region "Purchase Order and Purchase Order Line"

    ''' <summary>
    ''' Sends only the purchase order fields whose Modified flag is set, keyed by PurchaseOrderId.
    ''' With no flags set, the command still goes out with just the id and the custom field element.
    ''' </summary>
    Public Sub UpdatePurchaseOrder(ByVal purchaseOrder_ As PurchaseOrder)

        ValidateConnected()

        Dim elCommand As XmlElement = CreateCommandDocument("purchaseOrderUpdate", "4")
        Dim elPO As XmlElement = AppendElement(elCommand, "purchaseOrder")
        elPO.SetAttribute("id", purchaseOrder_.PurchaseOrderId.ToString)

        If purchaseOrder_.ModifiedShipToLocation Then
            AppendElement(elPO, "shipToLocation").SetAttribute("id", purchaseOrder_.ShipToLocationId.ToString)
        End If

        If purchaseOrder_.ModifiedCostList Then
            AppendElement(elPO, "costList").SetAttribute("id", purchaseOrder_.CostListId.ToString)
        End If

        If purchaseOrder_.ModifiedSupplier Then
            AppendElement(elPO, "supplier").SetAttribute("id", purchaseOrder_.SupplierId.ToString)
        End If

        If purchaseOrder_.ModifiedPurchaseOrderNumber Then
            AppendObjectAsTextElement(elPO, "purchaseOrderNumber", purchaseOrder_.PurchaseOrderNumber, True)
        End If

        If purchaseOrder_.ModifiedNotes Then
            AppendObjectAsTextElement(elPO, "notes", purchaseOrder_.Notes, True)
        End If

        If purchaseOrder_.ModifiedTaxRate Then
            AppendObjectAsTextElement(elPO, "taxRate", purchaseOrder_.TaxRate, True)
        End If
        If purchaseOrder_.ModifiedExpectedDeliveryDate Then
            ' Dates go out as ISO "yyyy-MM-dd" text, so any time-of-day part is dropped; for
            ' example, a date of the fifth of March with a time of 14:30 is sent as "....-03-05".
            AppendObjectAsTextElement(elPO, "expectedDeliveryDate", Format(purchaseOrder_.ExpectedDeliveryDate, "yyyy-MM-dd"), True)
        End If
        If purchaseOrder_.ModifiedOrderDate Then
            AppendObjectAsTextElement(elPO, "orderDate", Format(purchaseOrder_.OrderDate, "yyyy-MM-dd"), True)
        End If
        ' Custom field values are added on every call, whether or not any standard field changed.
        AddCustomFieldsUpdateOrCreationElement(elPO, purchaseOrder_.CustomFieldValues, "purchaseOrder")

        ExecuteAndIfNecessaryTraceCommand("purchaseOrder update", elCommand.OwnerDocument)
        ' Flags are cleared only after the command returns, so if execution throws they stay set
        ' and a retry resends the same fields.
        purchaseOrder_.ClearUpdateFlags()

    End Sub

    ''' <summary>
    ''' The ids here are purchase order ids, so the result holds every line of each listed order.
    ''' </summary>
    Public Function GetPurchaseOrderLinesOfPurchaseOrders(ByVal purchaseOrderIds_ As IEnumerable(Of Integer)) As List(Of PurchaseOrderLine)
        Return GetPurchaseOrderLines(purchaseOrderIds_, Nothing)
    End Function

    ''' <summary>
    ''' The array argument resolves to the IEnumerable(Of Integer) overload, which filters by line
    ''' id rather than by purchase order id. The result is Nothing when no line with that id comes
    ''' back.
    ''' </summary>
    Public Function GetPurchaseOrderLine(ByVal purchaseOrderLineId_ As Integer) As PurchaseOrderLine
        Dim polList As List(Of PurchaseOrderLine) = GetPurchaseOrderLines(New Integer() {purchaseOrderLineId_})
        If polList.Count > 0 Then
            Return polList(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A single Integer is taken as a purchase order id, while the IEnumerable(Of Integer) overload
    ''' below takes line ids, so passing one id versus a one-element array changes the meaning of
    ''' the id.
    ''' </summary>
    Public Function GetPurchaseOrderLines(ByVal purchaseOrderId_ As Integer) As List(Of PurchaseOrderLine)
        Return GetPurchaseOrderLines(New Integer() {purchaseOrderId_}, Nothing)
    End Function

    Public Function GetPurchaseOrderLines(ByVal purchaseOrderLineIds_ As IEnumerable(Of Integer)) As List(Of PurchaseOrderLine)
        Return GetPurchaseOrderLines(Nothing, purchaseOrderLineIds_)
    End Function

    ''' <summary>
    ''' Either argument may be Nothing. Order ids become purchaseOrder filter children and line ids
    ''' become purchaseOrderLine children of the same filter element.
    ''' </summary>
    Friend Function GetPurchaseOrderLines(ByVal poIds_ As IEnumerable(Of Integer), ByVal poLineIds_ As IEnumerable(Of Integer)) As List(Of PurchaseOrderLine)

        Dim polList As New List(Of PurchaseOrderLine)
        Dim poId As Integer
        Dim pollId As Integer

        Dim elCommand As XmlElement = CreateCommandDocument("purchaseOrderLineQuery", "4")
        Dim elFilter As XmlElement = AppendElement(elCommand, "filter")
        ' Stays True unless at least one id is added from either sequence; an empty filter means
        ' no request is sent.
        Dim filterIsEmpty As Boolean = True

        If Not poIds_ Is Nothing Then
            For Each poId In poIds_
                filterIsEmpty = False
                Dim elC As XmlElement = AppendElement(elFilter, "purchaseOrder")
                elC.SetAttribute("id", poId.ToString)
            Next
        End If
        If Not poLineIds_ Is Nothing Then
            For Each pollId In poLineIds_
                filterIsEmpty = False
                Dim elC As XmlElement = AppendElement(elFilter, "purchaseOrderLine")
                elC.SetAttribute("id", pollId.ToString)
            Next
        End If

        ' With no ids, the method returns an empty list without checking the connection or
        ' contacting the server.
        If Not filterIsEmpty Then

            ValidateConnected()
            ' The include/all element asks the query to return every field, which
            ' GetPurchaseOrderLineFromPurchaseOrderLineElement then reads.
            AppendElement(AppendElement(elCommand, "include"), "all")
            Dim xmlDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("PurchaseOrderLine query", elCommand.OwnerDocument)

            ' Each child of the purchaseOrderLineQuery result element becomes one line object, in
            ' the order the response lists them.
            For Each elPOL As XmlElement In xmlDoc.DocumentElement.SelectNodes("purchaseOrderLineQuery/*")
                polList.Add(GetPurchaseOrderLineFromPurchaseOrderLineElement(elPOL))
            Next

        End If

        Return polList

    End Function

    Public Function CreatePurchaseOrderProductLine(ByVal purchaseOrderProductLine_ As PurchaseOrderProductLine) As Integer
        Return CreatePurchaseOrderLine(purchaseOrderProductLine_)
    End Function

    Public Function CreatePurchaseOrderMiscellaneousLine(ByVal purchaseOrderMiscellaneousLine_ As PurchaseOrderMiscellaneousLine) As Integer
        Return CreatePurchaseOrderLine(purchaseOrderMiscellaneousLine_)
    End Function

    ''' <summary>
    ''' Creating lines from a split line is the same operation as splitting, so both names share one
    ''' implementation.
    ''' </summary>
    Public Sub CreatePurchaseOrderLines(ByVal purchaseOrderSplitLine_ As PurchaseOrderSplitLine)
        SplitPurchaseOrderLine(purchaseOrderSplitLine_)
    End Sub

    Public Sub CreatePurchaseOrderLines(ByVal purchaseOrderSplitLines_ As IEnumerable(Of PurchaseOrderSplitLine))
        SplitPurchaseOrderLines(purchaseOrderSplitLines_)
    End Sub

    ''' <summary>
    ''' Wraps the single split line in an array so that one request path handles both the single and
    ''' batch cases.
    ''' </summary>
    Public Sub SplitPurchaseOrderLine(ByVal purchaseOrderSplitLine_ As PurchaseOrderSplitLine)
        SplitPurchaseOrderLines(New PurchaseOrderSplitLine() {purchaseOrderSplitLine_})
    End Sub

    ''' <summary>
    ''' All split lines go into one purchaseOrderLineCreate command, and the response is matched
    ''' back to each input measurement set through a requestId. A Nothing argument returns at once,
    ''' but an empty sequence still sends a command with no split lines.
    ''' </summary>
    Public Sub SplitPurchaseOrderLines(ByVal purchaseOrderSplitLines_ As IEnumerable(Of PurchaseOrderSplitLine))

        If purchaseOrderSplitLines_ Is Nothing Then Exit Sub
        ValidateConnected()

        ' Position of the current split line within the input sequence, used as the first half of
        ' each requestId.
        Dim polIndex As Integer = 0

        Dim elCommand As XmlElement = CreateCommandDocument("purchaseOrderLineCreate", "4")

        Dim purchaseOrderSplitLine As PurchaseOrderSplitLine

        Dim splitLineIndex As Integer

        ' Holds the input in enumeration order so that the index in a returned requestId can pick
        ' out the same split line without enumerating the caller's sequence a second time.
        Dim lineCreateSplitList As New List(Of PurchaseOrderSplitLine)

        For Each purchaseOrderSplitLine In purchaseOrderSplitLines_

            ''// keep track of each po line
            lineCreateSplitList.Add(purchaseOrderSplitLine)

            ''// add a splitLine element for a new po line
            Dim elNewPol As XmlElement = AppendElement(elCommand, "purchaseOrderSplitLine")
            ' The existing line being split is referenced by its id, and each SplitMeasurement
            ' below becomes one splitLine child of it.
            AppendElement(elNewPol, "purchaseOrderLine").SetAttribute("id", purchaseOrderSplitLine.PurchaseOrderLineId.ToString)
            ' Restarts at zero for each split line, so the second half of a requestId is local to
            ' its split line.
            splitLineIndex = 0

            For Each slm As PurchaseOrderSplitLine.SplitMeasurement In purchaseOrderSplitLine.SplitMeasurements

                Dim elSplitData As XmlElement = AppendElement(elNewPol, "splitLine")

                ''// we're going to id each po line by the link sequence in the command and the index of that measurement set.  Then, on the result, it can be matched up
                elSplitData.SetAttribute("requestId", polIndex.ToString & ":" & splitLineIndex.ToString)

                Dim measurement As Measurement
                For Each measurement In slm.Measurements
                    ' Each measurement of the set is written as its own measurement element, in
                    ' the order Measurements yields them.
                    AppendObjectAsTextElement(elSplitData, "measurement", measurement.Value, True)
                Next
                AppendObjectAsTextElement(elSplitData, "availableQuantity", slm.AvailableQuantity, False)

                ' Serial number and receipt ids are optional; a Nothing list simply adds no
                ' elements.
                If Not slm.UnreceivedSerialNumberIds Is Nothing Then
                    For Each unreceivedSerialNumberId As Integer In slm.UnreceivedSerialNumberIds
                        AppendElement(elSplitData, "unreceivedSerialNumber").SetAttribute("id", unreceivedSerialNumberId.ToString)
                    Next
                End If

                If Not slm.PurchaseOrderReceiptIds Is Nothing Then
                    For Each purchaseOrderReceiptId As Integer In slm.PurchaseOrderReceiptIds
                        AppendElement(elSplitData, "purchaseOrderReceipt").SetAttribute("id", purchaseOrderReceiptId.ToString)
                    Next
                End If
                splitLineIndex += 1
            Next
            polIndex += 1
        Next

        ' The request is sent only after every split line has been written, so the whole batch is
        ' one round trip.
        Dim xmlDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("PurchaseOrderLine create", elCommand.OwnerDocument)

        ''// result
        For Each elSplitResult As XmlElement In xmlDoc.DocumentElement.SelectNodes("purchaseOrderLineCreate/purchaseOrderSplitLine/splitLine")
            ' A requestId of "1:2" gives polIndex 1 and splitLineIndex 2, meaning the third
            ' measurement set of the second split line in the input.
            Dim requestQualifiers As String() = elSplitResult.GetAttribute("requestId").Split(":"c)
            polIndex = CType(requestQualifiers(0), Integer)
            splitLineIndex = CType(requestQualifiers(1), Integer)
            purchaseOrderSplitLine = lineCreateSplitList(polIndex)
            Dim slm As PurchaseOrderSplitLine.SplitMeasurement = purchaseOrderSplitLine.SplitMeasurements(splitLineIndex)
            ' The new line id is stored on the matching SplitMeasurement, so callers read the
            ' results from the objects they passed in.
            slm.SetNewPurchaseOrderLineId(CInt(GetChildElementIfThere(elSplitResult, "purchaseOrderLine").GetAttribute("id")))
        Next

    End Sub

    ''' <summary>
    ''' Product and miscellaneous lines share this path, and PurchaseOrderLineType chooses the
    ''' element name and which extra fields are written. The object must be new, with a
    ''' PurchaseOrderLineId of zero; on success that id is replaced by the server's id.
    ''' </summary>
    Private Function CreatePurchaseOrderLine(ByVal purchaseOrderLine_ As PurchaseOrderMaterialLine) As Integer

        If purchaseOrderLine_.PurchaseOrderLineId <> 0 Then
            Throw New Exception("When creating a purchase order line, you must use a new PO Line object.")
        Else

            ValidateConnected()

            Dim isPurchaseProductLine As Boolean = (purchaseOrderLine_.PurchaseOrderLineType = PurchaseOrderLine.PurchaseOrderLineType_Enum.Product)
            Dim elCommand As XmlElement = CreateCommandDocument("purchaseOrderLineCreate", "4")
            ' IIf returns Object, so ToString turns the chosen element name back into a String.
            Dim elLine As XmlElement = AppendElement(elCommand, IIf(isPurchaseProductLine, "purchaseOrderProductLine", "purchaseOrderMiscellaneousLine").ToString)
            AppendElement(elLine, "purchaseOrder").SetAttribute("id", purchaseOrderLine_.PurchaseOrderId.ToString)

            If purchaseOrderLine_.ModifiedIsTaxable Then
                ' Taxability is sent as an attribute of "1" or "0", and only when it was changed
                ' on the object.
                elLine.SetAttribute("isTaxable", IIFG(Of String)(purchaseOrderLine_.IsTaxable, "1", "0"))
            End If

            ' Ordered quantity is always sent on create, formatted with the invariant culture so
            ' the decimal separator is always a period.
            AppendTextElementIfIsValue(elLine, "orderedQty", purchaseOrderLine_.OrderedQuantity.ToString(CultureInfo.InvariantCulture))

            ' Miscellaneous lines always send a unit cost, while product lines send one only when
            ' it was set explicitly.
            If purchaseOrderLine_.ModifiedUnitCost Or Not isPurchaseProductLine Then
                AppendTextElementIfIsValue(elLine, "unitCost", purchaseOrderLine_.UnitCost.ToString(CultureInfo.InvariantCulture))
            End If

            If Not isPurchaseProductLine Then
                ' PurchaseOrderLineType must agree with the object's runtime type, or this cast
                ' throws InvalidCastException.
                Dim purchaseMiscellaneousLine As PurchaseOrderMiscellaneousLine = CType(purchaseOrderLine_, PurchaseOrderMiscellaneousLine)
                AppendTextElementIfIsValue(elLine, "miscItemDescription", purchaseMiscellaneousLine.MiscItemDescription)
            Else
                ' A product line must name a variant, and the check runs before any variant
                ' element is added.
                Dim purchaseProductLine As PurchaseOrderProductLine = CType(purchaseOrderLine_, PurchaseOrderProductLine)
                If purchaseProductLine.PurchaseProductVariant Is Nothing Then
                    Throw New Exception("Missing PurchaseProductVariant creating a PurchaseOrderProductLine.")
                End If
                Dim measurement As Measurement
                For Each measurement In purchaseProductLine.Measurements
                    AppendTextElementIfIsValue(elLine, "measurement", measurement.Value.ToString(CultureInfo.InvariantCulture))
                Next
                ' A positive variant id references an existing variant directly. Otherwise the
                ' variant is described by its product id and attribute values, in the same form as
                ' the by-values variant query below.
                If purchaseProductLine.PurchaseProductVariant.ProductVariantId > 0 Then
                    AppendElement(elLine, "purchaseProductVariant").SetAttribute("id", purchaseProductLine.PurchaseProductVariant.ProductVariantId.ToString)
                Else
                    Dim elPv As XmlElement = AppendElement(elLine, "purchaseProductVariantByValues")
                    AppendElement(elPv, "purchaseProduct").SetAttribute("id", purchaseProductLine.PurchaseProductVariant.ProductId.ToString)
                    For Each pav As ProductAttributeValue In purchaseProductLine.PurchaseProductVariant.ProductAttributeValues
                        ' Each attribute value is sent by id when it has one. Otherwise it is sent
                        ' as a type, given by id or else by name, together with its value text.
                        If pav.ProductAttributeValueId > 0 Then
                            AppendElement(elPv, "productAttributeValue").SetAttribute("id", pav.ProductAttributeValueId.ToString)
                        Else
                            Dim elTemp As XmlElement = AppendElement(elPv, "productAttributeValueValue")
                            If pav.ProductAttributeTypeId > 0 Then
                                AppendElement(elTemp, "productAttributeType").SetAttribute("id", pav.ProductAttributeTypeId.ToString)
                            Else
                                AppendTextElementIfIsValue(elTemp, "productAttributeTypeName", pav.ProductAttributeTypeName)
                            End If
                            AppendTextElementIfIsValue(elTemp, "value", pav.Value)
                        End If
                    Next
                End If
            End If

            Dim xmlDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("PurchaseOrderLine create", elCommand.OwnerDocument)
            ' The first child of the purchaseOrderLineCreate result element carries the new line's
            ' id attribute.
            Dim elResult As XmlElement = CType(xmlDoc.DocumentElement.SelectSingleNode("purchaseOrderLineCreate/*"), XmlElement)
            purchaseOrderLine_.SetPurchaseOrderLineId(CInt(elResult.GetAttribute("id")))
            ' The new id is set before the flags are cleared, so the object goes straight from new
            ' to saved with no pending changes.
            purchaseOrderLine_.ClearUpdateFlags()
            Return purchaseOrderLine_.PurchaseOrderLineId

        End If

    End Function

    ''' <summary>
    ''' Both update wrappers share UpdatePurchaseOrderLine, which reads the line type from the
    ''' object itself.
    ''' </summary>
    Public Sub UpdatePurchaseOrderProductLine(ByVal purchaseOrderProductLine_ As PurchaseOrderProductLine)
        UpdatePurchaseOrderLine(purchaseOrderProductLine_)
    End Sub

    Public Sub UpdatePurchaseOrderMiscellaneousLine(ByVal purchaseOrderMiscellaneousLine_ As PurchaseOrderMiscellaneousLine)
        UpdatePurchaseOrderLine(purchaseOrderMiscellaneousLine_)
    End Sub

    ''' <summary>
    ''' The object must already have a server id; only fields whose Modified flag is set are written
    ''' under an element named for the line type.
    ''' </summary>
    Private Sub UpdatePurchaseOrderLine(ByVal purchaseOrderLine_ As PurchaseOrderMaterialLine)

        If purchaseOrderLine_.PurchaseOrderLineId = 0 Then
            Throw New Exception("When updating a purchase order line, you must use an updated PO Line object.")
        Else
            ValidateConnected()

            Dim isPurchaseProductLine As Boolean = (purchaseOrderLine_.PurchaseOrderLineType = PurchaseOrderLine.PurchaseOrderLineType_Enum.Product)

            Dim elCommand As XmlElement = CreateCommandDocument("purchaseOrderLineUpdate", "4")
            Dim elLine As XmlElement = AppendElement(elCommand, IIf(isPurchaseProductLine, "purchaseOrderProductLine", "purchaseOrderMiscellaneousLine").ToString)
            elLine.SetAttribute("id", purchaseOrderLine_.PurchaseOrderLineId.ToString)

            If purchaseOrderLine_.ModifiedIsTaxable Then
                elLine.SetAttribute("isTaxable", IIFG(Of String)(purchaseOrderLine_.IsTaxable, "1", "0"))
            End If

            If purchaseOrderLine_.ModifiedOrderedQuantity Then
                AppendTextElementIfIsValue(elLine, "orderedQty", purchaseOrderLine_.OrderedQuantity.ToString(CultureInfo.InvariantCulture))
            End If

            If purchaseOrderLine_.ModifiedUnitCost Then
                AppendTextElementIfIsValue(elLine, "unitCost", purchaseOrderLine_.UnitCost.ToString(CultureInfo.InvariantCulture))
            End If

            If isPurchaseProductLine Then
                Dim purchaseProductLine As PurchaseOrderProductLine = CType(purchaseOrderLine_, PurchaseOrderProductLine)
                ' When measurements are flagged as changed, the full set is resent rather than
                ' only the values that changed.
                If purchaseProductLine.ModifiedMeasurements Then
                    For Each measurement As Measurement In purchaseProductLine.Measurements
                        AppendTextElementIfIsValue(elLine, "measurement", measurement.Value.ToString(CultureInfo.InvariantCulture))
                    Next
                End If
            Else
                Dim purchaseMiscellaneousLine As PurchaseOrderMiscellaneousLine = CType(purchaseOrderLine_, PurchaseOrderMiscellaneousLine)
                If purchaseMiscellaneousLine.ModifiedMiscItemDescription Then
                    AppendTextElementIfIsValue(elLine, "miscItemDescription", purchaseMiscellaneousLine.MiscItemDescription)
                End If
            End If

            ' The response is not read; success is taken from the call returning normally.
            ExecuteAndIfNecessaryTraceCommand("PurchaseOrderLine update", elCommand.OwnerDocument)

            purchaseOrderLine_.ClearUpdateFlags()

        End If

    End Sub

#End Region


#Region "PurchaseProductVariant and SellProductVariant Code"

    ''' <summary>
    ''' A placeholder variant carrying only the id sends the lookup down the same path as a batch
    ''' lookup. The result is Nothing when nothing comes back.
    ''' </summary>
    Public Function GetPurchaseProductVariant(ByVal variantId_ As Integer) As PurchaseProductVariant
        Dim pvList As List(Of PurchaseProductVariant) = GetPurchaseProductVariants(New PurchaseProductVariant() {New PurchaseProductVariant(variantId_, Nothing, 0, Nothing)})
        If pvList.Count > 0 Then
            Return pvList(0)
        End If
        Return Nothing
    End Function

    Public Function GetSellProductVariant(ByVal variantId_ As Integer) As SellProductVariant
        Dim pvList As List(Of SellProductVariant) = GetSellProductVariants(New SellProductVariant() {New SellProductVariant(variantId_, Nothing, 0, Nothing)})
        If pvList.Count > 0 Then
            Return pvList(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The generic worker returns Object, so each public overload casts it back to the list type
    ''' that its Boolean argument asked for.
    ''' </summary>
    Public Function GetPurchaseProductVariants(ByVal purchaseProductVariants_ As IEnumerable(Of PurchaseProductVariant)) As List(Of PurchaseProductVariant)
        Return CType(GetPurchaseOrSellProductVariants(Of PurchaseProductVariant)(purchaseProductVariants_, True), List(Of PurchaseProductVariant))
    End Function

    Public Function GetSellProductVariants(ByVal sellProductVariants_ As IEnumerable(Of SellProductVariant)) As List(Of SellProductVariant)
        Return CType(GetPurchaseOrSellProductVariants(Of SellProductVariant)(sellProductVariants_, False), List(Of SellProductVariant))
    End Function

    Public Function GetPurchaseProductVariants(ByVal purchaseProductVariantIds_ As IEnumerable(Of Integer)) As List(Of PurchaseProductVariant)
        Return CType(GetPurchaseOrSellProductVariants(purchaseProductVariantIds_, Nothing, True), List(Of PurchaseProductVariant))
    End Function

    Public Function GetSellProductVariants(ByVal sellProductVariantIds_ As IEnumerable(Of Integer)) As List(Of SellProductVariant)
        Return CType(GetPurchaseOrSellProductVariants(sellProductVariantIds_, Nothing, False), List(Of SellProductVariant))
    End Function

    ''' <summary>
    ''' Splits the given variants into those with a positive variant id, looked up by id, and those
    ''' with only a positive product id, looked up by attribute values. A variant with neither
    ''' throws APIException before any request is built.
    ''' </summary>
    Friend Function GetPurchaseOrSellProductVariants(Of T As ProductVariant)(ByVal pvs_ As IEnumerable(Of T), ByVal purchaseProducts_ As Boolean) As Object
        Dim pv As ProductVariant
        Dim ids As New List(Of Integer)
        Dim pvsToLookupByValue As New List(Of ProductVariant)
        For Each pv In pvs_
            If pv.ProductVariantId > 0 Then
                ids.Add(pv.ProductVariantId)
            Else
                If pv.ProductId > 0 Then
                    pvsToLookupByValue.Add(pv)
                Else
                    Throw New APIException("When looking up product variants, either the variant id must be set, or the product and a set of attribute values must be set.", APIException.APIErrorCodes_Enum.GeneralException)
                End If
            End If
        Next
        Return GetPurchaseOrSellProductVariants(ids, pvsToLookupByValue, purchaseProducts_)
    End Function

    ''' <summary>
    ''' The prefix "purchase" or "sell" builds every element name, so the same code produces, for
    ''' example, purchaseProductVariantQuery or sellProductVariantByValuesQuery. The returned Object
    ''' is a List of the matching variant type and is empty when there is nothing to look up.
    ''' </summary>
    Friend Function GetPurchaseOrSellProductVariants(ByVal variantIds_ As IEnumerable(Of Integer), ByVal pvsForLookupByValue_ As List(Of ProductVariant), ByVal purchaseProducts_ As Boolean) As Object

        Dim purchaseList As List(Of PurchaseProductVariant) = Nothing
        Dim sellList As List(Of SellProductVariant) = Nothing
        Dim returnValue As Object = Nothing
        Dim strPrefix As String = Nothing
        If purchaseProducts_ Then
            purchaseList = New List(Of PurchaseProductVariant)
            returnValue = purchaseList
            strPrefix = "purchase"
        Else
            sellList = New List(Of SellProductVariant)
            returnValue = sellList
            strPrefix = "sell"
        End If
        Dim hasIds As Boolean = False
        If Not variantIds_ Is Nothing Then
            ' MoveNext checks for at least one id without counting. The sequence is enumerated
            ' again below, so it must support being enumerated more than once.
            hasIds = variantIds_.GetEnumerator().MoveNext()
        End If
        Dim hasPvsByValue As Boolean = False
        If Not pvsForLookupByValue_ Is Nothing Then
            hasPvsByValue = (pvsForLookupByValue_.Count > 0)
        End If

        ' With neither ids nor by-value variants, no request is sent and the empty list is
        ' returned.
        If hasIds Or hasPvsByValue Then
            Dim elCommand As XmlElement = Nothing
            Dim elFilter As XmlElement = Nothing
            If hasIds Then
                elCommand = CreateCommandDocument(strPrefix & "ProductVariantQuery", "4")
                elFilter = AppendElement(elCommand, "filter")
                For Each variantId As Integer In variantIds_
                    Dim elVariant As XmlElement = AppendElement(elFilter, strPrefix & "ProductVariant")
                    elVariant.SetAttribute("id", variantId.ToString())
                Next
                AddIncludeElementsForProductVariantQuery(AppendElement(elCommand, "include"), strPrefix)
            End If
            If hasPvsByValue Then
                If elCommand Is Nothing Then
                    elCommand = CreateCommandDocument(strPrefix & "ProductVariantByValuesQuery", "4")
                Else
                    ' When both kinds of lookup are present, the by-values query is added as a
                    ' sibling of the id query under the same parent, so one request carries both.
                    elCommand = AppendElement(elCommand.ParentNode, strPrefix & "ProductVariantByValuesQuery")
                End If
                elFilter = AppendElement(elCommand, "filter")
                For Each pv As ProductVariant In pvsForLookupByValue_
                    Dim elVariant As XmlElement = AppendElement(elFilter, strPrefix & "ProductVariant")
                    Dim elProduct As XmlElement = AppendElement(elVariant, strPrefix & "Product")
                    elProduct.SetAttribute("id", pv.ProductId.ToString)
                    ' Attribute values go straight under the variant element, next to the product
                    ' element, in the same id or type-plus-value form used when creating a product
                    ' line.
                    For Each pav As ProductAttributeValue In pv.ProductAttributeValues
                        If pav.ProductAttributeValueId > 0 Then
                            AppendElement(elVariant, "productAttributeValue").SetAttribute("id", pav.ProductAttributeValueId.ToString)
                        Else
                            Dim elTemp As XmlElement = AppendElement(elVariant, "productAttributeValueValue")
                            If pav.ProductAttributeTypeId > 0 Then
                                AppendElement(elTemp, "productAttributeType").SetAttribute("id", pav.ProductAttributeTypeId.ToString)
                            Else
                                AppendTextElementIfIsValue(elTemp, "productAttributeTypeName", pav.ProductAttributeTypeName)
                            End If
                            AppendTextElementIfIsValue(elTemp, "value", pav.Value)
                        End If
                    Next
                Next
                AddIncludeElementsForProductVariantQuery(AppendElement(elCommand, "include"), strPrefix)
            End If

            Dim xmlDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand(strPrefix & "ProductVariant query", elCommand.OwnerDocument)
            Dim dictPvsAlreadySeen As New Dictionary(Of Integer, Integer)
            Dim pvElement As XmlElement
            ' The XPath union reads variants from both query results in a single pass.
            For Each pvElement In xmlDoc.DocumentElement.SelectNodes("(" & strPrefix & "ProductVariantQuery|" & strPrefix & "ProductVariantByValuesQuery)/" & strPrefix & "ProductVariant")
                Dim pv As ProductVariant = GetProductVariantFromPVElement(pvElement, purchaseProducts_)
                ' A variant found both by id and by values, or listed twice, is added only once,
                ' and its first occurrence in the response is kept.
                If Not dictPvsAlreadySeen.ContainsKey(pv.ProductVariantId) Then
                    If purchaseProducts_ Then
                        purchaseList.Add(CType(pv, PurchaseProductVariant))
                    Else
                        sellList.Add(CType(pv, SellProductVariant))
                    End If
                    dictPvsAlreadySeen.Add(pv.ProductVariantId, pv.ProductVariantId)
                End If
            Next
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Names the fields the variant queries return: the variant name, each attribute value's value,
    ''' seqNum, description and isInactive flag, its attribute type's name, and the product's name.
    ''' The product element name uses the prefix, for example purchaseProduct.
    ''' </summary>
    Private Sub AddIncludeElementsForProductVariantQuery(ByVal includeElement_ As XmlElement, ByVal strPrefix_ As String)

        AppendElement(includeElement_, "name")
        Dim elPav As XmlElement = AppendElement(includeElement_, "productAttributeValue")
        AppendElements(elPav, New String() {"value", "seqNum", "description", "isInactive"})
        AppendElement(AppendElement(elPav, "productAttributeType"), "name")
        AppendElement(AppendElement(includeElement_, strPrefix_ & "Product"), "name")

    End Sub

#End Region

End Class
