' Builds XML command documents and executes them through ExecuteAndIfNecessaryTraceCommand to
' read, create, update and delete products, assignees, product families, product lines,
' salespeople, inventory locations and ship-to locations. Each query follows the same path:
' CreateCommandDocument makes the command element, an optional filter lists ids, an include
' element names the fields wanted, and the matching nodes under the response's document element go
' one by one through a From...Element parser. Create methods send the object's fields, read the
' new id from the response and write it back into the caller's object. Update methods send the id
' and only the fields whose Modified flag is set. Both clear the update flags afterwards.
Imports System.Xml

Partial Public Class Connection
#Region "Products"
    'Supports selling and purchasing products.
    Private Function GetPurchaseOrSellProducts(ByVal productIds_ As IEnumerable(Of Integer), ByVal purchaseProducts_ As Boolean) As Object
        ' Only one of the two lists is created, chosen by purchaseProducts_. It is assigned to the
        ' function result before it is filled, so the Object returned is either a List(Of
        ' PurchaseProduct) or a List(Of SellProduct), and callers must cast it back. The other
        ' variable stays Nothing.
        Dim purchaseProducts As List(Of PurchaseProduct) = Nothing
        Dim sellProducts As List(Of SellProduct) = Nothing
        ' PurchaseOrSell is the prefix shared by the command name, the filter child elements and
        ' the response XPath. For example, True gives purchaseProductQuery, purchaseProduct and
        ' the label "purchase Product query". IIf returns Object, hence the ToString.
        Dim PurchaseOrSell As String = IIf(purchaseProducts_, "purchase", "sell").ToString
        If purchaseProducts_ Then
            purchaseProducts = New List(Of PurchaseProduct)
            GetPurchaseOrSellProducts = purchaseProducts
        Else
            sellProducts = New List(Of SellProduct)
            GetPurchaseOrSellProducts = sellProducts
        End If
        Dim nothingToSend As Boolean = False
        Dim productQueryElement As XmlElement = CreateCommandDocument(PurchaseOrSell & "ProductQuery", "4")

        ' Nothing means no filter, so every product is returned. A collection with no ids leaves
        ' nothingToSend True, so the query is skipped, the server is never contacted and the
        ' empty list comes back.
        If productIds_ IsNot Nothing Then
            nothingToSend = True
            Dim filterElement As XmlElement = AppendElement(productQueryElement, "filter")
            ' Each id adds one child such as purchaseProduct with id="12". The first pass through
            ' the loop clears nothingToSend, and ids are sent as given, duplicates included.
            For Each i As Integer In productIds_
                nothingToSend = False
                AppendElement(filterElement, PurchaseOrSell & "Product").SetAttribute("id", i.ToString)
            Next
        End If

        If Not nothingToSend Then
            ' The connection is checked only here, once a query will really be sent, so the
            ' empty-collection case returns without any connection check.
            ValidateConnected()

            ' The nested include elements ask for the name of the related family, line and unit of
            ' measure. GetPurchaseOrSellProductFromProductElement parses the ids of those three
            ' children unconditionally, so every returned product must carry them.
            Dim includeElement As XmlElement = AppendElement(productQueryElement, "include")
            Call AppendElement(AppendElement(includeElement, "productFamily"), "name")
            Call AppendElement(AppendElement(includeElement, "productLine"), "name")
            Call AppendElement(AppendElement(includeElement, "unitOfMeasure"), "name")
            AppendElements(includeElement, "name", "variantCount", "isInactive")

            Call AppendElements(AppendElement(includeElement, "productAttributeType"), "name", "isCustomSort", "description")
            ' These four flags are requested only for purchase products. When the response omits
            ' them, GetBooleanFromAttribute yields its False default, so a SellProduct gets
            ' isInventoried, isSerialized, isTaxable and printBarcode all False.
            If purchaseProducts_ Then
                AppendElements(includeElement, "isInventoried", "isSerialized", "isTaxable", "printBarcode")
            End If

            Dim productQueryDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand(PurchaseOrSell & " Product query", productQueryElement.OwnerDocument)
            ' Result nodes are found relative to the response's document element, for example
            ' sellProductQuery/sellProduct. A response without that path gives no iterations and
            ' an empty list.
            For Each productElement As XmlElement In productQueryDoc.DocumentElement.SelectNodes(PurchaseOrSell & "ProductQuery/" & PurchaseOrSell & "Product")
                ' The helper is typed as Product but builds the subtype chosen by the same flag,
                ' so adding it to the matching typed list succeeds.
                Dim product As Product = GetPurchaseOrSellProductFromProductElement(productElement, purchaseProducts_)
                If purchaseProducts_ Then
                    purchaseProducts.Add(product)
                Else
                    sellProducts.Add(product)
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Reads a 0/1 style flag. XmlElement.GetAttribute returns an empty string for an absent
    ''' attribute, so missing or empty gives defaultValue_. The text "1" gives True, and any other
    ''' text, including "0" or "true", gives False.
    ''' </summary>
    Friend Shared Function GetBooleanFromAttribute(ByVal element_ As XmlElement, ByVal attrName_ As String, Optional ByVal defaultValue_ As Boolean = False) As Boolean
        Dim tempStr = element_.GetAttribute(attrName_)
        If "" = tempStr Then
            Return defaultValue_
        End If
        Return tempStr = "1"
    End Function
    ''' <summary>
    ''' Parses one purchaseProduct or sellProduct element into a PurchaseProduct or SellProduct with
    ''' its attribute types. The product id, variantCount and the id attributes of the productLine,
    ''' productFamily and unitOfMeasure children go through Integer.Parse, so a missing or
    ''' non-numeric value throws. Names fall back to an empty string.
    ''' </summary>
    Private Function GetPurchaseOrSellProductFromProductElement(ByVal productElement_ As XmlElement, ByVal purchaseProduct_ As Boolean) As Product
        Dim productAttributeTypeElement As XmlElement
        Dim product As PurchaseProduct = Nothing
        Dim sellProduct As SellProduct = Nothing

        Dim productId As Integer = Integer.Parse(productElement_.GetAttribute("id"))
        Dim productName As String = GetTextOfChildIfThere(productElement_, "name", "")
        Dim productFamilyElement As XmlElement = GetChildElementIfThere(productElement_, "productFamily")
        Dim productLineElement As XmlElement = GetChildElementIfThere(productElement_, "productLine")
        Dim unitOfMeasureElement As XmlElement = GetChildElementIfThere(productElement_, "unitOfMeasure")

        ' The three child elements are used without a Nothing check, so a product element lacking
        ' any of them cannot be parsed.
        Dim productLineId As Integer = Integer.Parse(productLineElement.GetAttribute("id"))
        Dim productLineName As String = GetTextOfChildIfThere(productLineElement, "name", "")
        Dim productFamilyId As Integer = Integer.Parse(productFamilyElement.GetAttribute("id"))
        Dim productFamilyName As String = GetTextOfChildIfThere(productFamilyElement, "name", "")

        Dim unitOfMeasureId As Integer = Integer.Parse(unitOfMeasureElement.GetAttribute("id"))
        Dim unitOfMeasureName As String = GetTextOfChildIfThere(unitOfMeasureElement, "name", "")

        Dim variantCount As Integer = Integer.Parse(productElement_.GetAttribute("variantCount"))
        Dim isInventoried As Boolean = GetBooleanFromAttribute(productElement_, "isInventoried")
        Dim isInactive As Boolean = GetBooleanFromAttribute(productElement_, "isInactive")
        Dim isTaxable As Boolean = GetBooleanFromAttribute(productElement_, "isTaxable")
        Dim serialized As Boolean = GetBooleanFromAttribute(productElement_, "isSerialized")
        Dim printBarcode As Boolean = GetBooleanFromAttribute(productElement_, "printBarcode")
        ' Both branches pass the same fourteen values in the same order; only the constructed type
        ' differs. The function result is set in either branch before the attribute loop below
        ' uses it.
        If purchaseProduct_ Then
            product = New PurchaseProduct(productId, productName, productLineId, productLineName, _
                                          productFamilyId, productFamilyName, isInventoried, serialized, _
                                          isTaxable, printBarcode, variantCount, unitOfMeasureId, _
                                          unitOfMeasureName, isInactive)
            GetPurchaseOrSellProductFromProductElement = product
        Else
            sellProduct = New SellProduct(productId, productName, productLineId, productLineName, _
                                          productFamilyId, productFamilyName, isInventoried, serialized, _
                                          isTaxable, printBarcode, variantCount, unitOfMeasureId, _
                                          unitOfMeasureName, isInactive)
            GetPurchaseOrSellProductFromProductElement = sellProduct
        End If

        ' Each productAttributeType child becomes a ProductAttributeType added through the
        ' function result, which already holds the constructed product. A product with no such
        ' children adds nothing here.
        For Each productAttributeTypeElement In productElement_.SelectNodes("productAttributeType")
            Dim productAttributeTypeId As Integer = Integer.Parse(productAttributeTypeElement.GetAttribute("id"))
            Dim productAttributeTypeName As String = GetTextOfChildIfThere(productAttributeTypeElement, "name", "")
            Dim description As String = GetTextOfChildIfThere(productAttributeTypeElement, "description", "")
            Dim isCustomSort As Boolean = GetBooleanFromAttribute(productAttributeTypeElement, "isCustomSort")
            GetPurchaseOrSellProductFromProductElement.ProductAttributeTypes.AddProductAttributeType( _
                new ProductAttributeType(productAttributeTypeId, productAttributeTypeName, description, isCustomSort))
        Next

        ' This is called last, after the attribute types are added, so whatever update flags the
        ' constructor and AddProductAttributeType set are reset together and the freshly read
        ' product does not look edited.
        GetPurchaseOrSellProductFromProductElement.ClearUpdateFlags()

    End Function

#End Region

#Region "Assignee"
    ''' <summary>
    ''' Sends an assigneeDelete command naming only the id; the response document is discarded.
    ''' </summary>
    Public Sub DeleteAssignee(ByVal assigneeId_ As Integer)
        ValidateConnected()

        Dim commandElement As XmlElement = CreateCommandDocument("assigneeDelete", "4")
        AppendElement(commandElement, "assignee").SetAttribute("id", assigneeId_.ToString)

        ExecuteAndIfNecessaryTraceCommand("Assignee delete", commandElement.OwnerDocument)
    End Sub
    ''' <summary>
    ''' Sends the assignee's fields, writes the id from the response back into assignee_ itself and
    ''' returns that same id, so the caller's object is changed in place.
    ''' </summary>
    Public Function CreateAssignee(ByVal assignee_ As Assignee) As Integer
        ValidateConnected()

        Dim commandElement As XmlElement = CreateCommandDocument("assigneeCreate", "4")
        Dim assigneeElement = AppendElement(commandElement, "assignee")

        ' isInactive is written only when True; an active assignee sends no attribute at all.
        If assignee_.IsInactive Then
            assigneeElement.SetAttribute("isInactive", "1")
        End If
        Call AppendObjectAsTextElement(assigneeElement, "name", assignee_.AssigneeName, True)
        Call AppendObjectAsTextElement(assigneeElement, "description", assignee_.Description, True)
        Call AppendObjectAsTextElement(assigneeElement, "displayColor", assignee_.DisplayColor, False)

        Dim responseDocument As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Assignee create", commandElement.OwnerDocument)
        ' The new id is read from assigneeCreate/assignee under the response's document element.
        ' SelectSingleNode gives Nothing when that path is missing, which then fails on
        ' GetAttribute, and CInt throws on an empty or non-numeric id.
        Dim resultElement As XmlElement = _
                   responseDocument.DocumentElement.SelectSingleNode("assigneeCreate/assignee")
        assignee_.SetAssigneeId(CInt(resultElement.GetAttribute("id")))
        ' This line is reached only if the command and the id conversion did not throw, so any
        ' exception leaves the update flags as they were.
        assignee_.ClearUpdateFlags()

        Return assignee_.AssigneeId
    End Function

    ''' <summary>
    ''' Sends the id plus only the fields whose Modified flag is set; with no flag set, the command
    ''' carries just the id. The flags are cleared afterwards, so an immediate second call sends no
    ''' fields.
    ''' </summary>
    Public Sub UpdateAssignee(ByVal assignee_ As Assignee)
        ValidateConnected()

        Dim commandElement As XmlElement = CreateCommandDocument("assigneeUpdate", "4")
        Dim assigneeElement = AppendElement(commandElement, "assignee")

        assigneeElement.SetAttribute("id", assignee_.AssigneeId.ToString)
        If assignee_.ModifiedIsInactive Then
            ' Unlike creation, an update must be able to turn the flag off, so "1" or "0" is
            ' written whenever it changed.
            assigneeElement.SetAttribute("isInactive", IIf(assignee_.IsInactive, "1", "0").ToString)
        End If
        If assignee_.ModifiedAssigneeName Then
            Call AppendObjectAsTextElement(assigneeElement, "name", assignee_.AssigneeName, True)
        End If
        If assignee_.ModifiedDescription Then
            Call AppendObjectAsTextElement(assigneeElement, "description", assignee_.Description, True)
        End If
        If assignee_.ModifiedDisplayColor Then
            Call AppendObjectAsTextElement(assigneeElement, "displayColor", assignee_.DisplayColor, True)
        End If

        ExecuteAndIfNecessaryTraceCommand("Assignee update", commandElement.OwnerDocument)
        assignee_.ClearUpdateFlags()
    End Sub
#End Region

#Region "ProductFamily"

    ''' <summary>
    ''' Passing Nothing rather than an empty array means no filter, so every product family is
    ''' requested.
    ''' </summary>
    Public Function GetProductFamilies() As List(Of ProductFamily)
        Return GetProductFamilies(Nothing)
    End Function
 
    ''' <summary>
    ''' Wraps the id in a one-element array. An id with no match gives Nothing rather than an
    ''' exception.
    ''' </summary>
    Public Function GetProductFamily(ByVal productFamilyId_ As Integer) As ProductFamily
        Dim productFamilies As List(Of ProductFamily) = _
               GetProductFamilies(New Integer() {productFamilyId_})
        If productFamilies.Count = 0 Then
            Return Nothing
        Else
            Return productFamilies.Item(0)
        End If
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetPurchaseOrSellProducts. Nothing queries all families. An
    ''' empty collection returns an empty list without validating the connection. Otherwise the ids
    ''' become productFamily filter children.
    ''' </summary>
    Private Function GetProductFamilies(ByVal productFamilyIds_ As IEnumerable(Of Integer)) As List(Of ProductFamily)
        GetProductFamilies = New List(Of ProductFamily)
        Dim nothingToSend As Boolean = False
        Dim productFamilyQueryElement As XmlElement = CreateCommandDocument("productFamilyQuery", "4")

        If productFamilyIds_ IsNot Nothing Then
            nothingToSend = True
            Dim filterElement As XmlElement = AppendElement(productFamilyQueryElement, "filter")
            For Each i As Integer In productFamilyIds_
                nothingToSend = False
                AppendElement(filterElement, "productFamily").SetAttribute("id", i.ToString)
            Next
        End If

        If Not nothingToSend Then
            ValidateConnected()

            Dim includeElement As XmlElement = AppendElement(productFamilyQueryElement, "include")
            AppendElements(includeElement, "name")
            Dim productFamilyQueryDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("ProductFamily query", productFamilyQueryElement.OwnerDocument)
            For Each productFamilyElement As XmlElement In productFamilyQueryDoc.DocumentElement.SelectNodes("productFamilyQuery/productFamily")
                GetProductFamilies.Add(GetProductFamilyFromProductFamilyElement(productFamilyElement))
            Next
        End If
    End Function

    Private Function GetProductFamilyFromProductFamilyElement(ByVal productFamilyElement_ As XmlElement) As ProductFamily
        ' The id text is converted to Integer implicitly, which throws InvalidCastException on an
        ' empty or non-numeric attribute.
        Dim id As Integer = productFamilyElement_.GetAttribute("id")
        GetProductFamilyFromProductFamilyElement = New ProductFamily(id, GetTextOfChildIfThere(productFamilyElement_, "name", ""))
        GetProductFamilyFromProductFamilyElement.ClearUpdateFlags()
    End Function
