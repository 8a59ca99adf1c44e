''' <summary>
''' Inventory locations, inventory counts and their count details.
''' </summary>
Public Class InventoryTests

    ''' <summary>
    ''' Builds a count with id 0 and hands that same instance to CreateInventoryCount. Callers then
    ''' read InventoryCountId from the returned object, so the create is expected to fill the id in.
    ''' A nonzero id is refused, as the rules test shows.
    ''' </summary>
    Private Shared Function NewCount(ByVal connection_ As Connection, ByVal name_ As String, ByVal frozen_ As Boolean) As InventoryCount
        Dim result As New InventoryCount(0)
        result.InventoryCountName = name_
        ' Frozen is set only when asked, so open counts keep the default. Freezing at create is
        ' what later fills FrozenBy and FrozenTimestamp.
        If frozen_ Then result.Frozen = True
        connection_.CreateInventoryCount(result)
        Return result
    End Function

    <Fact>
    Public Sub CreatesUpdatesAndDeletesInventoryLocations()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' A fresh GUID suffix keeps the names unique on the shared connection, so the StartsWith
        ' filter below sees only the two rows made here.
        Dim name As String = "Bay " & Guid.NewGuid().ToString("N")
        Dim open As New InventoryLocation(name & " a")
        connection.CreateInventoryLocation(open)
        Dim closed As New InventoryLocation(name & " b")
        closed.IsInactive = True
        connection.CreateInventoryLocation(closed)

        Dim found As List(Of InventoryLocation) = connection.GetInventoryLocations().FindAll(Function(l) l.InventoryLocationName.StartsWith(name))
        ' The zipped id and flag checks expect these two rows in creation order, open before
        ' closed.
        Assert.Equal({open.InventoryLocationId, closed.InventoryLocationId}, found.Select(Function(l) l.InventoryLocationId))
        Assert.Equal({False, True}, found.Select(Function(l) l.IsInactive))

        ' Reactivating and renaming in one update checks that both fields are written back
        ' together.
        closed.IsInactive = False
        closed.InventoryLocationName = name & " c"
        connection.UpdateInventoryLocation(closed)
        Dim reopened As InventoryLocation = connection.GetInventoryLocation(closed.InventoryLocationId)
        Assert.Equal(name & " c", reopened.InventoryLocationName)
        Assert.False(reopened.IsInactive)

        ' A location read before another caller renamed it changes only what is set on it.
        Dim stale As InventoryLocation = connection.GetInventoryLocation(open.InventoryLocationId)
        Dim renamed As InventoryLocation = connection.GetInventoryLocation(open.InventoryLocationId)
        renamed.InventoryLocationName = name & " d"
        connection.UpdateInventoryLocation(renamed)
        ' Only IsInactive is changed on the stale copy. The name check below shows its older name
        ' did not overwrite the rename.
        stale.IsInactive = True
        connection.UpdateInventoryLocation(stale)
        Dim both As InventoryLocation = connection.GetInventoryLocation(open.InventoryLocationId)
        Assert.Equal(name & " d", both.InventoryLocationName)
        Assert.True(both.IsInactive)

        connection.DeleteInventoryLocation(open.InventoryLocationId)
        ' A get of a deleted id returns Nothing rather than throwing, while a second delete
        ' reports a non-existent object.
        Assert.Null(connection.GetInventoryLocation(open.InventoryLocationId))
        SerialNumberTests.AssertNonExistent(Sub() connection.DeleteInventoryLocation(open.InventoryLocationId))
        ' A Connection made from the URL alone, not through Connect, is expected to fail on a
        ' plain listing call.
        Assert.Throws(Of Exception)(Function() New Connection(StandInProcess.Shared.Url).GetInventoryLocations())
    End Sub

    <Fact>
    Public Sub CreatesFreezesAndDeletesInventoryCounts()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim name As String = "Count " & Guid.NewGuid().ToString("N")
        Dim open As InventoryCount = NewCount(connection, name & " a", False)
        Dim frozen As InventoryCount = NewCount(connection, name & " b", True)

        ' The array overload is checked against names and flags zipped in the order the ids were
        ' given.
        Dim found As List(Of InventoryCount) = connection.GetInventoryCounts({open.InventoryCountId, frozen.InventoryCountId})
        Assert.Equal({name & " a", name & " b"}, found.Select(Function(c) c.InventoryCountName))
        Assert.Equal({False, True}, found.Select(Function(c) c.Frozen))
        ' An open count reports an empty FrozenBy string rather than Nothing, and a frozen one
        ' names the connecting user.
        Assert.Equal({"", StandInProcess.UserName}, found.Select(Function(c) c.FrozenBy))
        ' The five-minute window lets the timestamp check pass however long the run takes.
        Assert.True(found(1).FrozenTimestamp.Value > DateTime.Now.AddMinutes(-5))
        ' The parameterless overload lists every count, so the name prefix narrows it to exactly
        ' the two made here.
        Assert.Equal(2, connection.GetInventoryCounts().Where(Function(c) c.InventoryCountName.StartsWith(name)).Count())

        ' Freezing one count and thawing the other covers both directions of the flag. FrozenBy is
        ' filled by the update that freezes.
        open.Frozen = True
        open.InventoryCountName = name & " c"
        connection.UpdateInventoryCount(open)
        frozen.Frozen = False
        connection.UpdateInventoryCount(frozen)
        Dim nowFrozen As InventoryCount = connection.GetInventoryCount(open.InventoryCountId)
        Assert.Equal(name & " c", nowFrozen.InventoryCountName)
        Assert.Equal(StandInProcess.UserName, nowFrozen.FrozenBy)
        Assert.False(connection.GetInventoryCount(frozen.InventoryCountId).Frozen)

        connection.DeleteInventoryCounts({open.InventoryCountId, frozen.InventoryCountId})
        ' Both checks after the bulk delete confirm that the array delete removed every listed id.
        Assert.Empty(connection.GetInventoryCounts({open.InventoryCountId, frozen.InventoryCountId}))
        Assert.Null(connection.GetInventoryCount(open.InventoryCountId))
    End Sub

    <Fact>
    Public Sub InventoryCountRulesAndErrors()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' An empty id array yields an empty list, not an error.
        Assert.Empty(connection.GetInventoryCounts(New Integer() {}))
        ' A create carrying a nonzero id such as 5 is rejected, so new counts must start at id 0
        ' as NewCount does.
        Assert.Throws(Of Exception)(Function() connection.CreateInventoryCount(New InventoryCount(5)))
        ' Unknown ids fail on update and on delete with the non-existent-object error that
        ' SerialNumberTests checks.
        SerialNumberTests.AssertNonExistent(Sub() connection.UpdateInventoryCount(New InventoryCount(987654)))
        SerialNumberTests.AssertNonExistent(Sub() connection.DeleteInventoryCount(987654))
    End Sub

    <Fact>
    Public Sub CountsVariantsAndSerialNumbers()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim name As String = "Counted " & Guid.NewGuid().ToString("N")
        Dim count As InventoryCount = NewCount(connection, name, False)
        ' The serial number is imported under the count's unique name, so bySerialName below can
        ' find it by that name.
        Dim slab As SerialNumber = SerialNumberTests.NewImport(connection, name).SerialNumber

        ' A detail points at a variant or at a serial-number id, as the IdType says. The other
        ' constructor points at a serial number by its name.
        Dim byVariant As New InventoryCountDetail(count.InventoryCountId, 304, InventoryCountDetail.IdType_Enum.PurchaseProductVariant_IdType, 3D, "Full")
        byVariant.Location = "Aisle 4"
        Dim bySerialId As New InventoryCountDetail(count.InventoryCountId, slab.SerialNumberId, InventoryCountDetail.IdType_Enum.SerialNumber_IdType, 1D, "Full")
        Dim bySerialName As New InventoryCountDetail(count.InventoryCountId, name, 0.5D, "Spot")
        ' Only the create with the fractional quantity 0.5 runs inside WithCommaDecimals, and so
        ' does the later single read of it. The three creates must return distinct Guids.
        Dim ids As Guid() = {connection.CreateInventoryCountDetail(byVariant), connection.CreateInventoryCountDetail(bySerialId), WithCommaDecimals(Function() connection.CreateInventoryCountDetail(bySerialName))}
        Assert.Equal(3, ids.Distinct().Count())

        Dim details As List(Of InventoryCountDetail) = connection.GetInventoryCountDetails(count.InventoryCountId)
        Assert.Equal(ids, details.Select(Function(d) d.Id))
        ' Both serial-number rows report the variant and product of that serial number, so they
        ' share ids while the variant row keeps its own.
        Assert.Equal({304, 20, 20}, details.Select(Function(d) d.PurchaseProductVariantId))
        Assert.Equal({303, 19, 19}, details.Select(Function(d) d.PurchaseProductId))
        Assert.Equal({"Maple door", "Granite slab", "Granite slab"}, details.Select(Function(d) d.PurchaseProductName))
        ' On the variant row SerialNumberId is Nothing, while SerialNumberName and an unset
        ' Location come back as empty strings.
        Assert.Equal(New Integer?() {Nothing, slab.SerialNumberId, slab.SerialNumberId}, details.Select(Function(d) d.SerialNumberId))
        Assert.Equal({"", name, name}, details.Select(Function(d) d.SerialNumberName))
        Assert.Equal({3D, 1D, 0.5D}, details.Select(Function(d) d.Quantity))
        Assert.Equal({"Full", "Full", "Spot"}, details.Select(Function(d) d.CountType))
        Assert.Equal({"Aisle 4", "", ""}, details.Select(Function(d) d.Location))
        Assert.All(details, Sub(d) Assert.Equal(count.InventoryCountId, d.InventoryCountId))
        ' CountedBy and CountTimestamp are filled on create from the connecting user and the
        ' current time.
        Assert.Equal(StandInProcess.UserName, details(0).CountedBy)
        Assert.True(details(0).CountTimestamp > DateTime.Now.AddMinutes(-5))

        ' Only the single get is checked for PurchaseProductVariantName, which joins the product
        ' name and its attribute value.
        Assert.Equal("Maple door, White", connection.GetInventoryCountDetail(ids(0)).PurchaseProductVariantName)
        Assert.Equal(0.5D, WithCommaDecimals(Function() connection.GetInventoryCountDetail(ids(2))).Quantity)
        ' The Guid array overload returns just the requested details, in the order asked.
        Assert.Equal({ids(1), ids(2)}, connection.GetInventoryCountDetails({ids(1), ids(2)}).Select(Function(d) d.Id))
        ' Two deletes by array and one by id must leave the count with no details.
        connection.DeleteInventoryCountDetails({ids(0), ids(1)})
        connection.DeleteInventoryCountDetail(ids(2))
        Assert.Empty(connection.GetInventoryCountDetails(count.InventoryCountId))
        Assert.Null(connection.GetInventoryCountDetail(ids(2)))
    End Sub

    <Fact>
    Public Sub CountDetailRulesAndErrors()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim count As InventoryCount = NewCount(connection, "Errors " & Guid.NewGuid().ToString("N"), False)
        ' A detail on count id 0 fails with a plain Exception.
        Assert.Throws(Of Exception)(Function() connection.CreateInventoryCountDetail(New InventoryCountDetail(0, "any", 1D, "Full")))
        ' An unknown serial-number name and an unknown count id both report a non-existent object.
        SerialNumberTests.AssertNonExistent(Sub() connection.CreateInventoryCountDetail(New InventoryCountDetail(count.InventoryCountId, "no such " & Guid.NewGuid().ToString(), 1D, "Full")))
        SerialNumberTests.AssertNonExistent(Sub() connection.CreateInventoryCountDetail(New InventoryCountDetail(987654, 304, InventoryCountDetail.IdType_Enum.PurchaseProductVariant_IdType, 1D, "Full")))
        ' A failed create leaves nothing behind in the count.
        Assert.Empty(connection.GetInventoryCountDetails(count.InventoryCountId))
        ' An empty Guid array gives an empty list, and deleting an unknown Guid reports a
        ' non-existent object.
        Assert.Empty(connection.GetInventoryCountDetails(New Guid() {}))
        SerialNumberTests.AssertNonExistent(Sub() connection.DeleteInventoryCountDetail(Guid.NewGuid()))
    End Sub

End Class
