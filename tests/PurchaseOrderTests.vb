''' <summary>
''' Purchase orders of the seed's supplier 9, cost list 10 and ship-to location 11, made for one
''' test each; lines of the seed's serialized slab variants 20 and 21.
''' </summary>
Friend Module PurchasingTestData

    ''' <summary>
    ''' Custom field 40 on purchase orders holds a name such as "Kim". It is set, updated and
    ''' filtered as text.
    ''' </summary>
    Public Const ApprovedByFieldId As Integer = 40

    ''' <summary>
    ''' The helper returns the order object itself. Callers then read PurchaseOrderId from it, so
    ''' CreatePurchaseOrder must write the new id back.
    ''' </summary>
    Public Function NewPurchaseOrder(ByVal connection_ As Connection, ByVal number_ As String, Optional ByVal orderDate_ As Date? = Nothing) As PurchaseOrder
        Dim order As New PurchaseOrder(9, 10)
        order.ShipToLocationId = 11
        order.PurchaseOrderNumber = number_
        ' OrderDate is set only when one is given. Orders without it read back as NotOrdered, and
        ' they match the Empty date filter.
        If orderDate_.HasValue Then order.OrderDate = orderDate_
        connection_.CreatePurchaseOrder(order)
        Return order
    End Function

    Public Function NewProductLine(ByVal connection_ As Connection, ByVal purchaseOrderId_ As Integer, ByVal variantId_ As Integer, ByVal quantity_ As Decimal) As Integer
        ' The line refers to the variant by id alone, and the new line id is returned.
        Dim line As New PurchaseOrderProductLine(purchaseOrderId_, New PurchaseProductVariant(variantId_))
        line.OrderedQuantity = quantity_
        Return connection_.CreatePurchaseOrderProductLine(line)
    End Function

    Public Function NewMiscellaneousLine(ByVal connection_ As Connection, ByVal purchaseOrderId_ As Integer, ByVal quantity_ As Decimal) As Integer
        Dim line As New PurchaseOrderMiscellaneousLine(purchaseOrderId_, True)
        line.MiscItemDescription = "Sealer"
        line.OrderedQuantity = quantity_
        ' With unit cost 2.5, a quantity of 4 gives a TotalCost of 10, which the line tests check.
        line.UnitCost = 2.5D
        Return connection_.CreatePurchaseOrderMiscellaneousLine(line)
    End Function

End Module