#End Region

#Region "ProductLine"

    Public Function GetProductLines() As List(Of ProductLine)
        ' Both filters are Nothing, so every product line is requested.
        Return GetProductLines(Nothing, Nothing)
    End Function

    Public Function GetProductLines(ByVal productFamilyId_ As Integer) As List(Of ProductLine)
        ' The single id is a product family, not a line, so this returns every line in that
        ' family.
        Return GetProductLines(Nothing, New Integer() {productFamilyId_})
    End Function

    Public Function GetProductLine(ByVal productLineId_ As Integer) As ProductLine
        Dim productLines As List(Of ProductLine) = _
               GetProductLines(New Integer() {productLineId_}, Nothing)
        If productLines.Count = 0 Then
            Return Nothing
        Else
            Return productLines.Item(0)
        End If
    End Function

    ''' <summary>
    ''' Line ids and family ids go into one shared filter element. Each collection that is present
    ''' first sets nothingToSend to True, and any id in it clears the flag again.
    ''' </summary>
    Private Function GetProductLines(ByVal productLineIds_ As IEnumerable(Of Integer), ByVal productFamilyIds_ As IEnumerable(Of Integer)) As List(Of ProductLine)
        GetProductLines = New List(Of ProductLine)
        Dim nothingToSend As Boolean = False
        Dim productLineQueryElement As XmlElement = CreateCommandDocument("productLineQuery", "4")

        Dim filterElement As XmlElement = Nothing
        If productLineIds_ IsNot Nothing Then
            nothingToSend = True
            filterElement = AppendElement(productLineQueryElement, "filter")
            For Each i As Integer In productLineIds_
                nothingToSend = False
                AppendElement(filterElement, "productLine").SetAttribute("id", i.ToString)
            Next
        End If

        ' Because this block sets the flag again, an empty family collection skips the query even
        ' when line ids were given. For example, lines {5} with families {} sends nothing. The
        ' public overloads pass only one of the two collections.
        If productFamilyIds_ IsNot Nothing Then
            nothingToSend = True
            ' The filter element is created only once, so line and family ids end up as siblings
            ' inside the same filter.
            If filterElement Is Nothing Then
                filterElement = AppendElement(productLineQueryElement, "filter")
            End If
            For Each i As Integer In productFamilyIds_
                nothingToSend = False
                AppendElement(filterElement, "productFamily").SetAttribute("id", i.ToString)
            Next
        End If

        If Not nothingToSend Then
            ValidateConnected()
            Dim includeElement As XmlElement = AppendElement(productLineQueryElement, "include")
            AppendElement(includeElement, "name")
            Call AppendElement(AppendElement(includeElement, "productFamily"), "name")
            Dim productLineQueryDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("ProductLine query", productLineQueryElement.OwnerDocument)
            For Each productLineElement As XmlElement In productLineQueryDoc.DocumentElement.SelectNodes("productLineQuery/productLine")
                GetProductLines.Add(GetProductLineFromProductLineElement(productLineElement))
            Next
        End If
    End Function

    Private Function GetProductLineFromProductLineElement(ByVal productLineElement_ As XmlElement) As ProductLine
        ' As with product families, the line id and family id are converted implicitly and throw
        ' on bad text. The productFamily child must be present because it is used without a check.
        Dim productLineId As Integer = productLineElement_.GetAttribute("id")
        Dim productLineName As String = GetTextOfChildIfThere(productLineElement_, "name", "")
        Dim productFamilyElement As XmlElement = GetChildElementIfThere(productLineElement_, "productFamily")
        Dim productFamilyId As Integer = productFamilyElement.GetAttribute("id")
        Dim productFamilyName As String = GetTextOfChildIfThere(productFamilyElement, "name", "")
        GetProductLineFromProductLineElement = New ProductLine(productLineId, productLineName, productFamilyId, productFamilyName)
        GetProductLineFromProductLineElement.ClearUpdateFlags()
    End Function

