''' <summary>
''' Receipts of purchase orders and unreceived serial numbers, with the serial numbers they make.
''' </summary>
Public Class ReceiptTests

    <Fact>
    Public Sub ReceivesReadsUpdatesAndDeletesReceipts()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' A fresh tag per run serves as the order number and the serial name, so the filter below
        ' can find this one order in the shared process without matching another test's orders.
        Dim tag As String = Guid.NewGuid().ToString("N")
        Dim order As PurchaseOrder = NewPurchaseOrder(connection, tag, Date.Today)
        ' The slab line uses variant 20, which the serial numbers carry, and a quantity of 2; the
        ' sealer line has a quantity of 5 and, as the null serial number below shows, creates no
        ' serial numbers.
        Dim slabId As Integer = NewProductLine(connection, order.PurchaseOrderId, 20, 2)
        Dim sealerId As Integer = NewMiscellaneousLine(connection, order.PurchaseOrderId, 5)
        ' A receipt of 1 on the slab line that brings its own named serial number, with an
        ' explicit delivery date that must survive the round trip.
        Dim named As New PurchaseOrderReceipt(slabId, True, 1D, New SerialNumber() With {.SerialNumberName = "Slab " & tag})
        named.DeliveryDate = New Date(2024, 5, 2)
        ' Both receipts are created in one call; the result keeps input order and returns the very
        ' instances passed in, with their ids filled in.
        Dim created As List(Of PurchaseOrderReceipt) = connection.CreatePurchaseOrderReceipts({New PurchaseOrderReceipt(sealerId, 2.5D), named})
        Assert.Same(named, created(1))
        Assert.NotEqual(0, named.PurchaseOrderReceiptId)
        ' The read runs inside WithCommaDecimals, and the fractional quantity must still come back
        ' as 2.5.
        Assert.Equal(2.5D, WithCommaDecimals(Function() connection.GetPurchaseOrderReceipt(created(0).PurchaseOrderReceiptId)).Quantity)
        ' With 1 of 2 slabs and 2.5 of 5 sealer received, every line is only partly filled.
        Assert.Equal(PurchaseOrder.PurchaseOrderStatusType_Enum.PartiallyFilled, connection.GetPurchaseOrder(order.PurchaseOrderId).Status)

        ' Receives what each line still lacks: 2 - 1 = 1 slab and 5 - 2.5 = 2.5 sealer, dated
        ' today because no date is given.
        Dim rest As List(Of PurchaseOrderReceipt) = connection.CreatePurchaseOrderReceiptsForPurchaseOrder(order.PurchaseOrderId)
        Dim restRead As List(Of PurchaseOrderReceipt) = connection.GetPurchaseOrderReceipts(rest.Select(Function(r) r.PurchaseOrderReceiptId))
        Assert.Equal({slabId, sealerId}, restRead.Select(Function(r) r.PurchaseOrderLineId))
        Assert.Equal({Date.Today, Date.Today}, restRead.Select(Function(r) r.DeliveryDate))
        ' Only the slab line is serialized, so only its receipt gets a serial number.
        Assert.NotEqual(0, rest(0).SerialNumber.SerialNumberId)
        Assert.Null(rest(1).SerialNumber)
        ' Every line is now fully received, which moves the order to Received and sets a
        ' completion date, so the filter below finds it with AtLeastDaysAgo 0.
        Assert.Equal(PurchaseOrder.PurchaseOrderStatusType_Enum.Received, connection.GetPurchaseOrder(order.PurchaseOrderId).Status)
        Dim completed As New PurchaseOrderFilter()
        completed.AddTextFilter(PurchaseOrderFilter.POTextFilterFields_Enum.PurchaseOrderNumber, New TextFilter(tag, True))
        completed.AddDateFilter(PurchaseOrderFilter.PODateFilterFields_Enum.CompletionDate, New DateFilter() With {.AtLeastDaysAgo = 0})
        Assert.Single(connection.GetPurchaseOrders(completed, New PagingOptions()))

        Dim read As PurchaseOrderReceipt = connection.GetPurchaseOrderReceipt(named.PurchaseOrderReceiptId)
        Assert.Equal({order.PurchaseOrderId, slabId}, {read.PurchaseOrderId, read.PurchaseOrderLineId})
        Assert.Equal(1D, read.Quantity)
        Assert.Equal(New Date(2024, 5, 2), read.DeliveryDate)
        Assert.Equal("Slab " & tag, read.SerialNumber.SerialNumberName)
        Assert.Equal(20, read.SerialNumber.PurchaseProductVariantId)
        Assert.Equal(SerialNumber.SerialNumberSourceType_Enum.Received, read.SerialNumber.SerialNumberSourceType)
        ' A received serial number points back at its receipt through its source type and source
        ' id.
        Assert.Equal(read.PurchaseOrderReceiptId, read.SerialNumber.SerialNumberSourceId)
        ' Receipts of an order come back in creation order: sealer 2.5, named slab 1, remaining
        ' slab 1, remaining sealer 2.5.
        Assert.Equal({2.5D, 1D, 1D, 2.5D}, connection.GetPurchaseOrderReceiptsOfPurchaseOrder(order.PurchaseOrderId).Select(Function(r) r.Quantity))
        Assert.Equal(2, connection.GetPurchaseOrderReceiptsOfPurchaseOrderLines({slabId}).Count)
        Assert.Equal(4, connection.GetPurchaseOrderReceiptsOfPurchaseOrders({order.PurchaseOrderId}).Count)

        ' Changes to the receipt and to its serial number are saved together; the new quantity
        ' also flows into the serial number's own quantity.
        read.Quantity = 3.5D
        read.SerialNumber.Description = "Chipped corner"
        Dim sealer As PurchaseOrderReceipt = restRead(1)
        sealer.DeliveryDate = New Date(2024, 6, 1)
        WithCommaDecimals(Sub() connection.UpdatePurchaseOrderReceipts({read, sealer}))
        Dim updated As PurchaseOrderReceipt = connection.GetPurchaseOrderReceipt(read.PurchaseOrderReceiptId)
        Assert.Equal(3.5D, updated.Quantity)
        Assert.Equal("Chipped corner", updated.SerialNumber.Description)
        Assert.Equal(3.5D, updated.SerialNumber.Quantity)
        Assert.Equal(New Date(2024, 6, 1), connection.GetPurchaseOrderReceipt(sealer.PurchaseOrderReceiptId).DeliveryDate)
        ' The slab line now has 3.5 + 1 = 4.5 received against 2 ordered, so the order is
        ' over-filled.
        Assert.Equal(PurchaseOrder.PurchaseOrderStatusType_Enum.OverFilled, connection.GetPurchaseOrder(order.PurchaseOrderId).Status)

        ' Deleting a receipt in this batch also deletes the serial number it created.
        connection.DeletePurchaseOrderReceipts({rest(0).PurchaseOrderReceiptId, sealer.PurchaseOrderReceiptId, created(0).PurchaseOrderReceiptId})
        Assert.Null(connection.GetSerialNumber(rest(0).SerialNumber.SerialNumberId))
        ' Unlike the batch delete, this call with True keeps the serial number and turns it back
        ' into an unreceived one on the same order, as the asserts that follow check.
        connection.DeletePurchaseOrderReceipt(read.PurchaseOrderReceiptId, True)
        Assert.Empty(connection.GetPurchaseOrderReceiptsOfPurchaseOrder(order.PurchaseOrderId))
        Dim kept As UnreceivedSerialNumber = Assert.Single(connection.GetUnreceivedSerialNumbersOfPurchaseOrder(order.PurchaseOrderId))
        Assert.Equal(named.SerialNumber.SerialNumberId, kept.SerialNumber.SerialNumberId)
        Assert.Equal(SerialNumber.SerialNumberSourceType_Enum.Unreceived, kept.SerialNumber.SerialNumberSourceType)
        ' With no receipts left, the order returns to Ordered.
        Assert.Equal(PurchaseOrder.PurchaseOrderStatusType_Enum.Ordered, connection.GetPurchaseOrder(order.PurchaseOrderId).Status)
    End Sub

    <Fact>
    Public Sub CreatesReadsUpdatesReceivesAndDeletesUnreceivedSerialNumbers()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim order As PurchaseOrder = NewPurchaseOrder(connection, Guid.NewGuid().ToString("N"))
        ' Variant 21 with an ordered quantity of 6, which the receipts below fill exactly.
        Dim slabId As Integer = NewProductLine(connection, order.PurchaseOrderId, 21, 6)
        ' Given only a line id, the call creates a single unreceived serial number of quantity 1.
        Dim first As UnreceivedSerialNumber = Assert.Single(connection.CreateUnreceivedSerialNumbers(slabId))
        Dim pair As New UnreceivedSerialNumber(slabId)
        pair.Quantity = 2
        connection.CreateUnreceivedSerialNumbers(pair)
        Dim more As UnreceivedSerialNumber() = {New UnreceivedSerialNumber(slabId), New UnreceivedSerialNumber(slabId)}
        Assert.Equal(2, connection.CreateUnreceivedSerialNumbers(more).Count)
        ' Each unreceived entry gets its own serial number, so the four ids are distinct.
        Assert.Equal(4, {first, pair, more(0), more(1)}.Select(Function(u) u.SerialNumber.SerialNumberId).Distinct().Count())

        Dim all As List(Of UnreceivedSerialNumber) = connection.GetUnreceivedSerialNumbersOfPurchaseOrder(order.PurchaseOrderId)
        ' Entries of an order are listed in creation order, with the quantities given at creation.
        Assert.Equal({first, pair, more(0), more(1)}.Select(Function(u) u.UnreceivedSerialNumberId), all.Select(Function(u) u.UnreceivedSerialNumberId))
        Assert.Equal({1D, 2D, 1D, 1D}, all.Select(Function(u) u.Quantity))
        Dim read As UnreceivedSerialNumber = connection.GetUnreceivedSerialNumber(pair.UnreceivedSerialNumberId)
        Assert.Equal({order.PurchaseOrderId, slabId}, {read.PurchaseOrderId, read.PurchaseOrderLineId})
        Assert.Equal(SerialNumber.SerialNumberSourceType_Enum.Unreceived, read.SerialNumber.SerialNumberSourceType)
        Assert.Equal(21, read.SerialNumber.PurchaseProductVariantId)
        Assert.Equal(4, connection.GetUnreceivedSerialNumbersOfPurchaseOrders({order.PurchaseOrderId}).Count)
        Assert.Equal(4, connection.GetUnreceivedSerialNumbersOfPurchaseOrderLines({slabId}).Count)
        Assert.Equal(2, connection.GetUnreceivedSerialNumbers({first.UnreceivedSerialNumberId, more(1).UnreceivedSerialNumberId}).Count)

        read.Quantity = 3.5D
        read.SerialNumber.SerialNumberName = "Tagged"
        WithCommaDecimals(Sub() connection.UpdateUnreceivedSerialNumber(read))
        Dim updated As UnreceivedSerialNumber = connection.GetUnreceivedSerialNumber(pair.UnreceivedSerialNumberId)
        Assert.Equal(3.5D, updated.Quantity)
        Assert.Equal("Tagged", updated.SerialNumber.SerialNumberName)

        ' Receiving unreceived serial numbers reuses their serial numbers, carries over the edited
        ' quantity and name, and switches the source type to Received.
        Dim receipts As List(Of PurchaseOrderReceipt) = connection.CreatePurchaseOrderReceiptsForUnreceivedSerialNumbers({first.UnreceivedSerialNumberId, pair.UnreceivedSerialNumberId})
        Assert.Equal({first.SerialNumber.SerialNumberId, pair.SerialNumber.SerialNumberId}, receipts.Select(Function(r) r.SerialNumber.SerialNumberId))
        Dim receivedPair As PurchaseOrderReceipt = connection.GetPurchaseOrderReceipt(receipts(1).PurchaseOrderReceiptId)
        Assert.Equal(3.5D, receivedPair.Quantity)
        Assert.Equal("Tagged", receivedPair.SerialNumber.SerialNumberName)
        Assert.Equal(SerialNumber.SerialNumberSourceType_Enum.Received, receivedPair.SerialNumber.SerialNumberSourceType)
        ' The line's received quantity is 1 + 3.5 = 4.5.
        Assert.Equal(4.5D, CType(connection.GetPurchaseOrderLine(slabId), PurchaseOrderMaterialLine).ReceivedQuantity)
        ' Receiving by line creates one receipt for the remainder, 6 - 4.5 = 1.5, which completes
        ' the line.
        Assert.Equal(1.5D, connection.GetPurchaseOrderReceipt(Assert.Single(connection.CreatePurchaseOrderReceiptsForPurchaseOrderLines({slabId})).PurchaseOrderReceiptId).Quantity)
        Assert.Equal(PurchaseOrder.PurchaseOrderStatusType_Enum.Received, CType(connection.GetPurchaseOrderLine(slabId), PurchaseOrderMaterialLine).Status)

        ' Deleting an unreceived entry removes its serial number too.
        connection.DeleteUnreceivedSerialNumber(more(0).UnreceivedSerialNumberId)
        connection.DeleteUnreceivedSerialNumbers({more(1).UnreceivedSerialNumberId})
        Assert.Empty(connection.GetUnreceivedSerialNumbersOfPurchaseOrderLine(slabId))
        Assert.Null(connection.GetSerialNumber(more(1).SerialNumber.SerialNumberId))
    End Sub

    <Fact>
    Public Sub ReceiptAndUnreceivedSerialNumberErrors()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim order As PurchaseOrder = NewPurchaseOrder(connection, Guid.NewGuid().ToString("N"))
        Dim sealerId As Integer = NewMiscellaneousLine(connection, order.PurchaseOrderId, 1)
        ' A miscellaneous line has no serialized product, so it cannot hold unreceived serial
        ' numbers.
        Dim notSerialized As APIException = Assert.Throws(Of APIException)(Function() connection.CreateUnreceivedSerialNumbers(sealerId))
        Assert.Equal(APIException.APIErrorCodes_Enum.GeneralException, notSerialized.APIErrorCode)
        Assert.Contains("not of a serialized product", notSerialized.Message)
        ' Creating or deleting against the unknown id 987654 fails with NonExistentObject, while
        ' the single reads below return null and list reads return empty.
        For Each create As Action In {Sub() connection.CreatePurchaseOrderReceiptsForPurchaseOrderLine(987654), Sub() connection.CreatePurchaseOrderReceiptsForUnreceivedSerialNumbers({987654}), Sub() connection.DeleteUnreceivedSerialNumber(987654), Sub() connection.DeletePurchaseOrderReceipt(987654)}
            Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(create).APIErrorCode)
        Next
        Assert.Null(connection.GetPurchaseOrderReceipt(987654))
        Assert.Null(connection.GetUnreceivedSerialNumber(987654))
        Assert.Empty(connection.GetPurchaseOrderReceiptsOfPurchaseOrder(order.PurchaseOrderId))
        Assert.Empty(connection.GetUnreceivedSerialNumbers(New Integer() {}))

        ' The connection is built but never connected, so each call fails with a plain Exception
        ' before any request.
        Dim unconnected As New Connection(StandInProcess.Shared.Url, StandInProcess.UserName, StandInProcess.Password)
        Assert.Equal("Not Connected!", Assert.Throws(Of Exception)(Function() unconnected.CreatePurchaseOrderReceiptsForPurchaseOrder(order.PurchaseOrderId)).Message)
        Assert.Equal("Not Connected!", Assert.Throws(Of Exception)(Function() unconnected.CreateUnreceivedSerialNumbers(sealerId)).Message)
        Assert.Throws(Of Exception)(Function() unconnected.GetPurchaseOrderReceiptsOfPurchaseOrder(order.PurchaseOrderId))
    End Sub

End Class