''' <summary>
''' Purchase orders, their filters, lines and split lines.
''' </summary>
Public Class PurchaseOrderTests

    <Fact>
    Public Sub CreatesReadsUpdatesAndDeletesPurchaseOrders()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' The tag makes the order numbers unique, so later lookups and filters match only this
        ' test's orders.
        Dim tag As String = Guid.NewGuid().ToString("N")
        Dim first As New PurchaseOrder(9, 10)
        first.ShipToLocationId = 11
        first.PurchaseOrderNumber = "1-" & tag
        first.Notes = "Rush"
        first.TaxRate = 6.25D
        first.OrderDate = New Date(2024, 3, 1)
        first.ExpectedDeliveryDate = New Date(2024, 3, 15)
        first.CustomFieldValues.SetFieldValue(ApprovedByFieldId, "Kim")
        ' OrderDate is set, so this order reads back as Ordered. The helper-made second order has
        ' no date and stays NotOrdered.
        Dim firstId As Integer = connection.CreatePurchaseOrder(first)
        Dim second As PurchaseOrder = NewPurchaseOrder(connection, "2-" & tag)

        ' Orders asked for by id come back in the order of the ids.
        Dim both As List(Of PurchaseOrder) = connection.GetPurchaseOrders({firstId, second.PurchaseOrderId})
        Assert.Equal({"1-" & tag, "2-" & tag}, both.Select(Function(o) o.PurchaseOrderNumber))
        Assert.Equal(PurchaseOrder.PurchaseOrderStatusType_Enum.NotOrdered, both(1).Status)
        Dim read As PurchaseOrder = connection.GetPurchaseOrder(firstId)
        Assert.Equal(PurchaseOrder.PurchaseOrderStatusType_Enum.Ordered, read.Status)
        Assert.Equal("Stone Supply", read.SupplierName)
        Assert.Equal("Standard costs", read.CostListName)
        Assert.Equal("Main shop", read.ShipToLocationName)
        Assert.Equal("Rush", read.Notes)
        Assert.Equal(6.25D, read.TaxRate)
        Assert.Equal(New Date?(New Date(2024, 3, 1)), read.OrderDate)
        Assert.Equal(New Date?(New Date(2024, 3, 15)), read.ExpectedDeliveryDate)
        Assert.Equal("Kim", read.CustomFieldValues.GetFieldValue(ApprovedByFieldId))

        read.PurchaseOrderNumber = "1b-" & tag
        ' Cost list 400 and ship-to 401 are the seed's other values, read back by name as "Volume
        ' costs" and "Old yard".
        read.CostListId = 400
        read.ShipToLocationId = 401
        ' Setting OrderDate to Nothing clears it on update instead of keeping the old date, and
        ' the status drops back to NotOrdered.
        read.OrderDate = Nothing
        read.CustomFieldValues.SetFieldValue(ApprovedByFieldId, "Lee")
        connection.UpdatePurchaseOrder(read)
        Dim updated As PurchaseOrder = connection.GetPurchaseOrder(firstId)
        Assert.Equal("1b-" & tag, updated.PurchaseOrderNumber)
        Assert.Equal("Volume costs", updated.CostListName)
        Assert.Equal("Old yard", updated.ShipToLocationName)
        Assert.Null(updated.OrderDate)
        Assert.Equal(PurchaseOrder.PurchaseOrderStatusType_Enum.NotOrdered, updated.Status)
        Assert.Equal("Lee", updated.CustomFieldValues.GetFieldValue(ApprovedByFieldId))
        ' Notes were not changed, so the update leaves "Rush" in place.
        Assert.Equal("Rush", updated.Notes)

        connection.DeletePurchaseOrder(firstId)
        Assert.Null(connection.GetPurchaseOrder(firstId))
        ' After the delete, the list call skips the missing id and returns only the second order.
        Assert.Single(connection.GetPurchaseOrders({firstId, second.PurchaseOrderId}))
    End Sub

    <Fact>
    Public Sub FiltersAndPagesPurchaseOrders()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim tag As String = Guid.NewGuid().ToString("N")
        ' Only this new supplier has custom field 43, set to 4, so the supplier number filter can
        ' match order A alone.
        Dim rated As New Supplier("Rated " & tag)
        rated.CustomFieldValues.SetFieldValue(43, "4")
        Dim a As New PurchaseOrder(connection.CreateSupplier(rated), 10)
        a.ShipToLocationId = 11
        a.PurchaseOrderNumber = "A-" & tag
        a.OrderDate = New Date(2024, 1, 10)
        a.CustomFieldValues.SetFieldValue(ApprovedByFieldId, "Kim")
        connection.CreatePurchaseOrder(a)
        ' Order B differs from A in supplier, cost list, ship-to and date; order C is made by the
        ' helper with no date. Each filter below separates them.
        Dim b As New PurchaseOrder(9, 400)
        b.ShipToLocationId = 401
        b.PurchaseOrderNumber = "B-" & tag
        b.OrderDate = New Date(2024, 2, 20)
        connection.CreatePurchaseOrder(b)
        NewPurchaseOrder(connection, "C-" & tag)

        ' The lambda adds the tag filter, so only this test's three orders count. It then maps
        ' each order to the first letter of its number and sorts them, so A and B give "AB". It
        ' changes the filter it is given, so each filter is used only once.
        Dim found = Function(filter As PurchaseOrderFilter) As String
                        filter.AddTextFilter(PurchaseOrderFilter.POTextFilterFields_Enum.PurchaseOrderNumber, New TextFilter(tag, False))
                        Return String.Concat(connection.GetPurchaseOrders(filter, New PagingOptions()).Select(Function(o) o.PurchaseOrderNumber(0)).OrderBy(Function(c) c))
                    End Function
        Dim byStatus As New PurchaseOrderFilter()
        ' A and B have order dates and are Ordered, so the status filter gives "AB".
        byStatus.AddPurchaseOrderStatusFilter(New PurchaseOrderStatusFilter(PurchaseOrder.PurchaseOrderStatusType_Enum.Ordered))
        Assert.Equal("AB", found(byStatus))
        Dim notByStatus As New PurchaseOrderFilter()
        ' True as the first argument negates the status filter, which leaves only C.
        notByStatus.AddPurchaseOrderStatusFilter(New PurchaseOrderStatusFilter(True, PurchaseOrder.PurchaseOrderStatusType_Enum.Ordered))
        Assert.Equal("C", found(notByStatus))
        Dim byDate As New PurchaseOrderFilter()
        ' AtLeastDate of 1 February keeps B (20 February). It drops A (10 January) and C, which
        ' has no date.
        byDate.AddDateFilter(PurchaseOrderFilter.PODateFilterFields_Enum.OrderDate, New DateFilter() With {.AtLeastDate = New Date(2024, 2, 1)})
        Assert.Equal("B", found(byDate))
        Dim noDate As New PurchaseOrderFilter()
        ' Empty = True matches orders with no order date, so only C.
        noDate.AddDateFilter(PurchaseOrderFilter.PODateFilterFields_Enum.OrderDate, New DateFilter() With {.Empty = True})
        Assert.Equal("C", found(noDate))
        Dim byLists As New PurchaseOrderFilter()
        ' Both filters must hold. Cost list 10 keeps A and C, and True negates the supplier filter
        ' so supplier 9 is excluded. That drops B and C, leaving A.
        byLists.AddListOfValuesFilter(PurchaseOrderFilter.POListOfValuesFilterFields_Enum.CostList, New ListOfValuesFilter(False, {10}, False))
        byLists.AddListOfValuesFilter(PurchaseOrderFilter.POListOfValuesFilterFields_Enum.Supplier, New ListOfValuesFilter(True, {9}, False))
        Assert.Equal("A", found(byLists))
        Dim byShipTo As New PurchaseOrderFilter()
        ' Only B uses ship-to location 401.
        byShipTo.AddListOfValuesFilter(PurchaseOrderFilter.POListOfValuesFilterFields_Enum.ShipToLocation, New ListOfValuesFilter(False, {401}, False))
        Assert.Equal("B", found(byShipTo))
        Dim byFields As New PurchaseOrderFilter()
        ' Lowercase "kim" still matches the stored "Kim", so this comparison ignores case.
        byFields.AddPurchaseOrderCustomFieldFilter(ApprovedByFieldId, New TextFilter("kim", True))
        Assert.Equal("A", found(byFields))
        Dim bySupplierField As New PurchaseOrderFilter()
        ' A lower bound of 3.5 with no upper bound matches supplier field value 4. It runs under a
        ' comma culture, so 3.5 must still be sent as three and a half.
        bySupplierField.AddSupplierCustomFieldFilter(43, New NumberFilter(3.5D, Nothing))
        Assert.Equal("A", WithCommaDecimals(Function() found(bySupplierField)))

        Dim all As New PurchaseOrderFilter()
        all.AddTextFilter(PurchaseOrderFilter.POTextFilterFields_Enum.PurchaseOrderNumber, New TextFilter(tag, False))
        ' The options ask for records from index 0, two per page. With these options TotalRecords
        ' is filled in, and it is expected to be 3 after the call.
        Dim paging As New PagingOptions(0, 2, True)
        Dim firstPage As List(Of PurchaseOrder) = connection.GetPurchaseOrders(all, paging)
        Assert.Equal(2, firstPage.Count)
        Assert.Equal(3, paging.TotalRecords)
        ' FirstRecord is zero-based, so 2 starts at the third order. That page holds only C, the
        ' last one created.
        paging.FirstRecord = 2
        Dim lastPage As List(Of PurchaseOrder) = connection.GetPurchaseOrders(all, paging)
        Assert.Equal("C-" & tag, Assert.Single(lastPage).PurchaseOrderNumber)
    End Sub

    <Fact>
    Public Sub PurchaseOrderRulesAndErrors()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Assert.Null(connection.GetPurchaseOrder(987654))
        ' A null PagingOptions is refused with "Paging is required", as exactly System.Exception.
        Assert.Contains("Paging is required", Assert.Throws(Of Exception)(Function() connection.GetPurchaseOrders(New PurchaseOrderFilter(), Nothing)).Message)
        Dim unbounded As New PurchaseOrderFilter()
        ' A DateFilter with no bound and no Empty flag is refused with an error that starts "When
        ' using a DateFilter".
        unbounded.AddDateFilter(PurchaseOrderFilter.PODateFilterFields_Enum.ExpectedDeliveryDate, New DateFilter())
        Assert.Contains("When using a DateFilter", Assert.Throws(Of Exception)(Function() connection.GetPurchaseOrders(unbounded, New PagingOptions())).Message)
        Dim noBounds As New PurchaseOrderFilter()
        ' A NumberFilter with both bounds Nothing is likewise refused.
        noBounds.AddSupplierCustomFieldFilter(43, New NumberFilter(Nothing, Nothing))
        Assert.Contains("When using a NumberFilter", Assert.Throws(Of Exception)(Function() connection.GetPurchaseOrders(noBounds, New PagingOptions())).Message)
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.DeletePurchaseOrder(987654)).APIErrorCode)
        ' The single-argument constructor takes an existing order id. Updating an id that does not
        ' exist fails with NonExistentObject.
        Dim unknown As New PurchaseOrder(987654)
        unknown.Notes = "x"
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.UpdatePurchaseOrder(unknown)).APIErrorCode)

        Dim unconnected As New Connection(StandInProcess.Shared.Url, StandInProcess.UserName, StandInProcess.Password)
        ' An empty id array returns an empty list even without Connect. Create fails with exactly
        ' "Not Connected!", and a read by id throws.
        Assert.Empty(unconnected.GetPurchaseOrders(New Integer() {}))
        Assert.Equal("Not Connected!", Assert.Throws(Of Exception)(Function() unconnected.CreatePurchaseOrder(New PurchaseOrder(9, 10))).Message)
        Assert.Throws(Of Exception)(Function() unconnected.GetPurchaseOrder(1))
    End Sub

    <Fact>
    Public Sub CreatesReadsUpdatesAndDeletesLines()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim order As PurchaseOrder = NewPurchaseOrder(connection, Guid.NewGuid().ToString("N"))
        Dim other As PurchaseOrder = NewPurchaseOrder(connection, Guid.NewGuid().ToString("N"))
        ' Variant 20 is named by id. With quantity 2 and unit cost 3.5 the total should be 7. The
        ' two measurements are read back in the order added.
        Dim black As New PurchaseOrderProductLine(order.PurchaseOrderId, New PurchaseProductVariant(20))
        black.OrderedQuantity = 2
        black.UnitCost = 3.5D
        black.IsTaxable = True
        black.Measurements.AddMeasurement(New Measurement(110))
        black.Measurements.AddMeasurement(New Measurement(60))
        ' The line is created under a comma culture, so the decimal values must reach the server
        ' unchanged.
        Dim blackId As Integer = WithCommaDecimals(Function() connection.CreatePurchaseOrderProductLine(black))
        ' The variant is given by values: Color by type name, and type 15 by id with "2 cm". Reads
        ' expect it to resolve to variant 21.
        Dim white As New PurchaseOrderProductLine(order.PurchaseOrderId, New PurchaseProductVariant(19, {New ProductAttributeValue("Color", "White"), New ProductAttributeValue(15, "2 cm")}))
        white.OrderedQuantity = 1
        Dim whiteId As Integer = connection.CreatePurchaseOrderProductLine(white)
        Dim miscId As Integer = NewMiscellaneousLine(connection, order.PurchaseOrderId, 4)
        Dim otherId As Integer = NewMiscellaneousLine(connection, other.PurchaseOrderId, 1)
        ' CreatePurchaseOrderProductLine also writes the new line id into the object it was given.
        Assert.Equal(blackId, black.PurchaseOrderLineId)

        ' The lines of one order come back in creation order. Each is typed as the matching
        ' subclass, product line or miscellaneous line.
        Dim lines As List(Of PurchaseOrderLine) = WithCommaDecimals(Function() connection.GetPurchaseOrderLines(order.PurchaseOrderId))
        Assert.Equal({blackId, whiteId, miscId}, lines.Select(Function(l) l.PurchaseOrderLineId))
        Dim readBlack As PurchaseOrderProductLine = Assert.IsType(Of PurchaseOrderProductLine)(lines(0))
        Assert.Equal(20, readBlack.PurchaseProductVariant.ProductVariantId)
        Assert.Equal(19, readBlack.PurchaseProductVariant.ProductId)
        ' Reading a line back fills in the variant's product id and its attribute values 16 and
        ' 18, with the first of type 14.
        Assert.Equal({16, 18}, readBlack.PurchaseProductVariant.ProductAttributeValues.Select(Function(v) v.ProductAttributeValueId))
        Assert.Equal(14, readBlack.PurchaseProductVariant.ProductAttributeValues(0).ProductAttributeTypeId)
        Assert.Equal({110D, 60D}, readBlack.Measurements.Select(Function(m) m.Value))
        ' TotalCost = 2 × 3.5 = 7. SerializableQuantity is 2, the ordered quantity, for the
        ' serializable slab.
        Assert.Equal(7D, readBlack.TotalCost)
        Assert.Equal(2D, readBlack.SerializableQuantity)
        Assert.True(readBlack.IsTaxable)
        ' The order has no OrderDate, so the line's Status is NotOrdered as well.
        Assert.Equal(PurchaseOrder.PurchaseOrderStatusType_Enum.NotOrdered, readBlack.Status)
        Assert.Equal(21, CType(lines(1), PurchaseOrderProductLine).PurchaseProductVariant.ProductVariantId)
        Dim readMisc As PurchaseOrderMiscellaneousLine = Assert.IsType(Of PurchaseOrderMiscellaneousLine)(connection.GetPurchaseOrderLine(miscId))
        Assert.Equal("Sealer", readMisc.MiscItemDescription)
        ' Miscellaneous total: 4 × 2.5 = 10.
        Assert.Equal(10D, readMisc.TotalCost)
        Assert.Equal(order.PurchaseOrderId, readMisc.PurchaseOrderId)
        ' Lines fetched by id may belong to different orders, and they come back in the order of
        ' the ids.
        Assert.Equal({whiteId, otherId}, connection.GetPurchaseOrderLines(New Integer() {whiteId, otherId}).Select(Function(l) l.PurchaseOrderLineId))
        ' Three lines on the first order and one on the other make 4.
        Assert.Equal(4, connection.GetPurchaseOrderLinesOfPurchaseOrders({order.PurchaseOrderId, other.PurchaseOrderId}).Count)

        readBlack.OrderedQuantity = 3
        ' Changing one measurement's value in place and updating replaces 60 with 70, and the
        ' first measurement stays 110.
        readBlack.Measurements(1).Value = 70
        connection.UpdatePurchaseOrderProductLine(readBlack)
        readMisc.MiscItemDescription = "Grout"
        ' With unit cost 1 and the unchanged quantity 4, TotalCost becomes 4.
        readMisc.UnitCost = 1
        connection.UpdatePurchaseOrderMiscellaneousLine(readMisc)
        Dim updatedBlack As PurchaseOrderProductLine = CType(connection.GetPurchaseOrderLine(blackId), PurchaseOrderProductLine)
        Assert.Equal(3D, updatedBlack.OrderedQuantity)
        Assert.Equal({110D, 70D}, updatedBlack.Measurements.Select(Function(m) m.Value))
        ' 3 × 3.5 = 10.5, so the new quantity is used with the unit cost that was kept.
        Assert.Equal(10.5D, updatedBlack.TotalCost)
        Dim updatedMisc As PurchaseOrderMiscellaneousLine = CType(connection.GetPurchaseOrderLine(miscId), PurchaseOrderMiscellaneousLine)
        Assert.Equal("Grout", updatedMisc.MiscItemDescription)
        Assert.Equal(4D, updatedMisc.TotalCost)

        connection.DeletePurchaseOrderLine(whiteId)
        ' The batch delete removes lines from both orders in one call, leaving only the black line
        ' across the two.
        connection.DeletePurchaseOrderLines({miscId, otherId})
        Assert.Equal(blackId, Assert.Single(connection.GetPurchaseOrderLinesOfPurchaseOrders({order.PurchaseOrderId, other.PurchaseOrderId})).PurchaseOrderLineId)
        Assert.Null(connection.GetPurchaseOrderLine(miscId))
        connection.DeletePurchaseOrder(order.PurchaseOrderId)
        ' Deleting the order also removes its remaining line, so reading that line gives Nothing.
        Assert.Null(connection.GetPurchaseOrderLine(blackId))
    End Sub

    <Fact>
    Public Sub LineRulesAndErrors()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim order As PurchaseOrder = NewPurchaseOrder(connection, Guid.NewGuid().ToString("N"))
        Dim miscId As Integer = NewMiscellaneousLine(connection, order.PurchaseOrderId, 4)
        ' Built from the line id with False, this object carries only a new description. The
        ' update keeps the stored quantity 4 and unit cost 2.5.
        Dim byId As New PurchaseOrderMiscellaneousLine(miscId, False)
        byId.MiscItemDescription = "Only the description"
        connection.UpdatePurchaseOrderMiscellaneousLine(byId)
        Dim read As PurchaseOrderMiscellaneousLine = CType(connection.GetPurchaseOrderLine(miscId), PurchaseOrderMiscellaneousLine)
        Assert.Equal("Only the description", read.MiscItemDescription)
        Assert.Equal(4D, read.OrderedQuantity)
        Assert.Equal(2.5D, read.UnitCost)

        ' Line objects know whether they are new. A line that was read back cannot be created, and
        ' a new-line object cannot be used for an update.
        Assert.Contains("must use a new PO Line object", Assert.Throws(Of Exception)(Function() connection.CreatePurchaseOrderMiscellaneousLine(read)).Message)
        Assert.Contains("must use an updated PO Line object", Assert.Throws(Of Exception)(Sub() connection.UpdatePurchaseOrderMiscellaneousLine(New PurchaseOrderMiscellaneousLine(order.PurchaseOrderId, True))).Message)
        ' A product line with no variant is refused with "Missing PurchaseProductVariant".
        Assert.Contains("Missing PurchaseProductVariant", Assert.Throws(Of Exception)(Function() connection.CreatePurchaseOrderProductLine(New PurchaseOrderProductLine(order.PurchaseOrderId, CType(Nothing, PurchaseProductVariant)))).Message)
        Dim noSuchValue As New PurchaseOrderProductLine(order.PurchaseOrderId, New PurchaseProductVariant(19, {New ProductAttributeValue("Color", "Pink")}))
        ' A value that names no variant fails the create with NonExistentObject. Variant lookups,
        ' by contrast, return an empty list.
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Function() connection.CreatePurchaseOrderProductLine(noSuchValue)).APIErrorCode)
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Function() NewMiscellaneousLine(connection, 987654, 1)).APIErrorCode)
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.DeletePurchaseOrderLine(987654)).APIErrorCode)
        ' None of the refused creates added a line, so the order still has only its miscellaneous
        ' line.
        Assert.Single(connection.GetPurchaseOrderLines(order.PurchaseOrderId))
        Assert.Null(connection.GetPurchaseOrderLine(987654))
        ' An empty order id array yields an empty list.
        Assert.Empty(connection.GetPurchaseOrderLinesOfPurchaseOrders(New Integer() {}))

        Dim unconnected As New Connection(StandInProcess.Shared.Url, StandInProcess.UserName, StandInProcess.Password)
        ' Creating a line through the helper without Connect fails with exactly "Not Connected!".
        Assert.Equal("Not Connected!", Assert.Throws(Of Exception)(Function() NewMiscellaneousLine(unconnected, order.PurchaseOrderId, 1)).Message)
        Assert.Throws(Of Exception)(Function() unconnected.GetPurchaseOrderLines(order.PurchaseOrderId))
    End Sub

    <Fact>
    Public Sub SplitsLinesMovingReceiptsAndUnreceivedSerialNumbers()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim order As PurchaseOrder = NewPurchaseOrder(connection, Guid.NewGuid().ToString("N"))
        ' The slab line orders 3 of variant 20, and the sealer line orders 4.
        Dim slabId As Integer = NewProductLine(connection, order.PurchaseOrderId, 20, 3)
        Dim sealerId As Integer = NewMiscellaneousLine(connection, order.PurchaseOrderId, 4)
        ' One unreceived serial number and one receipt of quantity 1 are made on the slab line, so
        ' the split can move them.
        Dim unreceived As UnreceivedSerialNumber = connection.CreateUnreceivedSerialNumbers(slabId)(0)
        Dim received As PurchaseOrderReceipt = connection.CreatePurchaseOrderReceipts(New PurchaseOrderReceipt(slabId, 1D))(0)
        ' The piece has no quantity, measurements 50 and 60, and the serial number and receipt.
        ' Reads expect it to get OrderedQuantity 2 and ReceivedQuantity 1.
        Dim piece As New PurchaseOrderSplitLine.SplitMeasurement(Nothing, {New Measurement(50), New Measurement(60)}, {unreceived.UnreceivedSerialNumberId}, {received.PurchaseOrderReceiptId})
        ' This piece takes 0.5 with measurements 60 and 40. The slab then keeps 3 − 2 − 0.5 = 0.5,
        ' which the reads check.
        Dim rest As New PurchaseOrderSplitLine.SplitMeasurement(0.5D, {New Measurement(60), New Measurement(40)})
        ' Splitting 1.5 from the sealer's 4 leaves 2.5 on the original line.
        Dim half As New PurchaseOrderSplitLine.SplitMeasurement(1.5D, Nothing)
        ' One call splits both lines. Each SplitMeasurement gets its NewPurchaseOrderLineId filled
        ' in, and the comma culture checks that 0.5 and 1.5 are sent correctly.
        WithCommaDecimals(Sub() connection.SplitPurchaseOrderLines({New PurchaseOrderSplitLine(slabId, {piece, rest}), New PurchaseOrderSplitLine(sealerId, half)}))

        Dim lines As Dictionary(Of Integer, PurchaseOrderMaterialLine) = connection.GetPurchaseOrderLines(order.PurchaseOrderId).ToDictionary(Function(l) l.PurchaseOrderLineId, Function(l) CType(l, PurchaseOrderMaterialLine))
        ' Lines come back with the two originals first, then the new lines in split order: piece,
        ' rest, half.
        Assert.Equal({slabId, sealerId, piece.NewPurchaseOrderLineId, rest.NewPurchaseOrderLineId, half.NewPurchaseOrderLineId}, lines.Keys)
        Dim pieceLine As PurchaseOrderProductLine = CType(lines(piece.NewPurchaseOrderLineId), PurchaseOrderProductLine)
        Assert.Equal({50D, 60D}, pieceLine.Measurements.Select(Function(m) m.Value))
        Assert.Equal(20, pieceLine.PurchaseProductVariant.ProductVariantId)
        Assert.Equal(2D, pieceLine.OrderedQuantity)
        ' The receipt moved with the piece, so the original slab line has 0 received.
        Assert.Equal(1D, pieceLine.ReceivedQuantity)
        Assert.Equal({60D, 40D}, CType(lines(rest.NewPurchaseOrderLineId), PurchaseOrderProductLine).Measurements.Select(Function(m) m.Value))
        Assert.Equal({0.5D, 0.5D, 0D}, {lines(slabId).OrderedQuantity, lines(rest.NewPurchaseOrderLineId).OrderedQuantity, lines(slabId).ReceivedQuantity})
        ' The line split from a miscellaneous line keeps its description "Sealer".
        Assert.Equal("Sealer", CType(lines(half.NewPurchaseOrderLineId), PurchaseOrderMiscellaneousLine).MiscItemDescription)
        Assert.Equal({2.5D, 1.5D}, {lines(sealerId).OrderedQuantity, lines(half.NewPurchaseOrderLineId).OrderedQuantity})
        ' The serial number and the receipt now belong to the new piece line.
        Assert.Equal(unreceived.UnreceivedSerialNumberId, Assert.Single(connection.GetUnreceivedSerialNumbersOfPurchaseOrderLine(piece.NewPurchaseOrderLineId)).UnreceivedSerialNumberId)
        Assert.Equal(received.PurchaseOrderReceiptId, Assert.Single(connection.GetPurchaseOrderReceiptsOfPurchaseOrderLine(piece.NewPurchaseOrderLineId)).PurchaseOrderReceiptId)

        Dim again As New PurchaseOrderSplitLine.SplitMeasurement(0.5D, Nothing)
        ' CreatePurchaseOrderLines with a split line also takes 0.5 from the sealer, and it fills
        ' NewPurchaseOrderLineId the same way.
        connection.CreatePurchaseOrderLines(New PurchaseOrderSplitLine(sealerId, again))
        Assert.Equal(0.5D, CType(connection.GetPurchaseOrderLine(again.NewPurchaseOrderLineId), PurchaseOrderMaterialLine).OrderedQuantity)
        Dim unknown As New PurchaseOrderSplitLine(987654, New PurchaseOrderSplitLine.SplitMeasurement(1D, Nothing))
        ' Splitting an unknown line fails with NonExistentObject.
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.SplitPurchaseOrderLine(unknown)).APIErrorCode)
        Dim unconnected As New Connection(StandInProcess.Shared.Url, StandInProcess.UserName, StandInProcess.Password)
        ' Splitting Nothing on an unconnected connection returns without error. A real split then
        ' fails with exactly "Not Connected!".
        unconnected.SplitPurchaseOrderLines(Nothing)
        Assert.Equal("Not Connected!", Assert.Throws(Of Exception)(Sub() unconnected.SplitPurchaseOrderLine(unknown)).Message)
    End Sub

End Class
