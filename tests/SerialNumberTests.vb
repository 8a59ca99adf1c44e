''' <summary>
''' Serial numbers and what makes or adjusts them: imports, remnants and inventory adjustments.
''' </summary>
Public Class SerialNumberTests

    ''' <summary>
    ''' Imports a serial number of the seed's black granite slab (variant 20), named by id or by
    ''' values as the caller chooses.
    ''' </summary>
    Friend Shared Function NewImport(ByVal connection_ As Connection, ByVal name_ As String, Optional ByVal byValues_ As Boolean = False) As SerialNumberImport
        ' With byValues_ the variant is named as product 19 plus a Color value and attribute value
        ' 18, otherwise directly as variant 20; ImportsMakeSerialNumbers checks that both forms
        ' resolve to variant 20.
        Dim slab As PurchaseProductVariant = If(byValues_, New PurchaseProductVariant(19, {New ProductAttributeValue("Color", "Black"), New ProductAttributeValue(18)}), New PurchaseProductVariant(20))
        Dim result As New SerialNumberImport(slab)
        ' The import carries the serial number it makes, so the name has to be set on that nested
        ' object before the import is created.
        result.SerialNumber.SerialNumberName = name_
        result.Quantity = 32D
        result.UnitCost = 12.5D
        result.CreationDate = New Date(2026, 3, 2)
        ' Measurements come back in the order they were added, so callers can index them as 96
        ' then 48.5.
        result.Measurements.AddMeasurement(New Measurement(96D))
        result.Measurements.AddMeasurement(New Measurement(48.5D))
        ' The create writes the new ids back into result, which is why callers can read
        ' SerialNumberImportId and SerialNumber.SerialNumberId from the returned object.
        connection_.CreateSerialNumberImport(result)
        Return result
    End Function

    ''' <summary>
    ''' Asserts that the call fails with the server's NonExistentObject error.
    ''' </summary>
    Friend Shared Sub AssertNonExistent(ByVal call_ As Action)
        ' xUnit's Assert.Throws demands exactly APIException and hands back the exception, so its
        ' error code can be compared in the same statement.
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(call_).APIErrorCode)
    End Sub

    <Fact>
    Public Sub ImportsMakeSerialNumbers()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim name As String = "SN " & Guid.NewGuid().ToString("N")
        Dim byId As SerialNumberImport = NewImport(connection, name & " a")
        Dim byValues As SerialNumberImport = NewImport(connection, name & " b", True)
        byValues.IsRemnant = True
        byValues.Quantity = 30.5D
        byValues.SerialNumber.Description = "chipped corner"
        connection.UpdateSerialNumberImport(byValues)

        ' Results come back in the order the ids were given, so found(0) is the by-id import and
        ' found(1) the by-values one.
        Dim found As List(Of SerialNumberImport) = WithCommaDecimals(Function() connection.GetSerialNumberImports({byId.SerialNumberImportId, byValues.SerialNumberImportId}))
        Assert.Equal({byId.SerialNumberImportId, byValues.SerialNumberImportId}, found.Select(Function(i) i.SerialNumberImportId))
        Assert.Equal({32D, 30.5D}, found.Select(Function(i) i.Quantity))
        Assert.Equal({False, True}, found.Select(Function(i) i.IsRemnant))
        Assert.Equal(12.5D, found(0).UnitCost)
        Assert.Equal(New Date(2026, 3, 2), found(0).CreationDate)
        Assert.Equal({96D, 48.5D}, found(0).Measurements.Select(Function(m) m.Value))
        Dim made As SerialNumber = found(1).SerialNumber
        Assert.Equal(byValues.SerialNumber.SerialNumberId, made.SerialNumberId)
        Assert.Equal(name & " b", made.SerialNumberName)
        Assert.Equal("chipped corner", made.Description)
        ' The by-values import resolved to variant 20, the same variant that NewImport names
        ' directly.
        Assert.Equal(20, made.PurchaseProductVariantId)
        Assert.Equal("Granite slab", made.PurchaseProductName)
        Assert.Equal(30.5D, made.Quantity)
        ' The serial number points back at what made it: source type Import and source id equal to
        ' the import's id.
        Assert.Equal(SerialNumber.SerialNumberSourceType_Enum.Import, made.SerialNumberSourceType)
        Assert.Equal(byValues.SerialNumberImportId, made.SerialNumberSourceId)
        Assert.Equal(SerialNumber.RemnantType_Enum.Import, made.RemnantType)
        ' A non-remnant import gives its serial number RemnantType NotRemnant, while the remnant
        ' import above gives Import.
        Assert.Equal(SerialNumber.RemnantType_Enum.NotRemnant, found(0).SerialNumber.RemnantType)

        ' An import read before another caller changed its measurements changes only what is set on it.
        Dim stale As SerialNumberImport = connection.GetSerialNumberImport(byId.SerialNumberImportId)
        ' Two separate reads of the same import give two independent copies, one to change the
        ' measurements and one left stale.
        Dim remeasured As SerialNumberImport = connection.GetSerialNumberImport(byId.SerialNumberImportId)
        remeasured.Measurements(0).Value = 100.5D
        WithCommaDecimals(Sub() connection.UpdateSerialNumberImport(remeasured))
        stale.UnitCost = 11D
        connection.UpdateSerialNumberImport(stale)
        ' The stale copy still held 96 for the first measurement, yet after its update the value
        ' is 100.5, so only its UnitCost of 11 was written.
        Assert.Equal({100.5D, 48.5D}, connection.GetSerialNumberImport(byId.SerialNumberImportId).Measurements.Select(Function(m) m.Value))

        connection.DeleteSerialNumberImports({byId.SerialNumberImportId, byValues.SerialNumberImportId})
        Assert.Null(connection.GetSerialNumberImport(byId.SerialNumberImportId))
        Assert.Null(connection.GetSerialNumber(byValues.SerialNumber.SerialNumberId))
    End Sub

    <Fact>
    Public Sub FindsAndUpdatesSerialNumbers()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim name As String = "SN " & Guid.NewGuid().ToString("N")
        ' Three imports named with suffixes a, b and c; only their serial number ids are kept, in
        ' that order.
        Dim ids As Integer() = {"a", "b", "c"}.Select(Function(s) NewImport(connection, name & " " & s).SerialNumber.SerialNumberId).ToArray()
        Dim bay As New InventoryLocation("Bay " & name)
        ' The create fills in bay.InventoryLocationId, which the update and filters below rely on.
        connection.CreateInventoryLocation(bay)
        Dim moved As SerialNumber = connection.GetSerialNumber(ids(1))
        moved.InventoryLocationId = bay.InventoryLocationId
        moved.BatchNumber = "B7"
        moved.CustomFieldValues.SetFieldValue(42, "Lot 9")
        connection.UpdateSerialNumber(moved)

        Dim byId As List(Of SerialNumber) = WithCommaDecimals(Function() connection.GetSerialNumbers({ids(0), ids(1)}))
        Assert.Equal({name & " a", name & " b"}, byId.Select(Function(s) s.SerialNumberName))
        ' Only the moved serial number has a location name; the one left unplaced reads back
        ' Nothing.
        Assert.Equal({Nothing, bay.InventoryLocationName}, byId.Select(Function(s) s.InventoryLocationName))
        Assert.Equal("B7", byId(1).BatchNumber)
        Assert.Equal("Lot 9", byId(1).CustomFieldValues.GetFieldValue("Lot"))
        Assert.Equal({96D, 48.5D}, byId(0).Measurements.Select(Function(m) m.Value))
        ' Unit of measure 6 and quantity 32 come from the import that made the serial number; CInt
        ' turns 32D into the integer the array needs.
        Assert.Equal({6, 32}, {byId(0).UnitOfMeasureId, CInt(byId(0).Quantity)})

        Dim named As New SerialNumberFilter()
        ' The name filter with the run's unique prefix matches exactly the three serial numbers
        ' made above.
        named.AddTextFilter(SerialNumberFilter.SerialNumberTextFilterFields_Enum.Name, New TextFilter(name, False))
        Dim paging As New PagingOptions(0, 2, True)
        Assert.Equal({ids(0), ids(1)}, connection.GetSerialNumbers(named, paging).Select(Function(s) s.SerialNumberId))
        Assert.Equal(3, paging.TotalRecords)
        ' PagingOptions(2, 2) skips the first two matches and so returns just the third, ids(2).
        Assert.Equal({ids(2)}, connection.GetSerialNumbers(named, New PagingOptions(2, 2)).Select(Function(s) s.SerialNumberId))

        Dim elsewhere As New SerialNumberFilter()
        elsewhere.AddTextFilter(SerialNumberFilter.SerialNumberTextFilterFields_Enum.Name, New TextFilter(name, False))
        ' Adding this location filter leaves out the serial number placed in the bay, so only
        ' ids(0) and ids(2) remain.
        elsewhere.AddListOfValuesFilter(SerialNumberFilter.SerialNumberListOfValuesFilterFields_Enum.InventoryLocation, New ListOfValuesFilter(True, {bay.InventoryLocationId}, False))
        Assert.Equal({ids(0), ids(2)}, connection.GetSerialNumbers(elsewhere, Nothing).Select(Function(s) s.SerialNumberId))
        Dim lot As New SerialNumberFilter()
        ' The lowercase "lot 9" still finds the value stored as "Lot 9".
        lot.AddSerialNumberCustomFieldFilter(42, New TextFilter("lot 9", True))
        lot.AddTextFilter(SerialNumberFilter.SerialNumberTextFilterFields_Enum.BatchNumber, New TextFilter("B7", True))
        Assert.Equal({ids(1)}, connection.GetSerialNumbers(lot, Nothing).Select(Function(s) s.SerialNumberId).Where(Function(i) ids.Contains(i)))

        moved.InventoryLocationId = Nothing
        ' Setting the location to Nothing and updating clears it on the server instead of leaving
        ' the old bay.
        connection.UpdateSerialNumber(moved)
        Assert.Null(connection.GetSerialNumber(ids(1)).InventoryLocationId)
    End Sub

    <Fact>
    Public Sub SerialNumberRulesAndErrors()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Assert.Null(connection.GetSerialNumber(987654))
        Assert.Empty(connection.GetSerialNumbers(New Integer() {}))
        AssertNonExistent(Sub() connection.UpdateSerialNumber(New SerialNumber(987654)))
        Dim notAsked As New PagingOptions(0, 1)
        connection.GetSerialNumbers(New SerialNumberFilter(), notAsked)
        Assert.Null(notAsked.TotalRecords)
        ' A connection built from the URL alone is never connected, and the call throws exactly
        ' Exception, not APIException.
        Assert.Throws(Of Exception)(Function() New Connection(StandInProcess.Shared.Url).GetSerialNumbers(New Integer() {}))
    End Sub

    <Fact>
    Public Sub SerialNumberImportRulesAndErrors()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' No Purple value exists for product 19, so the variant can't be resolved and the create
        ' fails with NonExistentObject.
        Dim noSuchValue As New SerialNumberImport(New PurchaseProductVariant(19, {New ProductAttributeValue("Color", "Purple")}))
        AssertNonExistent(Sub() connection.CreateSerialNumberImport(noSuchValue))
        Assert.Throws(Of Exception)(Function() connection.CreateSerialNumberImport(New SerialNumberImport(5)))
        Assert.Throws(Of Exception)(Sub() connection.UpdateSerialNumberImport(New SerialNumberImport(0)))
        ' A Nothing id list gives an empty result rather than an exception.
        Assert.Empty(connection.GetSerialNumberImports(Nothing))
        ' Deleting an unknown import throws, unlike the Get calls, which return Nothing.
        AssertNonExistent(Sub() connection.DeleteSerialNumberImport(987654))
    End Sub

    <Fact>
    Public Sub CutsRemnantsFromSerialNumbers()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim name As String = "Remnant " & Guid.NewGuid().ToString("N")
        Dim parents As Integer() = {NewImport(connection, name & " a").SerialNumber.SerialNumberId, NewImport(connection, name & " b").SerialNumber.SerialNumberId}
        Dim remnants As New List(Of SerialNumberRemnant)
        ' parents(0) appears twice, so the first parent gets two remnants and the second one.
        For Each parent As Integer In {parents(0), parents(0), parents(1)}
            Dim remnant As New SerialNumberRemnant(parent, True)
            ' remnants.Count is read before the Add, giving 0, 1 and 2, so quantities 8, 9 and 10
            ' and names r0, r1 and r2.
            remnant.Quantity = 8D + remnants.Count
            remnant.UnitCost = 10D
            remnant.Measurements.AddMeasurement(New Measurement(48.5D))
            remnant.SerialNumber.SerialNumberName = name & " r" & remnants.Count
            connection.CreateSerialNumberRemnant(remnant)
            remnants.Add(remnant)
        Next
        ' Each create filled SerialNumberRemnantId on its object, in creation order.
        Dim ids As Integer() = remnants.Select(Function(r) r.SerialNumberRemnantId).ToArray()

        Dim found As List(Of SerialNumberRemnant) = WithCommaDecimals(Function() connection.GetSerialNumberRemnants({ids(0), ids(1)}))
        Assert.Equal({8D, 9D}, found.Select(Function(r) r.Quantity))
        Assert.Equal({parents(0), parents(0)}, found.Select(Function(r) r.ParentSerialNumberId))
        Assert.Equal({48.5D}, found(0).Measurements.Select(Function(m) m.Value))
        Dim made As SerialNumber = found(1).SerialNumber
        ' A remnant's serial number keeps the parent's variant 20 and uses the remnant's id as its
        ' source id.
        Assert.Equal({remnants(1).SerialNumber.SerialNumberId, 20, ids(1)}, {made.SerialNumberId, made.PurchaseProductVariantId, made.SerialNumberSourceId})
        Assert.Equal(name & " r1", made.SerialNumberName)
        Assert.Equal(SerialNumber.SerialNumberSourceType_Enum.Remnant, made.SerialNumberSourceType)
        Assert.Equal(SerialNumber.RemnantType_Enum.Remnant, made.RemnantType)
        Assert.Equal({ids(0), ids(1)}, connection.GetSerialNumberRemnantsOfParent({parents(0)}).Select(Function(r) r.SerialNumberRemnantId))
        ' With both parents the remnants come back in creation order, so the result equals ids.
        Assert.Equal(ids, connection.GetSerialNumberRemnantsOfParent(parents).Select(Function(r) r.SerialNumberRemnantId))

        Dim stale As SerialNumberRemnant = connection.GetSerialNumberRemnant(ids(0))
        found(0).Measurements(0).Value = 50D
        connection.UpdateSerialNumberRemnant(found(0))
        stale.UnitCost = 9D
        connection.UpdateSerialNumberRemnant(stale)
        ' found(0) changed 48.5 to 50 and then the stale copy updated only UnitCost to 9, so 50
        ' survives.
        Assert.Equal({50D}, connection.GetSerialNumberRemnant(ids(0)).Measurements.Select(Function(m) m.Value))

        remnants(1).Quantity = 5.5D
        remnants(1).SerialNumber.BatchNumber = "R"
        WithCommaDecimals(Sub() connection.UpdateSerialNumberRemnant(remnants(1)))
        Dim updated As SerialNumberRemnant = connection.GetSerialNumberRemnant(ids(1))
        ' Changing the remnant's quantity to 5.5 also changes its serial number's quantity to 5.5.
        Assert.Equal({5.5D, 5.5D}, {updated.Quantity, updated.SerialNumber.Quantity})
        Assert.Equal("R", updated.SerialNumber.BatchNumber)

        connection.DeleteSerialNumberRemnant(ids(2))
        connection.DeleteSerialNumberRemnants({ids(0), ids(1)})
        Assert.Empty(connection.GetSerialNumberRemnantsOfParent(parents))
        ' Deleting the remnants removes the serial numbers they made as well.
        Assert.Null(connection.GetSerialNumber(made.SerialNumberId))
    End Sub

    <Fact>
    Public Sub RemnantRulesAndErrors()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' An unknown parent id makes the create fail with NonExistentObject.
        AssertNonExistent(Sub() connection.CreateSerialNumberRemnant(New SerialNumberRemnant(987654, True)))
        Assert.Empty(connection.GetSerialNumberRemnantsOfParent({987654}))
        Assert.Throws(Of Exception)(Function() connection.CreateSerialNumberRemnant(New SerialNumberRemnant(5, False)))
        Assert.Throws(Of Exception)(Sub() connection.UpdateSerialNumberRemnant(New SerialNumberRemnant(5, True)))
        Assert.Null(connection.GetSerialNumberRemnant(987654))
        Assert.Empty(connection.GetSerialNumberRemnants(New Integer() {}))
    End Sub

    <Fact>
    Public Sub AdjustsSerialNumberInventory()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim name As String = "Adjusted " & Guid.NewGuid().ToString("N")
        Dim slab As Integer = NewImport(connection, name).SerialNumber.SerialNumberId
        Dim adjustments As New List(Of SerialNumberInventoryAdjustment)
        ' Three adjustments of -2.5, 1 and 3 on the same serial number, all with the same date.
        For Each quantity As Decimal In {-2.5D, 1D, 3D}
            Dim adjustment As New SerialNumberInventoryAdjustment(slab, True)
            adjustment.Quantity = quantity
            adjustment.AdjustmentDate = New Date(2026, 4, 1)
            adjustments.Add(adjustment)
        Next
        adjustments(0).Description = "broken"
        adjustments(1).SerialNumber.Description = "recounted"
        ' Each create returns the new id; ToArray runs the creates in list order.
        Dim ids As Integer() = adjustments.Select(Function(a) connection.CreateSerialNumberInventoryAdjustment(a)).ToArray()

        Dim found As List(Of SerialNumberInventoryAdjustment) = WithCommaDecimals(Function() connection.GetSerialNumberInventoryAdjustments({ids(0), ids(1)}))
        Assert.Equal({-2.5D, 1D}, found.Select(Function(a) a.Quantity))
        ' An adjustment description left unset reads back as an empty string, not Nothing.
        Assert.Equal({"broken", ""}, found.Select(Function(a) a.Description))
        Assert.Equal({New Date(2026, 4, 1)}, found.Select(Function(a) a.AdjustmentDate).Distinct())
        Assert.Equal({slab, slab}, found.Select(Function(a) a.SerialNumber.SerialNumberId))
        Assert.Equal({name, "recounted"}, {found(0).SerialNumber.SerialNumberName, found(0).SerialNumber.Description})

        adjustments(0).Quantity = -3.5D
        WithCommaDecimals(Sub() connection.UpdateSerialNumberInventoryAdjustment(adjustments(0)))
        Dim updated As SerialNumberInventoryAdjustment = connection.GetSerialNumberInventoryAdjustment(ids(0))
        ' Changing -2.5 to -3.5 and updating is stored, and the adjustment still points at the
        ' same serial number.
        Assert.Equal({-3.5D}, {updated.Quantity})
        Assert.Equal(slab, updated.SerialNumber.SerialNumberId)

        connection.DeleteSerialNumberInventoryAdjustment(ids(2))
        connection.DeleteSerialNumberInventoryAdjustments({ids(0), ids(1)})
        ' After all three are deleted, reading their ids gives an empty list.
        Assert.Empty(connection.GetSerialNumberInventoryAdjustments(ids))
    End Sub

    <Fact>
    Public Sub AdjustsVariantInventory()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' Three variants: id 304, product 19 named by White and "2 cm" values, and id 20.
        Dim adjustments As New List(Of PurchaseProductVariantInventoryAdjustment) From {
            New PurchaseProductVariantInventoryAdjustment(New PurchaseProductVariant(304)),
            New PurchaseProductVariantInventoryAdjustment(New PurchaseProductVariant(19, {New ProductAttributeValue("Color", "White"), New ProductAttributeValue(15, "2 cm")})),
            New PurchaseProductVariantInventoryAdjustment(New PurchaseProductVariant(20))}
        For Each adjustment As PurchaseProductVariantInventoryAdjustment In adjustments
            ' IndexOf gives 0, 1 and 2, so the quantities are 5.5, 4.5 and 3.5.
            adjustment.Quantity = 5.5D - adjustments.IndexOf(adjustment)
        Next
        adjustments(0).Description = "found in the back"
        adjustments(0).AdjustmentDate = New Date(2026, 4, 2)
        Dim ids As Integer() = adjustments.Select(Function(a) connection.CreatePurchaseProductVariantInventoryAdjustment(a)).ToArray()

        Dim found As List(Of PurchaseProductVariantInventoryAdjustment) = WithCommaDecimals(Function() connection.GetPurchaseProductVariantInventoryAdjustments({ids(0), ids(1)}))
        Assert.Equal({5.5D, 4.5D}, found.Select(Function(a) a.Quantity))
        Assert.Equal({"found in the back", ""}, found.Select(Function(a) a.Description))
        Assert.Equal({New Date(2026, 4, 2), Date.Today}, found.Select(Function(a) a.AdjustmentDate))
        ' The value-named variant resolved to variant 21, and its product name and attribute
        ' values come back with it.
        Assert.Equal({304, 21}, found.Select(Function(a) a.PurchaseProductVariant.ProductVariantId))
        Assert.Equal("Granite slab", found(1).PurchaseProductVariant.ProductName)
        Assert.Equal({"White", "2 cm"}, found(1).PurchaseProductVariant.ProductAttributeValues.Select(Function(v) v.Value))
        Assert.Equal("Thickness", found(1).PurchaseProductVariant.ProductAttributeValues(1).ProductAttributeTypeName)

        adjustments(1).Quantity = -1.5D
        adjustments(1).Description = "dropped"
        WithCommaDecimals(Sub() connection.UpdatePurchaseProductVariantInventoryAdjustment(adjustments(1)))
        Dim updated As PurchaseProductVariantInventoryAdjustment = connection.GetPurchaseProductVariantInventoryAdjustment(ids(1))
        Assert.Equal({-1.5D}, {updated.Quantity})
        Assert.Equal({"dropped"}, {updated.Description})
        ' The update changes quantity and description but keeps variant 21.
        Assert.Equal(21, updated.PurchaseProductVariant.ProductVariantId)

        connection.DeletePurchaseProductVariantInventoryAdjustment(ids(2))
        connection.DeletePurchaseProductVariantInventoryAdjustments({ids(0), ids(1)})
        Assert.Empty(connection.GetPurchaseProductVariantInventoryAdjustments(ids))
    End Sub

    <Fact>
    Public Sub AdjustmentRulesAndErrors()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        AssertNonExistent(Sub() connection.CreateSerialNumberInventoryAdjustment(New SerialNumberInventoryAdjustment(987654, True)))
        ' Product 19 has no variant with attribute values 17 and 16, so the create fails with
        ' NonExistentObject.
        AssertNonExistent(Sub() connection.CreatePurchaseProductVariantInventoryAdjustment(New PurchaseProductVariantInventoryAdjustment(New PurchaseProductVariant(19, {New ProductAttributeValue(17), New ProductAttributeValue(16)}))))
        Assert.Throws(Of Exception)(Function() connection.CreateSerialNumberInventoryAdjustment(New SerialNumberInventoryAdjustment(5, False)))
        Assert.Throws(Of Exception)(Sub() connection.UpdateSerialNumberInventoryAdjustment(New SerialNumberInventoryAdjustment(5, True)))
        Assert.Throws(Of Exception)(Function() connection.CreatePurchaseProductVariantInventoryAdjustment(New PurchaseProductVariantInventoryAdjustment(5)))
        ' Updating an adjustment that was never created throws exactly Exception rather than
        ' NonExistentObject.
        Assert.Throws(Of Exception)(Sub() connection.UpdatePurchaseProductVariantInventoryAdjustment(New PurchaseProductVariantInventoryAdjustment(New PurchaseProductVariant(20))))
        Assert.Null(connection.GetSerialNumberInventoryAdjustment(987654))
        ' A Nothing id list gives an empty list.
        Assert.Empty(connection.GetPurchaseProductVariantInventoryAdjustments(Nothing))
    End Sub

End Class
