' Stand-in of the job-tracking server: a small replacement for the real server, for running the
' library's example and tests on this machine. It is not the real server.
Imports System.Globalization

''' <summary>
''' Products, variants, attributes, inventory counts and their details, serial numbers and what
''' makes or adjusts them: imports, remnants and inventory adjustments.
''' </summary>
Partial Public Class StandIn

#Region "Products and attributes"

    Private Sub Render_purchaseProductVariant(ByVal copy_ As XmlElement)
        FillAttributeTypes(copy_)
    End Sub

    Private Sub Render_sellProductVariant(ByVal copy_ As XmlElement)
        FillAttributeTypes(copy_)
    End Sub

    ''' <summary>
    ''' The attribute type inside each attribute value of a variant gets its name too (the generic
    ''' fill goes one level deep).
    ''' </summary>
    Private Sub FillAttributeTypes(ByVal copy_ As XmlElement)
        For Each reference As XmlElement In copy_.SelectNodes("productAttributeValue/productAttributeType")
            FillReference(reference, "productAttributeType")
        Next
    End Sub

    Private Sub Cmd_purchaseProductVariantByValuesQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        QueryVariantsByValues("purchase", command_, reply_)
    End Sub

    Private Sub Cmd_sellProductVariantByValuesQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        QueryVariantsByValues("sell", command_, reply_)
    End Sub

    ''' <summary>
    ''' Each &lt;xProductVariant&gt;&lt;xProduct id/&gt;values&lt;/xProductVariant&gt; of the filter
    ''' answers the variant that holds those values; one that names no variant answers nothing.
    ''' </summary>
    Private Sub QueryVariantsByValues(ByVal prefix_ As String, ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each wanted As XmlElement In Children(Child(command_, "filter"), prefix_ & "ProductVariant")
            Dim found As XmlElement = VariantByValues(prefix_, TextOf(wanted, prefix_ & "Product/@id"), wanted)
            If found IsNot Nothing Then reply_.AppendChild(Render(prefix_ & "ProductVariant", found, reply_.OwnerDocument))
        Next
    End Sub

    ''' <summary>
    ''' Values nested in their type: productAttributeType (with productAttributeTypeName) holding
    ''' its productAttributeValue elements, for the types the filter names.
    ''' </summary>
    Private Sub Cmd_productAttributeValueQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each attributeType As XmlElement In Items("productAttributeType").FindAll(Function(t) Matches("productAttributeType", t, Child(command_, "filter")))
            Dim typeId As String = attributeType.GetAttribute("id")
            Dim nested As XmlElement = AppendElement(reply_, "productAttributeType")
            nested.SetAttribute("id", typeId)
            AppendText(nested, "productAttributeTypeName", TextOf(attributeType, "name"))
            For Each value As XmlElement In Items("productAttributeValue").FindAll(Function(v) Refers(v, "productAttributeType", typeId))
                nested.AppendChild(Render("productAttributeValue", value, reply_.OwnerDocument))
            Next
        Next
    End Sub

#End Region

#Region "Inventory counts"

    ''' <summary>
    ''' A count stored with frozen="1" gets the time and user of its freezing; unfrozen, it loses
    ''' them.
    ''' </summary>
    Private Sub OnStore_inventoryCount(ByVal stored_ As XmlElement)
        If stored_.GetAttribute("frozen") <> "1" Then
            For Each old As XmlElement In stored_.SelectNodes("frozenTimestamp|frozenBy").Cast(Of XmlElement)().ToList()
                stored_.RemoveChild(old)
            Next
        ElseIf Child(stored_, "frozenTimestamp") Is Nothing Then
            AppendText(stored_, "frozenTimestamp", DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture))
            AppendText(stored_, "frozenBy", m_userName)
        End If
    End Sub

    ''' <summary>
    ''' A new count detail of a stored count gets a GUID id, the time and user of its counting, and
    ''' its variant and product; a serial number given by id or by name gives the variant.
    ''' </summary>
    Private Sub OnStore_inventoryCountDetail(ByVal stored_ As XmlElement)
        FindOrFail("inventoryCount", TextOf(stored_, "inventoryCount/@id"))
        Dim written As XmlElement = Child(stored_, "serialNumber")
        If written IsNot Nothing Then
            Dim name As String = TextOf(written, "name")
            Dim serialNumber As XmlElement = If(written.HasAttribute("id"), FindOrFail("serialNumber", written.GetAttribute("id")), Items("serialNumber").Find(Function(s) TextOf(s, "name") = name))
            If serialNumber Is Nothing Then Throw New StandInException(ErrorCode_Enum.NonExistentObject, "No serial number named " & name & ".")
            stored_.RemoveChild(written)
            AppendElement(stored_, "serialNumber").SetAttribute("id", serialNumber.GetAttribute("id"))
            AppendElement(stored_, "purchaseProductVariant").SetAttribute("id", TextOf(serialNumber, "purchaseProductVariant/@id"))
        End If
        Dim counted As XmlElement = FindOrFail("purchaseProductVariant", TextOf(stored_, "purchaseProductVariant/@id"))
        AppendElement(stored_, "purchaseProduct").SetAttribute("id", TextOf(counted, "purchaseProduct/@id"))
        AppendText(stored_, "countTimestamp", DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture))
        AppendText(stored_, "countedBy", m_userName)
        stored_.SetAttribute("id", Guid.NewGuid().ToString("D").ToUpperInvariant())
    End Sub

