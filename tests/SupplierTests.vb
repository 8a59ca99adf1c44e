''' <summary>
''' Suppliers with address and custom fields, and the cost lists and ship-to locations of the
''' seed.
''' </summary>
Public Class SupplierTests

    ''' <summary>
    ''' Custom field 43 is the one that reads back with the type name "Rating".
    ''' </summary>
    Private Const RatingFieldId As Integer = 43

    ''' <summary>
    ''' Builds an unsaved supplier with notes, tax rate, partial address and rating, so tests can
    ''' compare every one of these after a round trip.
    ''' </summary>
    Private Shared Function NewSupplier(ByVal name_ As String, ByVal rating_ As String) As Supplier
        Dim supplier As New Supplier(name_)
        supplier.Notes = "Pays in 30 days"
        supplier.TaxRate = 7.5D
        supplier.Address = New Address() With {.City = "Golden", .Phone = "555-0100"}
        supplier.CustomFieldValues.SetFieldValue(RatingFieldId, rating_)
        Return supplier
    End Function

    <Fact>
    Public Sub CreatesReadsUpdatesAndDeletesSuppliers()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim tag As String = Guid.NewGuid().ToString("N")
        Dim first As Supplier = NewSupplier("Quarry " & tag, "4")
        Dim second As Supplier = NewSupplier("Mill " & tag, "2")
        Dim firstId As Integer = connection.CreateSupplier(first)
        connection.CreateSupplier(second)
        Assert.Equal(firstId, first.SupplierId)

        Dim mine As List(Of Supplier) = connection.GetSuppliers().FindAll(Function(s) s.SupplierName.EndsWith(tag))
        Assert.Equal({"Quarry " & tag, "Mill " & tag}, mine.Select(Function(s) s.SupplierName))
        Dim read As Supplier = connection.GetSupplier(firstId)
        Assert.Equal("Pays in 30 days", read.Notes)
        Assert.Equal(7.5D, read.TaxRate)
        Assert.Equal("Golden", read.Address.City)
        Assert.Equal("555-0100", read.Address.Phone)
        Assert.Equal("4", read.CustomFieldValues.GetFieldValue(RatingFieldId))
        Assert.Equal("Rating", read.CustomFieldValues.Item(RatingFieldId).CustomFieldTypeName)
        Assert.False(read.IsInactive)

        read.SupplierName = "Quarry two " & tag
        read.Address.City = "Lakewood"
        read.CustomFieldValues.SetFieldValue(RatingFieldId, "5")
        read.IsInactive = True
        connection.UpdateSupplier(read)
        Dim updated As Supplier = connection.GetSupplier(firstId)
        Assert.Equal("Quarry two " & tag, updated.SupplierName)
        Assert.Equal("Lakewood", updated.Address.City)
        Assert.Equal("555-0100", updated.Address.Phone)
        Assert.Equal("5", updated.CustomFieldValues.GetFieldValue(RatingFieldId))
        Assert.True(updated.IsInactive)

        connection.DeleteSupplier(firstId)
        Assert.Null(connection.GetSupplier(firstId))
        ' Deleting one supplier leaves the other in place.
        Assert.NotNull(connection.GetSupplier(second.SupplierId))
    End Sub

    <Fact>
    Public Sub EmptiedFieldsAreClearedAndOnlyChangedFieldsAreSent()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim supplier As Supplier = NewSupplier("Empty " & Guid.NewGuid().ToString("N"), "3")
        Dim id As Integer = connection.CreateSupplier(supplier)

        Dim read As Supplier = connection.GetSupplier(id)
        read.Notes = ""
        read.TaxRate = Nothing
        ' An empty string and Nothing are sent as clears, not skipped: Notes reads back empty and
        ' TaxRate Nothing, while the name and rating stay.
        connection.UpdateSupplier(read)
        Dim cleared As Supplier = connection.GetSupplier(id)
        Assert.True(String.IsNullOrEmpty(cleared.Notes))
        Assert.Null(cleared.TaxRate)
        Assert.Equal(supplier.SupplierName, cleared.SupplierName)
        Assert.Equal("3", cleared.CustomFieldValues.GetFieldValue(RatingFieldId))

        Dim byIdOnly As New Supplier(id)
        byIdOnly.Notes = "Only notes"
        connection.UpdateSupplier(byIdOnly)
        Dim partly As Supplier = connection.GetSupplier(id)
        Assert.Equal("Only notes", partly.Notes)
        Assert.Equal(supplier.SupplierName, partly.SupplierName)
        Assert.Equal("Golden", partly.Address.City)
    End Sub

    <Fact>
    Public Sub UnknownSuppliersAndCallsBeforeConnect()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Assert.Null(connection.GetSupplier(987654))
        ' Delete and Update of an unknown id throw NonExistentObject, while GetSupplier returns
        ' Nothing.
        Dim missing As APIException = Assert.Throws(Of APIException)(Sub() connection.DeleteSupplier(987654))
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, missing.APIErrorCode)
        Dim byId As New Supplier(987654)
        byId.Notes = "x"
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.UpdateSupplier(byId)).APIErrorCode)

        Dim unconnected As New Connection(StandInProcess.Shared.Url, StandInProcess.UserName, StandInProcess.Password)
        Dim supplier As New Supplier("Never stored")
        ' An unconnected connection throws "Not Connected!" before anything is stored, so the
        ' supplier's id stays 0.
        Assert.Equal("Not Connected!", Assert.Throws(Of Exception)(Function() unconnected.CreateSupplier(supplier)).Message)
        Assert.Equal(0, supplier.SupplierId)
        Assert.Throws(Of Exception)(Function() unconnected.GetSuppliers())
        Assert.Throws(Of Exception)(Function() unconnected.GetSupplier(9))
    End Sub

    <Fact>
    Public Sub ReadsCostListsAndShipToLocations()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim costLists As List(Of CostList) = connection.GetCostLists()
        ' Supplier 9 has exactly these two cost lists, in this order.
        Assert.Equal({"Standard costs", "Volume costs"}, costLists.FindAll(Function(c) c.SupplierId = 9).Select(Function(c) c.CostListName))
        Dim volume As CostList = connection.GetCostList(400)
        Assert.Equal("Volume costs", volume.CostListName)
        Assert.Equal(9, volume.SupplierId)
        Assert.Equal("Stone Supply", volume.SupplierName)

        Dim locations As List(Of ShipToLocation) = connection.GetShipToLocations()
        ' The active shop 11 and the inactive yard 401 are both listed.
        Assert.Equal({"Main shop", "Old yard"}, locations.FindAll(Function(l) l.ShipToLocationId = 11 OrElse l.ShipToLocationId = 401).Select(Function(l) l.ShipToLocationName))
        Dim yard As ShipToLocation = connection.GetShipToLocation(401)
        Assert.True(yard.IsInactive)
        Assert.Equal(2, yard.SeqNum)
        Assert.Equal("9 Yard Lane", yard.Address.AddressLine1)
        Assert.Equal("80301", yard.Address.Zip)
        Dim shop As ShipToLocation = connection.GetShipToLocation(11)
        Assert.False(shop.IsInactive)
        Assert.Equal(1, shop.SeqNum)
    End Sub

    <Fact>
    Public Sub CostListAndShipToLocationRules()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' Id 0 is refused with this exact message, while an unknown id such as 987654 just gives
        ' Nothing.
        Assert.Equal("Invalid argument.  costListId_ can not be '0'.", Assert.Throws(Of Exception)(Function() connection.GetCostList(0)).Message)
        Assert.Null(connection.GetCostList(987654))
        Assert.Null(connection.GetShipToLocation(987654))

        ' Like the supplier calls, cost list and ship-to location reads need a connected
        ' connection.
        Dim unconnected As New Connection(StandInProcess.Shared.Url, StandInProcess.UserName, StandInProcess.Password)
        Assert.Throws(Of Exception)(Function() unconnected.GetCostLists())
        Assert.Throws(Of Exception)(Function() unconnected.GetShipToLocations())
    End Sub

End Class
