''' <summary>
''' Serial numbers and what makes or adjusts them: imports, remnants and inventory adjustments.
''' </summary>
Public Class SerialNumberTests

    ''' <summary>
    ''' Imports a serial number of the seed's black granite slab (variant 20), named by id or by
    ''' values as the caller chooses.
    ''' </summary>
    Friend Shared Function NewImport(ByVal connection_ As Connection, ByVal name_ As String, Optional ByVal byValues_ As Boolean = False) As SerialNumberImport
        Dim slab As PurchaseProductVariant = If(byValues_, New PurchaseProductVariant(19, {New ProductAttributeValue("Color", "Black"), New ProductAttributeValue(18)}), New PurchaseProductVariant(20))
        Dim result As New SerialNumberImport(slab)
        result.SerialNumber.SerialNumberName = name_
        result.Quantity = 32D
        result.UnitCost = 12.5D
        result.CreationDate = New Date(2026, 3, 2)
        result.Measurements.AddMeasurement(New Measurement(96D))
        result.Measurements.AddMeasurement(New Measurement(48D))
        connection_.CreateSerialNumberImport(result)
        Return result
    End Function

    <Fact>
    Public Sub ImportsMakeSerialNumbers()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim name As String = "SN " & Guid.NewGuid().ToString("N")
        Dim byId As SerialNumberImport = NewImport(connection, name & " a")
        Dim byValues As SerialNumberImport = NewImport(connection, name & " b", True)
        byValues.IsRemnant = True
        byValues.Quantity = 30D
        byValues.SerialNumber.Description = "chipped corner"
        connection.UpdateSerialNumberImport(byValues)

        Dim found As List(Of SerialNumberImport) = connection.GetSerialNumberImports({byId.SerialNumberImportId, byValues.SerialNumberImportId})
        Assert.Equal({byId.SerialNumberImportId, byValues.SerialNumberImportId}, found.Select(Function(i) i.SerialNumberImportId))
        Assert.Equal({32D, 30D}, found.Select(Function(i) i.Quantity))
        Assert.Equal({False, True}, found.Select(Function(i) i.IsRemnant))
        Assert.Equal(12.5D, found(0).UnitCost)
        Assert.Equal(New Date(2026, 3, 2), found(0).CreationDate)
        Assert.Equal({96D, 48D}, found(0).Measurements.Select(Function(m) m.Value))
        Dim made As SerialNumber = found(1).SerialNumber
        Assert.Equal(byValues.SerialNumber.SerialNumberId, made.SerialNumberId)
        Assert.Equal(name & " b", made.SerialNumberName)
        Assert.Equal("chipped corner", made.Description)
        Assert.Equal(20, made.PurchaseProductVariantId)
        Assert.Equal("Granite slab", made.PurchaseProductName)
        Assert.Equal(30D, made.Quantity)
        Assert.Equal(SerialNumber.SerialNumberSourceType_Enum.Import, made.SerialNumberSourceType)
        Assert.Equal(byValues.SerialNumberImportId, made.SerialNumberSourceId)
        Assert.Equal(SerialNumber.RemnantType_Enum.Import, made.RemnantType)
        Assert.Equal(SerialNumber.RemnantType_Enum.NotRemnant, found(0).SerialNumber.RemnantType)

        connection.DeleteSerialNumberImports({byId.SerialNumberImportId, byValues.SerialNumberImportId})
        Assert.Null(connection.GetSerialNumberImport(byId.SerialNumberImportId))
        Assert.Null(connection.GetSerialNumber(byValues.SerialNumber.SerialNumberId))
    End Sub

End Class