#End Region

#Region "Serial numbers: imports, remnants, adjustments"

    Private Sub Cmd_serialNumberImportCreate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        CreateWithSerialNumbers("serialNumberImport", command_, reply_)
    End Sub

    Private Sub Cmd_serialNumberRemnantCreate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        CreateWithSerialNumbers("serialNumberRemnant", command_, reply_)
    End Sub

    ''' <summary>
    ''' Stores each body as the generic create does, and answers its id with the serial number it
    ''' made.
    ''' </summary>
    Private Sub CreateWithSerialNumbers(ByVal noun_ As String, ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each body As XmlElement In Children(command_, noun_)
            Dim stored As XmlElement = StoreNew(noun_, body)
            Dim answer As XmlElement = AppendElement(reply_, noun_)
            answer.SetAttribute("id", stored.GetAttribute("id"))
            AppendElement(answer, "serialNumber").SetAttribute("id", stored.GetAttribute("serialNumberId"))
        Next
    End Sub

    ''' <summary>
    ''' An import makes a serial number of the variant it names.
    ''' </summary>
    Private Sub OnStore_serialNumberImport(ByVal stored_ As XmlElement)
        KeepSerialNumber(stored_, "Import", Function() ResolveVariant(stored_))
    End Sub

    ''' <summary>
    ''' A remnant makes a serial number of its parent serial number's variant.
    ''' </summary>
    Private Sub OnStore_serialNumberRemnant(ByVal stored_ As XmlElement)
        KeepSerialNumber(stored_, "Remnant", Function() FindOrFail("purchaseProductVariant", TextOf(FindOrFail("serialNumber", stored_.GetAttribute("parentSerialNumberId")), "purchaseProductVariant/@id")))
    End Sub

    ''' <summary>
    ''' After an import or remnant (sourceType_ Import or Remnant) is stored: what its parser
    ''' requires and the client may not send, and the serial number it made (on its first store, of
    ''' the variant madeFrom_ gives) given the written serialNumber fields, its quantity,
    ''' measurements and remnant type. The object keeps the serial number's id in serialNumberId.
    ''' </summary>
    Private Sub KeepSerialNumber(ByVal stored_ As XmlElement, ByVal sourceType_ As String, ByVal madeFrom_ As Func(Of XmlElement))
        FillDefault(stored_, "creationDate", Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        FillDefault(stored_, "unitCost", "0")
        FillDefault(stored_, "quantity", "1")
        Dim fields As XmlElement = Child(stored_, "serialNumber")
        If fields Is Nothing Then fields = m_data.CreateElement("serialNumber") Else stored_.RemoveChild(fields)
        AppendText(fields, "quantity", TextOf(stored_, "quantity"))
        AppendText(fields, "remnantType", If(sourceType_ = "Remnant", "Remnant", If(stored_.GetAttribute("isRemnant") = "1", "Imported Remnant", "Not Remnant")))
        For Each measurement As XmlElement In Children(stored_, "measurement")
            fields.AppendChild(measurement.CloneNode(True))
        Next
        If stored_.HasAttribute("serialNumberId") Then
            Merge(FindOrFail("serialNumber", stored_.GetAttribute("serialNumberId")), fields)
            Return
        End If
        Dim madeFrom As XmlElement = madeFrom_()
        If madeFrom Is Nothing Then Throw New StandInException(ErrorCode_Enum.GeneralException, "A serial number " & sourceType_.ToLowerInvariant() & " needs a purchase product variant.")
        stored_.SetAttribute("serialNumberId", NewSerialNumber(madeFrom, TextOf(stored_, "quantity"), sourceType_, stored_.GetAttribute("id"), fields).GetAttribute("id"))
    End Sub

    Private Sub OnDelete_serialNumberImport(ByVal stored_ As XmlElement)
        Items("serialNumber").Remove(Find("serialNumber", stored_.GetAttribute("serialNumberId")))
    End Sub

    Private Sub OnDelete_serialNumberRemnant(ByVal stored_ As XmlElement)
        Items("serialNumber").Remove(Find("serialNumber", stored_.GetAttribute("serialNumberId")))
    End Sub

    ''' <summary>
    ''' An adjustment of a stored serial number, whose written fields go to that serial number.
    ''' </summary>
    Private Sub OnStore_serialNumberInventoryAdjustment(ByVal stored_ As XmlElement)
        FillDefault(stored_, "adjustmentDate", Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        FillDefault(stored_, "quantity", "0")
        Dim fields As XmlElement = Child(stored_, "serialNumber")
        If fields Is Nothing Then Return
        stored_.RemoveChild(fields)
        If Not stored_.HasAttribute("serialNumberId") Then stored_.SetAttribute("serialNumberId", fields.GetAttribute("id"))
        Merge(FindOrFail("serialNumber", stored_.GetAttribute("serialNumberId")), fields)
    End Sub

    ''' <summary>
    ''' An adjustment of a variant named by id or by values, kept as a reference by id.
    ''' </summary>
    Private Sub OnStore_purchaseProductVariantInventoryAdjustment(ByVal stored_ As XmlElement)
        FillDefault(stored_, "adjustmentDate", Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        FillDefault(stored_, "quantity", "0")
        Dim adjusted As XmlElement = ResolveVariant(stored_)
        If adjusted Is Nothing Then Throw New StandInException(ErrorCode_Enum.GeneralException, "An inventory adjustment needs a purchase product variant.")
        For Each old As XmlElement In stored_.SelectNodes("purchaseProductVariant|purchaseProductVariantByValues").Cast(Of XmlElement)().ToList()
            stored_.RemoveChild(old)
        Next
        AppendElement(stored_, "purchaseProductVariant").SetAttribute("id", adjusted.GetAttribute("id"))
    End Sub

    Private Sub Render_serialNumberImport(ByVal copy_ As XmlElement)
        RenderInto(copy_, "serialNumber", copy_.GetAttribute("serialNumberId"))
    End Sub

    Private Sub Render_serialNumberRemnant(ByVal copy_ As XmlElement)
        RenderInto(copy_, "serialNumber", copy_.GetAttribute("serialNumberId"))
    End Sub

    Private Sub Render_serialNumberInventoryAdjustment(ByVal copy_ As XmlElement)
        RenderInto(copy_, "serialNumber", copy_.GetAttribute("serialNumberId"))
    End Sub

    Private Sub Render_purchaseProductVariantInventoryAdjustment(ByVal copy_ As XmlElement)
        RenderInto(copy_, "purchaseProductVariant", TextOf(copy_, "purchaseProductVariant/@id"))
    End Sub

    ''' <summary>
    ''' Replaces copy_'s children noun_ by the stored noun_ of this id, rendered as its own query
    ''' renders it.
    ''' </summary>
    Private Sub RenderInto(ByVal copy_ As XmlElement, ByVal noun_ As String, ByVal id_ As String)
        For Each old As XmlElement In Children(copy_, noun_)
            copy_.RemoveChild(old)
        Next
        copy_.AppendChild(Render(noun_, FindOrFail(noun_, id_), copy_.OwnerDocument))
    End Sub

    Private Shared Sub FillDefault(ByVal stored_ As XmlElement, ByVal name_ As String, ByVal text_ As String)
        If Child(stored_, name_) Is Nothing Then AppendText(stored_, name_, text_)
    End Sub

#End Region

End Class