#End Region

#Region "Salespeople"

    Public Function GetSalespeople() As List(Of Salesperson)
        Return GetSalespersonOrSalespeople()
    End Function

    ''' <summary>
    ''' Salesperson queries check the connection up front and always execute, since there is no id
    ''' collection that could be empty. A value in salesPersonId_ adds a single salesperson filter,
    ''' while Nothing requests everyone.
    ''' </summary>
    Private Function GetSalespersonOrSalespeople(Optional ByVal salesPersonId_ As Integer? = Nothing) As List(Of Salesperson)
        GetSalespersonOrSalespeople = New List(Of Salesperson)

        ValidateConnected()

        Dim salespersonQueryElement As XmlElement = CreateCommandDocument("salespersonQuery", "4")
        If salesPersonId_ IsNot Nothing Then
            ' ToString on the Nullable gives the plain number; for example, 42 becomes id="42".
            AppendElement(AppendElement(salespersonQueryElement, "filter"), "salesperson").SetAttribute("id", salesPersonId_.ToString)
        End If
        Dim includeElement As XmlElement = AppendElement(salespersonQueryElement, "include")
        AppendElements(includeElement, "name", "isInactive", "accountingId")
        Dim salespersonQueryDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Salesperson query", salespersonQueryElement.OwnerDocument)
        For Each salespersonElement As XmlElement In salespersonQueryDoc.DocumentElement.SelectNodes("salespersonQuery/salesperson")
            GetSalespersonOrSalespeople.Add(GetSalespersonFromSalespersonElement(salespersonElement))
        Next
    End Function

    ''' <summary>
    ''' Goes through the list query with a one-id filter and returns the first match, or Nothing
    ''' when the list is empty.
    ''' </summary>
    Public Function GetSalesperson(ByVal salesPersonId_ As Integer) As Salesperson
        Dim salespeople As List(Of Salesperson) = GetSalespersonOrSalespeople(salesPersonId_)
        If salespeople.Count = 0 Then
            Return Nothing
        Else
            Return salespeople.Item(0)
        End If
    End Function

    ''' <summary>
    ''' Sends a salespersonDelete naming only the id; no data is read from the response.
    ''' </summary>
    Public Sub DeleteSalesperson(ByVal salespersonId_ As Integer)
        ValidateConnected()

        Dim commandElement As XmlElement = CreateCommandDocument("salespersonDelete", "4")
        AppendElement(commandElement, "salesperson").SetAttribute("id", salespersonId_.ToString)

        ExecuteAndIfNecessaryTraceCommand("Salesperson delete", commandElement.OwnerDocument)
    End Sub

    Private Function GetSalespersonFromSalespersonElement(ByVal salesPersonElement_ As XmlElement) As Salesperson
        If salesPersonElement_ Is Nothing Then
            Return Nothing
        Else

            ' Only the exact text "1" counts as inactive, so a missing attribute means active.
            Dim isInactive As Boolean = "1" = salesPersonElement_.GetAttribute("isInactive")
            ' CInt throws if the id attribute is missing or not numeric.
            Dim salesPerson As New Salesperson(CInt(salesPersonElement_.GetAttribute("id")))
            salesPerson.SalespersonName = GetTextOfChildIfThere(salesPersonElement_, "name", "")
            salesPerson.AccountingId = GetTextOfChildIfThere(salesPersonElement_, "accountingId", "")
            salesPerson.IsInactive = isInactive
            Return salesPerson
        End If
    End Function

    ''' <summary>
    ''' Mirrors CreateAssignee. isInactive is sent only when True, and name and accountingId go as
    ''' text elements. The new id from salespersonCreate/salesperson is then stored into
    ''' salesperson_ and returned.
    ''' </summary>
    Public Function CreateSalesperson(ByVal salesperson_ As Salesperson) As Integer
        ValidateConnected()

        Dim commandElement As XmlElement = CreateCommandDocument("salespersonCreate", "4")
        Dim salespersonElement = AppendElement(commandElement, "salesperson")

        If salesperson_.IsInactive Then
            salespersonElement.SetAttribute("isInactive", "1")
        End If
        Call AppendObjectAsTextElement(salespersonElement, "name", salesperson_.SalespersonName, True)
        Call AppendObjectAsTextElement(salespersonElement, "accountingId", salesperson_.AccountingId, True)

        Dim responseDocument As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Salesperson create", commandElement.OwnerDocument)
        Dim resultElement As XmlElement = _
                   responseDocument.DocumentElement.SelectSingleNode("salespersonCreate/salesperson")
        salesperson_.SetSalespersonId(CInt(resultElement.GetAttribute("id")))
        salesperson_.ClearUpdateFlags()

        Return salesperson_.SalespersonId
    End Function

    ''' <summary>
    ''' Mirrors UpdateAssignee. The id is always sent, other fields only when their Modified flag is
    ''' set, and the flags are cleared after the command.
    ''' </summary>
    Public Sub UpdateSalesperson(ByVal salesperson_ As Salesperson)
        ValidateConnected()

        Dim commandElement As XmlElement = CreateCommandDocument("salespersonUpdate", "4")
        Dim salespersonElement = AppendElement(commandElement, "salesperson")

        salespersonElement.SetAttribute("id", salesperson_.SalespersonId.ToString)
        If salesperson_.ModifiedIsInactive Then
            salespersonElement.SetAttribute("isInactive", IIf(salesperson_.IsInactive, "1", "0").ToString)
        End If
        If salesperson_.ModifiedSalespersonName Then
            Call AppendObjectAsTextElement(salespersonElement, "name", salesperson_.SalespersonName, True)
        End If
        If salesperson_.ModifiedAccountingId Then
            Call AppendObjectAsTextElement(salespersonElement, "accountingId", salesperson_.AccountingId, True)
        End If

        ExecuteAndIfNecessaryTraceCommand("Salesperson update", commandElement.OwnerDocument)
        salesperson_.ClearUpdateFlags()
    End Sub

#End Region

#Region "InventoryLocations"

    Public Function GetInventoryLocations() As List(Of InventoryLocation)
        Return GetInventoryLocationOrInventoryLocations()
    End Function

    ''' <summary>
    ''' Same shape as the salesperson query: the connection is checked first, an optional single-id
    ''' filter is added, and name and isInactive are requested.
    ''' </summary>
    Private Function GetInventoryLocationOrInventoryLocations(Optional ByVal inventoryLocationId_ As Integer? = Nothing) As List(Of InventoryLocation)
        GetInventoryLocationOrInventoryLocations = New List(Of InventoryLocation)

        ValidateConnected()

        Dim inventoryLocationQueryElement As XmlElement = CreateCommandDocument("inventoryLocationQuery", "4")
        If inventoryLocationId_ IsNot Nothing Then
            AppendElement(AppendElement(inventoryLocationQueryElement, "filter"), "inventoryLocation").SetAttribute("id", inventoryLocationId_.ToString)
        End If
        Dim includeElement As XmlElement = AppendElement(inventoryLocationQueryElement, "include")
        AppendElements(includeElement, "name", "isInactive")
        Dim inventoryLocationQueryDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("InventoryLocation query", inventoryLocationQueryElement.OwnerDocument)
        For Each inventoryLocationElement As XmlElement In inventoryLocationQueryDoc.DocumentElement.SelectNodes("inventoryLocationQuery/inventoryLocation")
            GetInventoryLocationOrInventoryLocations.Add(GetInventoryLocationFromInventoryLocationElement(inventoryLocationElement))
        Next
    End Function

    Public Function GetInventoryLocation(ByVal inventoryLocationId_ As Integer) As InventoryLocation
        ' Returns the first location from the one-id query, or Nothing if none came back.
        Dim inventoryLocations As List(Of InventoryLocation) = GetInventoryLocationOrInventoryLocations(inventoryLocationId_)
        If inventoryLocations.Count = 0 Then
            Return Nothing
        Else
            Return inventoryLocations.Item(0)
        End If
    End Function

    Public Sub DeleteInventoryLocation(ByVal inventoryLocationId_ As Integer)
        ValidateConnected()

        ' Only the id is sent; the response document is discarded.
        Dim commandElement As XmlElement = CreateCommandDocument("inventoryLocationDelete", "4")
        AppendElement(commandElement, "inventoryLocation").SetAttribute("id", inventoryLocationId_.ToString)

        ExecuteAndIfNecessaryTraceCommand("InventoryLocation delete", commandElement.OwnerDocument)
    End Sub

    Private Function GetInventoryLocationFromInventoryLocationElement(ByVal inventoryLocationElement_ As XmlElement) As InventoryLocation
        If inventoryLocationElement_ Is Nothing Then
            Return Nothing
        Else

            ' Only the exact text "1" marks the location inactive; a missing attribute means
            ' active.
            Dim isInactive As Boolean = "1" = inventoryLocationElement_.GetAttribute("isInactive")
            Dim inventoryLocation As New InventoryLocation(CInt(inventoryLocationElement_.GetAttribute("id")))
            inventoryLocation.InventoryLocationName = GetTextOfChildIfThere(inventoryLocationElement_, "name", "")
            inventoryLocation.IsInactive = isInactive
            ' This is cleared after the two property assignments. UpdateInventoryLocation sends
            ' only flagged fields, so this keeps it from resending the values just read.
            inventoryLocation.ClearUpdateFlags()
            Return inventoryLocation
        End If
    End Function

    ''' <summary>
    ''' isInactive is sent only when True, and the name as a text element. The id from
    ''' inventoryLocationCreate/inventoryLocation is written into inventoryLocation_ before being
    ''' returned.
    ''' </summary>
    Public Function CreateInventoryLocation(ByVal inventoryLocation_ As InventoryLocation) As Integer
        ValidateConnected()

        Dim commandElement As XmlElement = CreateCommandDocument("inventoryLocationCreate", "4")
        Dim inventoryLocationElement = AppendElement(commandElement, "inventoryLocation")

        If inventoryLocation_.IsInactive Then
            inventoryLocationElement.SetAttribute("isInactive", "1")
        End If
        Call AppendObjectAsTextElement(inventoryLocationElement, "name", inventoryLocation_.InventoryLocationName, True)

        Dim responseDocument As XmlDocument = ExecuteAndIfNecessaryTraceCommand("InventoryLocation create", commandElement.OwnerDocument)
        Dim resultElement As XmlElement = _
                   responseDocument.DocumentElement.SelectSingleNode("inventoryLocationCreate/inventoryLocation")
        inventoryLocation_.SetInventoryLocationId(CInt(resultElement.GetAttribute("id")))
        inventoryLocation_.ClearUpdateFlags()

        Return inventoryLocation_.InventoryLocationId
    End Function

    ''' <summary>
    ''' Only the id and the flagged fields go out. For example, with only
    ''' ModifiedInventoryLocationName set, the command holds just id and name, and the flags are
    ''' cleared afterwards.
    ''' </summary>
    Public Sub UpdateInventoryLocation(ByVal inventoryLocation_ As InventoryLocation)
        ValidateConnected()

        Dim commandElement As XmlElement = CreateCommandDocument("inventoryLocationUpdate", "4")
        Dim inventoryLocationElement = AppendElement(commandElement, "inventoryLocation")

        inventoryLocationElement.SetAttribute("id", inventoryLocation_.InventoryLocationId.ToString)
        If inventoryLocation_.ModifiedIsInactive Then
            inventoryLocationElement.SetAttribute("isInactive", IIf(inventoryLocation_.IsInactive, "1", "0").ToString)
        End If
        If inventoryLocation_.ModifiedInventoryLocationName Then
            Call AppendObjectAsTextElement(inventoryLocationElement, "name", inventoryLocation_.InventoryLocationName, True)
        End If

        ExecuteAndIfNecessaryTraceCommand("InventoryLocation update", commandElement.OwnerDocument)
        inventoryLocation_.ClearUpdateFlags()
    End Sub

#End Region

#Region "ShipToLocations"

    ''' <summary>
    ''' Filters on one ship-to id and returns the first result, or Nothing when none come back.
    ''' </summary>
    Public Function GetShipToLocation(ByVal shipToLocationId_ As Integer) As ShipToLocation
        Dim locations As List(Of ShipToLocation) = _
               GetShipToLocations(New Integer() {shipToLocationId_})
        If locations.Count = 0 Then
            Return Nothing
        Else
            Return locations.Item(0)
        End If
    End Function

    Public Function GetShipToLocations() As List(Of ShipToLocation)
        Return GetShipToLocations(Nothing)
    End Function

    ''' <summary>
    ''' Uses the same filter rules as the product family query: Nothing requests all locations, and
    ''' an empty collection returns an empty list without validating the connection or executing
    ''' anything.
    ''' </summary>
    Private Function GetShipToLocations(ByVal shipToLocationIds_ As IEnumerable(Of Integer)) As List(Of ShipToLocation)
        GetShipToLocations = New List(Of ShipToLocation)
        Dim nothingToSend As Boolean = False
        Dim shipToLocationQueryElement As XmlElement = CreateCommandDocument("shipToLocationQuery", "4")

        If shipToLocationIds_ IsNot Nothing Then
            nothingToSend = True
            Dim filterElement As XmlElement = AppendElement(shipToLocationQueryElement, "filter")
            For Each i As Integer In shipToLocationIds_
                nothingToSend = False
                AppendElement(filterElement, "shipToLocation").SetAttribute("id", i.ToString)
            Next
        End If

        If Not nothingToSend Then
            ValidateConnected()

            Dim includeElement As XmlElement = AppendElement(shipToLocationQueryElement, "include")
            AppendElements(includeElement, "name", "seqNum", "isInactive")
            ' AppendAddressInclude adds its own fields to the same include element that already
            ' asks for name, seqNum and isInactive.
            AppendAddressInclude(includeElement)
            Dim shipToLocationQueryDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("ShipToLocation query", shipToLocationQueryElement.OwnerDocument)
            ' Each shipToLocation node under the response's document element is converted by
            ' GetShipToLocationFromShipToLocationElement, in document order.
            For Each shipToLocationElement As XmlElement In shipToLocationQueryDoc.DocumentElement.SelectNodes("shipToLocationQuery/shipToLocation")
                GetShipToLocations.Add(GetShipToLocationFromShipToLocationElement(shipToLocationElement))
            Next
        End If
    End Function

#End Region

End Class
