''' <summary>
''' Products, variants, families, lines, attributes and units of measure: reference data that the
''' library only reads (the stand-in's seed).
''' </summary>
Public Class ProductTests

    <Fact>
    Public Sub ReadsPurchaseAndSellProducts()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' The products come back in the order 19, 303, so index 0 is the slab used below.
        Dim purchase As List(Of PurchaseProduct) = connection.GetPurchaseProducts({19, 303})
        Assert.Equal({"Granite slab", "Maple door"}, purchase.Select(Function(p) p.ProductName))
        Dim slab As PurchaseProduct = purchase(0)
        ' Four values are packed into one Integer array so that a single assertion compares them
        ' all. The slab has two variants, 20 and 21, as the variant tests read.
        Assert.Equal({13, 12, 6, 2}, {slab.ProductLineId, slab.ProductFamilyId, slab.UnitOfMeasureId, slab.VariantCount})
        Assert.Equal({"Granite", "Countertops", "Square feet"}, {slab.ProductLineName, slab.ProductFamilyName, slab.UnitOfMeasureName})
        ' All four flags are true for the slab. The maple door differs at least in IsSerializable.
        Assert.Equal({True, True, True, True}, {slab.IsInventoried, slab.IsSerializable, slab.IsTaxable, slab.PrintBarcode})
        ' Attribute types keep the order Color, Thickness. Only Color is checked for IsCustomSort.
        Assert.Equal({"Color", "Thickness"}, slab.ProductAttributeTypes.Select(Function(t) t.ProductAttributeTypeName))
        Assert.True(slab.ProductAttributeTypes(0).IsCustomSort)
        Assert.Equal("Slab thickness", slab.ProductAttributeTypes(1).Description)
        Assert.False(purchase(1).IsSerializable)
        Assert.Equal("Maple door", connection.GetPurchaseProduct(303).ProductName)
        ' Superset is used because the full list, fetched with no ids, may hold more seed products
        ' than the two checked here.
        Assert.Superset(New HashSet(Of Integer)({19, 303}), New HashSet(Of Integer)(connection.GetPurchaseProducts().Select(Function(p) p.ProductId)))

        Dim sell As List(Of SellProduct) = connection.GetSellProducts({22, 305})
        Assert.Equal({"Granite countertop", "Maple cabinet"}, sell.Select(Function(p) p.ProductName))
        ' Product 305 is inactive but is still returned when asked for by id.
        Assert.Equal({False, True}, sell.Select(Function(p) p.IsInactive))
        Assert.Equal("Cabinets", sell(1).ProductFamilyName)
        Assert.Equal("Granite countertop", connection.GetSellProduct(22).ProductName)
        ' The full sell list must contain at least 22 and 305, whatever else the seed holds.
        Assert.Superset(New HashSet(Of Integer)({22, 305}), New HashSet(Of Integer)(connection.GetSellProducts().Select(Function(p) p.ProductId)))
    End Sub

    <Fact>
    Public Sub ReadsVariantsByIdAndByValues()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' A variant's name joins the product name with its attribute values, for example "Granite
        ' slab, Black, 2 cm".
        Dim byId As List(Of PurchaseProductVariant) = connection.GetPurchaseProductVariants({20, 304})
        Assert.Equal({"Granite slab, Black, 2 cm", "Maple door, White"}, byId.Select(Function(v) v.ProductVariantName))
        Assert.Equal({19, 303}, byId.Select(Function(v) v.ProductId))
        Assert.Equal("Granite slab", byId(0).ProductName)
        Dim black As ProductAttributeValue = byId(0).ProductAttributeValues(0)
        ' Value 16 is "Black" of type 14, "Color", and it has SeqNum 1.
        Assert.Equal({16, 14, 1}, {black.ProductAttributeValueId, black.ProductAttributeTypeId, black.SeqNum.Value})
        Assert.Equal({"Black", "Absolute black", "Color"}, {black.Value, black.Description, black.ProductAttributeTypeName})
        Assert.Equal("Thickness", byId(0).ProductAttributeValues(1).ProductAttributeTypeName)
        ' Fetching a single variant by id returns the same shape as the list call.
        Assert.Equal("Granite slab, White, 2 cm", connection.GetPurchaseProductVariant(21).ProductVariantName)

        ' By id and by values (type by id, by name, or the value by id) in one call.
        Dim mixed As List(Of PurchaseProductVariant) = connection.GetPurchaseProductVariants({
            New PurchaseProductVariant(19, {New ProductAttributeValue(14, "White"), New ProductAttributeValue("Thickness", "2 cm")}),
            New PurchaseProductVariant(303, {New ProductAttributeValue(17)}),
            New PurchaseProductVariant(20)})
        ' The spec for product 19 (White by type id, "2 cm" by type name) resolves to 21, and
        ' value 17 on product 303 resolves to 304. The expected order puts the variant asked for
        ' by id first, then those matched by values.
        Assert.Equal({20, 21, 304}, mixed.Select(Function(v) v.ProductVariantId))

        Assert.Equal({"Granite countertop, Black", "Maple cabinet, White"}, connection.GetSellProductVariants({23, 306}).Select(Function(v) v.ProductVariantName))
        Assert.Equal(22, connection.GetSellProductVariant(23).ProductId)
        Dim sellByValues As List(Of SellProductVariant) = connection.GetSellProductVariants({
            New SellProductVariant(305, {New ProductAttributeValue("Color", "White")}),
            New SellProductVariant(22, {New ProductAttributeValue(16)})})
        ' When all specs are by values, the variants come back in request order: 306 and then 23.
        Assert.Equal({306, 23}, sellByValues.Select(Function(v) v.ProductVariantId))
        ' Matching by type name still fills ProductAttributeTypeName on the returned value.
        Assert.Equal("Color", sellByValues(0).ProductAttributeValues(0).ProductAttributeTypeName)
    End Sub

    <Fact>
    Public Sub VariantLookupsSkipWhatNamesNoVariant()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' An unknown variant id gives Nothing.
        Assert.Null(connection.GetPurchaseProductVariant(987654))
        ' Values that name no variant, whether an unknown value ("Purple") or a type the product
        ' lacks ("Finish"), give an empty list and not an error.
        Assert.Empty(connection.GetPurchaseProductVariants({New PurchaseProductVariant(19, {New ProductAttributeValue("Color", "Purple")})}))
        Assert.Empty(connection.GetSellProductVariants({New SellProductVariant(22, {New ProductAttributeValue("Finish", "Black")})}))
        Assert.Empty(connection.GetPurchaseProductVariants(New Integer() {}))
        ' A variant found by id and by values comes back once.
        Assert.Equal({20}, connection.GetPurchaseProductVariants({New PurchaseProductVariant(20), New PurchaseProductVariant(19, {New ProductAttributeValue(16), New ProductAttributeValue(18)})}).Select(Function(v) v.ProductVariantId))
        ' Product id 0 with no values names neither an id nor values. This is an error with
        ' GeneralException, not an empty result.
        Dim neither As APIException = Assert.Throws(Of APIException)(Function() connection.GetSellProductVariants({New SellProductVariant(0, New ProductAttributeValue() {})}))
        Assert.Equal(APIException.APIErrorCodes_Enum.GeneralException, neither.APIErrorCode)
    End Sub

    <Fact>
    Public Sub ReadsFamiliesLinesAttributesAndUnits()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim families As List(Of ProductFamily) = connection.GetProductFamilies()
        ' Single fails if family 12 is missing or appears more than once in the list.
        Assert.Equal("Countertops", families.Single(Function(f) f.ProductFamilyId = 12).ProductFamilyName)
        Assert.Equal("Cabinets", connection.GetProductFamily(300).ProductFamilyName)

        ' With a family id, only that family's lines come back, in id order: 13 Granite and 302
        ' Quartz.
        Dim granite As List(Of ProductLine) = connection.GetProductLines(12)
        Assert.Equal({13, 302}, granite.Select(Function(l) l.ProductLineId))
        Assert.Equal({"Granite", "Quartz"}, granite.Select(Function(l) l.ProductLineName))
        Assert.Equal("Countertops", granite(1).ProductFamilyName)
        ' The unfiltered list must hold lines from both families, 12 and 300.
        Assert.Superset(New HashSet(Of Integer)({13, 301, 302}), New HashSet(Of Integer)(connection.GetProductLines().Select(Function(l) l.ProductLineId)))
        Dim maple As ProductLine = connection.GetProductLine(301)
        Assert.Equal({300}, {maple.ProductFamilyId})
        Assert.Equal("Cabinets", maple.ProductFamilyName)

        Dim types As List(Of ProductAttributeType) = connection.GetProductAttributeTypes()
        ' Where keeps the list order, so Color (14) must come before Thickness (15) in the full
        ' list.
        Assert.Equal({"Color", "Thickness"}, types.Where(Function(t) t.ProductAttributeTypeId = 14 OrElse t.ProductAttributeTypeId = 15).Select(Function(t) t.ProductAttributeTypeName))
        Assert.Equal("Stone color", types.Single(Function(t) t.ProductAttributeTypeId = 14).Description)
        Dim colors As List(Of ProductAttributeValue) = connection.GetProductAttributeValues(14)
        Assert.Equal({"Black", "White"}, colors.Select(Function(v) v.Value))
        Assert.Equal({"Absolute black", "Snow white"}, colors.Select(Function(v) v.Description))
        ' SeqNum is nullable, so Value is read. The second colour is 2.
        Assert.Equal({2}, {colors(1).SeqNum.Value})
        Assert.Equal({"Color", "Color"}, colors.Select(Function(v) v.ProductAttributeTypeName))
        Assert.Equal({14, 14}, colors.Select(Function(v) v.ProductAttributeTypeId))

        Dim units As List(Of UnitOfMeasure) = connection.GetUnitOfMeasures()
        Assert.Equal({"Each", "Square feet"}, units.Where(Function(u) u.UnitOfMeasureId = 5 OrElse u.UnitOfMeasureId = 6).Select(Function(u) u.UnitOfMeasureName))
        Dim squareFeet As UnitOfMeasure = connection.GetUnitOfMeasure(6)
        ' The four Decimal properties of the square-feet unit are compared in one array: quantity
        ' 2, divisor 144, multiplier 1, SeqNum 2.
        Assert.Equal({2D, 144D, 1D, 2D}, {squareFeet.MeasurementQuantity, squareFeet.Divisor, squareFeet.Multiplier, squareFeet.SeqNum})
        Assert.Equal("in", squareFeet.MeasurementLabel)
        ' Unit 48 is read under a comma-decimal culture. A parse that followed the current culture
        ' could read "1550.0031" as 15500031, so this checks that the divisor does not depend on
        ' the caller's culture.
        Assert.Equal(1550.0031D, WithCommaDecimals(Function() connection.GetUnitOfMeasure(48)).Divisor)
    End Sub

    <Fact>
    Public Sub UnknownIdsGiveNothingAndDisconnectedCallsFail()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' Single-item reads of unknown ids return Nothing, and list reads return empty lists.
        Assert.Null(connection.GetPurchaseProduct(987654))
        Assert.Null(connection.GetSellProduct(987654))
        Assert.Empty(connection.GetPurchaseProducts(New Integer() {}))
        Assert.Null(connection.GetProductFamily(987654))
        Assert.Null(connection.GetProductLine(987654))
        Assert.Empty(connection.GetProductLines(987654))
        Assert.Empty(connection.GetProductAttributeValues(987654))
        Assert.Null(connection.GetUnitOfMeasure(987654))

        ' Assert.ThrowsAny accepts any exception type, unlike the exact Assert.Throws(Of
        ' Exception) used elsewhere.
        Dim disconnected As New Connection(StandInProcess.Shared.Url, StandInProcess.UserName, StandInProcess.Password)
        Assert.ThrowsAny(Of Exception)(Function() disconnected.GetPurchaseProducts())
        Assert.ThrowsAny(Of Exception)(Function() disconnected.GetProductAttributeTypes())
        Assert.ThrowsAny(Of Exception)(Function() disconnected.GetUnitOfMeasures())
    End Sub

End Class
