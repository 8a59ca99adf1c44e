Imports System.Xml

Partial Public Class Connection

	''' <summary>
	''' Builds and sends one create or update command for an adjustment. On create, the variant is
	''' named either by its id or by the purchase product plus attribute values. On update, only the
	''' adjustment id identifies it. Only fields flagged as modified are sent.
	''' </summary>
	Private Function CreateOrUpdatePurchaseProductVariantInventoryAdjustment(ByVal purchaseProductVariantInventoryAdjustment_ As PurchaseProductVariantInventoryAdjustment, ByVal create_ As Boolean) As Integer
		ValidateConnected()

		' The same Create or Update suffix is added to the command name here, to the trace label
		' and to the response path below. All three must stay in step.
		Dim command As XmlElement = CreateCommandDocument("purchaseProductVariantInventoryAdjustment" & IIFG(Of String)(create_, "Create", "Update"), "4")

		Dim purchaseProductVariantInventoryAdjustmentElement_ As XmlElement = AppendElement(command, "purchaseProductVariantInventoryAdjustment")

		If create_ Then
			' PrepedToCreateByPVId picks the by-id form. Otherwise PurchaseProductId and
			' ProductAttributeValues describe the variant, and PurchaseProductVariantId is not
			' sent.
			If (purchaseProductVariantInventoryAdjustment_.PrepedToCreateByPVId) Then
				AppendElement(purchaseProductVariantInventoryAdjustmentElement_, "purchaseProductVariant").SetAttribute("id", purchaseProductVariantInventoryAdjustment_.PurchaseProductVariantId.ToString)
			Else
				Dim purchaseProductVariantElement As XmlElement = AppendElement(purchaseProductVariantInventoryAdjustmentElement_, "purchaseProductVariantByValues")
				AppendElement(purchaseProductVariantElement, "purchaseProduct").SetAttribute("id", purchaseProductVariantInventoryAdjustment_.PurchaseProductId.ToString)
				For Each productAttributeValue_ As ProductAttributeValue In purchaseProductVariantInventoryAdjustment_.ProductAttributeValues
					' An attribute value with an id above zero is referenced by that id alone.
					' Otherwise its type is given by id when above zero, or else by name, together
					' with the value text.
					If (productAttributeValue_.ProductAttributeValueId > 0) Then
						AppendElement(purchaseProductVariantElement, "productAttributeValue").SetAttribute("id", productAttributeValue_.ProductAttributeValueId.ToString)
					Else
						Dim productAttributeValueValueElement As XmlElement = AppendElement(purchaseProductVariantElement, "productAttributeValueValue")
						If (productAttributeValue_.ProductAttributeTypeId > 0) Then
							AppendElement(productAttributeValueValueElement, "productAttributeType").SetAttribute("id", productAttributeValue_.ProductAttributeTypeId.ToString)
						Else
							AppendTextElementIfIsValue(productAttributeValueValueElement, "productAttributeTypeName", productAttributeValue_.ProductAttributeTypeName)
						End If
						AppendTextElementIfIsValue(productAttributeValueValueElement, "value", productAttributeValue_.Value)
					End If
				Next
			End If
		Else
			' Update writes only the adjustment id, so the variant fields of the object are
			' ignored here.
			purchaseProductVariantInventoryAdjustmentElement_.SetAttribute("id", purchaseProductVariantInventoryAdjustment_.PurchaseProductVariantInventoryAdjustmentId.ToString)
		End If

		If purchaseProductVariantInventoryAdjustment_.ModifiedDescription Then
			AppendTextElementIfIsValue(purchaseProductVariantInventoryAdjustmentElement_, "description", purchaseProductVariantInventoryAdjustment_.Description)
		End If
		If purchaseProductVariantInventoryAdjustment_.ModifiedAdjustmentDate Then
			' Only the date part is sent, so any time of day on AdjustmentDate is dropped.
			AppendTextElementIfIsValue(purchaseProductVariantInventoryAdjustmentElement_, "adjustmentDate", Format(purchaseProductVariantInventoryAdjustment_.AdjustmentDate, "yyyy-MM-dd"))
		End If
		If purchaseProductVariantInventoryAdjustment_.ModifiedQuantity Then
			AppendTextElementIfIsValue(purchaseProductVariantInventoryAdjustmentElement_, "quantity", purchaseProductVariantInventoryAdjustment_.Quantity.ToString(CultureInfo.InvariantCulture))
		End If

		Dim originalResponseDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Purchase product variant inventory adjustment " & IIFG(Of String)(create_, "Create", "Update"), command.OwnerDocument)
		Dim responseCreateOrUpdateElement As XmlElement = originalResponseDoc.DocumentElement.SelectSingleNode("purchaseProductVariantInventoryAdjustment" & IIFG(Of String)(create_, "Create", "Update") & "/*")

		If create_ Then
			purchaseProductVariantInventoryAdjustment_.SetPurchaseProductVariantInventoryAdjustmentId(CInt(responseCreateOrUpdateElement.GetAttribute("id")))
		End If

		' Flags are cleared only after the command has executed. If it throws, they stay set and a
		' retry sends the same fields again.
		purchaseProductVariantInventoryAdjustment_.ClearUpdateFlags()

		If (create_) Then
			Return purchaseProductVariantInventoryAdjustment_.PurchaseProductVariantInventoryAdjustmentId
		Else
			' Returning Nothing from an Integer function yields 0, so an update always returns 0.
			Return Nothing
		End If
	End Function


	Public Sub DeletePurchaseProductVariantInventoryAdjustment(ByVal purchaseProductVariantInventoryAdjustmentId_ As Integer)
		DeletePurchaseProductVariantInventoryAdjustments(New Integer() {purchaseProductVariantInventoryAdjustmentId_})
	End Sub

	''' <summary>
	''' All ids go to DeleteByIds together with the element name and trace label for this entity.
	''' </summary>
	Public Sub DeletePurchaseProductVariantInventoryAdjustments(ByVal purchaseProductVariantInventoryAdjustmentIds_ As IEnumerable(Of Integer))
		DeleteByIds(purchaseProductVariantInventoryAdjustmentIds_, "purchaseProductVariantInventoryAdjustment", "Purchase Product Variant Inventory Adjustment")
	End Sub


	Public Function GetSerialNumberRemnant(ByVal serialNumberRemnantId_ As Integer) As SerialNumberRemnant
		Dim remnants As List(Of SerialNumberRemnant) = GetSerialNumberRemnants(New Integer() {serialNumberRemnantId_})
		' Returns Nothing when no remnant with that id comes back. Otherwise the first one is
		' used.
		If (remnants.Count > 0) Then
			Return remnants.Item(0)
		Else
			Return Nothing
		End If
	End Function

	' get the snrs that are specified, whether located by their id or their parent's id
	Private Function GetSerialNumberRemnants(ByVal serialNumberRemnantIds_ As IEnumerable(Of Integer), ByVal parentSerialNumberIds_ As IEnumerable(Of Integer)) As List(Of SerialNumberRemnant)
		' Both id lists may be given at once, and every id becomes its own entry in one filter
		' element. When both are Nothing or empty, the query is never sent and an empty list is
		' returned.
		ValidateConnected()
		Dim remnants As New List(Of SerialNumberRemnant)
		Dim command As XmlElement

		Dim noFilters As Boolean = True
		command = CreateCommandDocument("serialNumberRemnantQuery", "4")

		Dim filter As XmlElement = AppendElement(command, "filter")
		If serialNumberRemnantIds_ IsNot Nothing Then
			For Each serialNumberRemnantId As Integer In serialNumberRemnantIds_
				noFilters = False
				AppendElement(filter, "serialNumberRemnant").SetAttribute("id", serialNumberRemnantId.ToString)
			Next
		End If
		If parentSerialNumberIds_ IsNot Nothing Then
			For Each parentSerialNumberId As Integer In parentSerialNumberIds_
				noFilters = False
				AppendElement(filter, "parentSerialNumber").SetAttribute("id", parentSerialNumberId.ToString)
			Next
		End If

		If Not noFilters Then ' in other words, if there is at least one filter
			ValidateConnected()
			Dim include As XmlElement = AppendElement(command, "include")
			' Requests every field, since GetRemnantFromRemnantElement reads the serial number,
			' measurements, cost, quantity and creation date.
			AppendElement(include, "all")

			Dim originalResponseDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Serial number remnant query", command.OwnerDocument)
			For Each remnantNode As XmlElement In originalResponseDoc.DocumentElement.SelectNodes("serialNumberRemnantQuery/serialNumberRemnant")
				remnants.Add(GetRemnantFromRemnantElement(remnantNode))
			Next
		End If

		Return remnants
	End Function

	Public Function GetSerialNumberRemnants(ByVal serialNumberRemnantIds_ As IEnumerable(Of Integer)) As List(Of SerialNumberRemnant)
		Return GetSerialNumberRemnants(serialNumberRemnantIds_, Nothing)
	End Function

	Public Function GetSerialNumberRemnantsOfParent(ByVal parentSerialNumberIds_ As IEnumerable(Of Integer)) As List(Of SerialNumberRemnant)
		Return GetSerialNumberRemnants(Nothing, parentSerialNumberIds_)
	End Function

	Private Function GetRemnantFromRemnantElement(ByVal remnantElement_ As XmlElement) As SerialNumberRemnant
		Dim serialNumberRemnantId_ As Integer = CInt(remnantElement_.GetAttribute("id"))

		Dim parentSerialNumberId_ As Integer = CInt(GetNullableIntFromAttribute(remnantElement_, "parentSerialNumberId", True))
		Dim unitCost_ As Decimal = Decimal.Parse(GetTextOfChildIfThere(remnantElement_, "unitCost"), CultureInfo.InvariantCulture)
		Dim quantity_ As Decimal = Decimal.Parse(GetTextOfChildIfThere(remnantElement_, "quantity"), CultureInfo.InvariantCulture)
		Dim creationDate_ As Date = CDate(ParseDate(GetTextOfChildIfThere(remnantElement_, "creationDate")))
		Dim serialNumberElem_ As XmlElement = GetChildElementIfThere(remnantElement_, "serialNumber")
		Dim serialNumber_ As SerialNumber = GetSerialNumberFromSerialNumberElement(serialNumberElem_)

		Dim item_ As New SerialNumberRemnant(serialNumberRemnantId_, parentSerialNumberId_, unitCost_, creationDate_, serialNumber_, quantity_)

		' currently we only get a serial number remnant and not its parent serial number; if we got that (or its id) then the user could access it and by doing so have the metadata and folder if not included in the query or avaible with the current object
		' currently (Dec 2013) it's not clear what a proper MeasurementGroup would look like or what getting a measurement group would require.
		Dim measurement_ As XmlElement
		' Each measurement child becomes one Measurement, added in document order.
		For Each measurement_ In remnantElement_.SelectNodes("measurement")
			item_.Measurements.AddMeasurement(New Measurement(Decimal.Parse(measurement_.InnerText, CultureInfo.InvariantCulture)))
		Next

		' Filling the object from the response is not a user change. Clearing the flags makes a
		' later update send only edits made afterwards.
		item_.ClearUpdateFlags()
		item_.Measurements.ClearUpdateFlags()

		Return item_
	End Function

	Public Function CreateSerialNumberRemnant(ByVal serialNumberRemnant_ As SerialNumberRemnant) As Integer
		' An id is set only by a create or a read, so a non-zero id marks an object that is not
		' new.
		If serialNumberRemnant_.SerialNumberRemnantId <> 0 Then
			Throw New Exception("When creating a serial number remnant, you must use a new SerialNumberRemnant object")
		End If

		ValidateConnected()
		Dim command As XmlElement = CreateCommandDocument("serialNumberRemnantCreate", "4")

		Dim create As XmlElement = AppendElement(command, "serialNumberRemnant")
		' The parent serial number id is sent on every create, modified or not. The other fields
		' are sent only when their flag is set.
		create.SetAttribute("parentSerialNumberId", serialNumberRemnant_.ParentSerialNumberId.ToString)
		If serialNumberRemnant_.ModifiedCreationDate Then
			' Only the date part of CreationDate is sent.
			AppendTextElementIfIsValue(create, "creationDate", Format(serialNumberRemnant_.CreationDate, "yyyy-MM-dd"))
		End If
		If serialNumberRemnant_.ModifiedQuantity Then
			AppendTextElementIfIsValue(create, "quantity", serialNumberRemnant_.Quantity.ToString(CultureInfo.InvariantCulture))
		End If
		If serialNumberRemnant_.ModifiedMeasurements Then
			' When measurements are flagged, the whole collection is sent, not only the changed
			' entries.
			For Each measurement As Measurement In serialNumberRemnant_.Measurements
				AppendTextElementIfIsValue(create, "measurement", measurement.Value.ToString(CultureInfo.InvariantCulture))
			Next
		End If
		If serialNumberRemnant_.ModifiedUnitCost Then
			AppendTextElementIfIsValue(create, "unitCost", serialNumberRemnant_.UnitCost.ToString(CultureInfo.InvariantCulture))
		End If
		AddUpdateSerialNumberElementsIfNecessary(create, serialNumberRemnant_.SerialNumber)

		Dim originalResponseDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Serial number remnant create", command.OwnerDocument)
		Dim responseCreateElement As XmlElement = originalResponseDoc.DocumentElement.SelectSingleNode("serialNumberRemnantCreate/*")

		serialNumberRemnant_.SetSerialNumberRemnantId(CInt(responseCreateElement.GetAttribute("id")))
		Dim newSerial_ As XmlElement = GetChildElementIfThere(responseCreateElement, "serialNumber")
		' The response carries the id of the serial number, so a SerialNumber object is made to
		' hold it when the remnant had none.
		If serialNumberRemnant_.SerialNumber Is Nothing Then
			serialNumberRemnant_.SetSerialNumber(New SerialNumber())
		End If
		serialNumberRemnant_.SerialNumber.SetSerialNumberId(CInt(newSerial_.GetAttribute("id")))

		serialNumberRemnant_.ClearUpdateFlags()

		Return serialNumberRemnant_.SerialNumberRemnantId
	End Function

	Public Sub UpdateSerialNumberRemnant(ByVal serialNumberRemnant_ As SerialNumberRemnant)
		' Update names the remnant only by its id, so an object that was never created or read is
		' refused.
		If serialNumberRemnant_.SerialNumberRemnantId = 0 Then
			Throw New Exception("When updating a serial number remnant, you must use a SerialNumberRemnant object intended for updates.")
		End If

		ValidateConnected()
		Dim command As XmlElement = CreateCommandDocument("serialNumberRemnantUpdate", "4")

		Dim update As XmlElement = AppendElement(command, "serialNumberRemnant")
		update.SetAttribute("id", serialNumberRemnant_.SerialNumberRemnantId.ToString)
		' for now there's nothing in the parent id, so it's not handled
		If serialNumberRemnant_.ModifiedCreationDate Then
			AppendTextElementIfIsValue(update, "creationDate", Format(serialNumberRemnant_.CreationDate, "yyyy-MM-dd"))
		End If
		If serialNumberRemnant_.ModifiedQuantity Then
			AppendTextElementIfIsValue(update, "quantity", serialNumberRemnant_.Quantity.ToString(CultureInfo.InvariantCulture))
		End If
		If serialNumberRemnant_.ModifiedMeasurements Then
			For Each measurement As Measurement In serialNumberRemnant_.Measurements
				AppendTextElementIfIsValue(update, "measurement", measurement.Value.ToString(CultureInfo.InvariantCulture))
			Next
		End If
		If serialNumberRemnant_.ModifiedUnitCost Then
			AppendTextElementIfIsValue(update, "unitCost", serialNumberRemnant_.UnitCost.ToString(CultureInfo.InvariantCulture))
		End If
		AddUpdateSerialNumberElementsIfNecessary(update, serialNumberRemnant_.SerialNumber)

		' The update response is not read. The object keeps its local values and its id.
		ExecuteAndIfNecessaryTraceCommand("Serial number remnant update", command.OwnerDocument)

		serialNumberRemnant_.ClearUpdateFlags()
	End Sub

	Public Sub DeleteSerialNumberRemnant(ByVal serialNumberRemnantId_ As Integer)
		DeleteSerialNumberRemnants(New Integer() {serialNumberRemnantId_})
	End Sub

	Public Sub DeleteSerialNumberRemnants(ByVal serialNumberRemnantIds_ As IEnumerable(Of Integer))
		DeleteByIds(serialNumberRemnantIds_, "serialNumberRemnant", "Serial Number Remnant")
	End Sub

	Public Function GetSupplier(ByVal supplierId_ As Integer) As Supplier
		Dim suppliers As List(Of Supplier) = GetSuppliers(New Integer() {supplierId_})
		' Returns Nothing when no supplier with that id comes back.
		If (suppliers.Count = 0) Then Return Nothing
		Return suppliers.Item(0)
	End Function

	Public Function GetSuppliers() As List(Of Supplier)
		Return GetSuppliers(Nothing)
	End Function

	Private Function GetSuppliers(ByVal supplierIds_ As IEnumerable(Of Integer)) As List(Of Supplier)
		Dim suppliers_ As New List(Of Supplier)
		Dim command As XmlElement
		Dim nothingToSend As Boolean
		' includeCustomFields_ is never changed here, so custom field includes are requested on
		' every supplier query, filtered or not.
		Dim includeCustomFields_ As Boolean = True
		nothingToSend = False
		command = CreateCommandDocument("supplierQuery", "4")

		' If supplierIds_ is Nothing, nothingToSend stays False, no filter element is sent and every
		' supplier is queried. If the list is given but empty, nothingToSend stays True, so no request
		' is made and an empty list comes back without any connection check.
		If supplierIds_ IsNot Nothing Then
			nothingToSend = True
			Dim filter As XmlElement = AppendElement(command, "filter")
			For Each supplierId As Integer In supplierIds_
				nothingToSend = False
				AppendElement(filter, "supplier").SetAttribute("id", supplierId.ToString)
			Next
		End If

		If Not nothingToSend Then ' in other words, if all suppliers are wanted or there is at least one filter
			ValidateConnected()
			Dim include As XmlElement = AppendElement(command, "include")
			AppendElements(include, New String() {"name", "taxRate", "notes", "isInactive"})
			AppendAddressInclude(include)
			If includeCustomFields_ Then
				AddObjectCustomFieldIncludeElements(include, "supplier")
			End If

			Dim originalResponseDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Supplier query", command.OwnerDocument)
			For Each supplierNode As XmlElement In originalResponseDoc.DocumentElement.SelectNodes("supplierQuery/supplier")
				suppliers_.Add(GetSupplierFromSupplierElement(supplierNode))
			Next
		End If

		Return suppliers_
	End Function

	Private Function GetSupplierFromSupplierElement(ByVal supplierElement_ As XmlElement) As Supplier
		Dim supplierId_ As Integer = CInt(supplierElement_.GetAttribute("id"))
		Dim supplier_ As New Supplier(supplierId_)

		supplier_.SupplierName = GetTextOfChildIfThere(supplierElement_, "name")
		supplier_.Notes = CanonicalizeMultiLineTextFromResponse(GetTextOfChildIfThere(supplierElement_, "notes"))
		supplier_.TaxRate = ParseDecimalIfThere(GetTextOfChildIfThere(supplierElement_, "taxRate"))
		supplier_.Address = GetAddressFromAddressElement(GetChildElementIfThere(supplierElement_, "address"))
		supplier_.SetCustomFieldValues(GetCustomFieldValuesForObject(supplierElement_))
		supplier_.IsInactive = GetBooleanFromAttribute(supplierElement_, "isInactive")

		' Clearing the flags after filling from the response makes UpdateSupplier send only edits
		' made after this read.
		supplier_.ClearUpdateFlags()

		Return supplier_
	End Function

	Public Sub DeleteSupplier(ByVal supplierId_ As Integer)
		' A single supplier is deleted with its own command rather than through DeleteByIds.
		ValidateConnected()
		Dim command As XmlElement = CreateCommandDocument("supplierDelete", "4")

		AppendElement(command, "supplier").SetAttribute("id", supplierId_.ToString)

		ExecuteAndIfNecessaryTraceCommand("Supplier delete", command.OwnerDocument)
	End Sub

	Public Function CreateSupplier(ByVal supplier_ As Supplier) As Integer
		ValidateConnected()
		Dim command As XmlElement = CreateCommandDocument("supplierCreate", "4")

		Dim supplierCreate_ As XmlElement = AppendElement(command, "supplier")
		' Create sends name, notes, tax rate, address and custom fields regardless of modified
		' flags.
		AppendObjectAsTextElement(supplierCreate_, "name", supplier_.SupplierName)
		AppendObjectAsTextElement(supplierCreate_, "notes", supplier_.Notes)
		AppendObjectAsTextElement(supplierCreate_, "taxRate", supplier_.TaxRate, False)
		' isInactive is left out unless true. UpdateSupplier, by contrast, writes "1" or "0"
		' whenever that flag changed.
		If supplier_.IsInactive Then supplierCreate_.SetAttribute("isInactive", "1")
		AppendAddressNodeIfNecessary(supplierCreate_, supplier_.Address, "address", True)
		AddCustomFieldsUpdateOrCreationElement(supplierCreate_, supplier_.CustomFieldValues, "supplier")

		Dim originalResponseDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Supplier create", command.OwnerDocument)
		Dim responseSupplierElement As XmlElement = originalResponseDoc.DocumentElement.SelectSingleNode("supplierCreate/supplier")
		supplier_.SetSupplierId(CInt(responseSupplierElement.GetAttribute("id")))

		supplier_.ClearUpdateFlags()

		Return supplier_.SupplierId
	End Function

	Public Sub UpdateSupplier(ByVal supplier_ As Supplier)
		ValidateConnected()
		Dim command As XmlElement = CreateCommandDocument("supplierUpdate", "4")

		Dim supplierUpdate_ As XmlElement = AppendElement(command, "supplier")
		supplierUpdate_.SetAttribute("id", supplier_.SupplierId.ToString)
		' Only fields flagged as modified are sent. Custom field values are passed on every
		' update.
		If supplier_.ModifiedAddress Then AppendAddressNodeIfNecessary(supplierUpdate_, supplier_.Address, "address", True)
		If supplier_.ModifiedSupplierName Then AppendObjectAsTextElement(supplierUpdate_, "name", supplier_.SupplierName)
		If supplier_.ModifiedNotes Then AppendObjectAsTextElement(supplierUpdate_, "notes", supplier_.Notes, True)
		If supplier_.ModifiedTaxRate Then AppendObjectAsTextElement(supplierUpdate_, "taxRate", supplier_.TaxRate, True)
		If supplier_.ModifiedIsInactive Then supplierUpdate_.SetAttribute("isInactive", If(supplier_.IsInactive, "1", "0"))
		AddCustomFieldsUpdateOrCreationElement(supplierUpdate_, supplier_.CustomFieldValues, "supplier")

		ExecuteAndIfNecessaryTraceCommand("supplier update", command.OwnerDocument)
		supplier_.ClearUpdateFlags()
	End Sub

	''' <summary>
	''' Gets the purchase order receipts which have the given ids.
	''' </summary>
	Public Function GetPurchaseOrderReceipts(ByVal purchaseOrderReceiptIds_ As IEnumerable(Of Integer)) As List(Of PurchaseOrderReceipt)
		Return GetPurchaseOrderReceipts(purchaseOrderReceiptIds_, Nothing, Nothing)
	End Function


	''' <summary>
	''' Gets the purchase order receipt which has the given id.
	''' </summary>
	''' <param name="purchaseOrderReceiptId_">The id of a purchase order receipt.</param>
	''' <returns>A purchase order receipt, or <c>Nothing</c> if no purchase order receipt with that id is present in the remote database.</returns>
	''' <remarks>See also <see cref="GetPurchaseOrderReceiptsOfPurchaseOrderLine">GetPurchaseOrderReceiptsOfPurchaseOrderLine</see></remarks>
	Public Function GetPurchaseOrderReceipt(ByVal purchaseOrderReceiptId_ As Integer) As PurchaseOrderReceipt
		Dim purchaseOrderReceipts_ As List(Of PurchaseOrderReceipt) = GetPurchaseOrderReceipts(New Integer() {purchaseOrderReceiptId_}, Nothing, Nothing)
		If (purchaseOrderReceipts_.Count > 0) Then
			Return purchaseOrderReceipts_.Item(0)
		End If
		Return Nothing
	End Function


	''' <summary>
	''' Gets the purchase order receipts of the purchase orders specified.
	''' </summary>
	''' <returns>A list of purchase order receipts.</returns>
	Public Function GetPurchaseOrderReceiptsOfPurchaseOrders(ByVal purchaseOrderIds_ As IEnumerable(Of Integer)) As List(Of PurchaseOrderReceipt)
		Return GetPurchaseOrderReceipts(Nothing, purchaseOrderIds_, Nothing)
	End Function

	''' <summary>
	''' Gets the purchase order receipts of the specified purchase order.
	''' </summary>
	''' <param name="purchaseOrderId_">The id of the purchase order.</param>
	''' <returns>A list of purchase order receipts.</returns>
	''' <remarks>See also <see cref="GetPurchaseOrderReceiptsOfPurchaseOrders">GetPurchaseOrderReceiptsOfPurchaseOrders</see>.</remarks>
	Public Function GetPurchaseOrderReceiptsOfPurchaseOrder(ByVal purchaseOrderId_ As Integer) As List(Of PurchaseOrderReceipt)
		Return GetPurchaseOrderReceipts(Nothing, New Integer() {purchaseOrderId_}, Nothing)
	End Function

	''' <summary>
	''' Gets the purchase order receipts of the specified purchase order lines.
	''' </summary>
	''' <returns>A list of purchase order receipts.</returns>
	Public Function GetPurchaseOrderReceiptsOfPurchaseOrderLines(ByVal purchaseOrderLineIds_ As IEnumerable(Of Integer)) As List(Of PurchaseOrderReceipt)
		Return GetPurchaseOrderReceipts(Nothing, Nothing, purchaseOrderLineIds_)
	End Function

	''' <summary>
	''' Gets the purchase order receipts of the specified purchase order line.
	''' </summary>
	''' <param name="purchaseOrderLineId_">The id of the purchase order line.</param>
	''' <returns>A list of purchase order receipts.</returns>
	''' <remarks>See also <see cref="GetPurchaseOrderReceiptsOfPurchaseOrderLines">GetPurchaseOrderReceiptsOfPurchaseOrderLines</see>.</remarks>
	Public Function GetPurchaseOrderReceiptsOfPurchaseOrderLine(ByVal purchaseOrderLineId_ As Integer) As List(Of PurchaseOrderReceipt)
		Return GetPurchaseOrderReceipts(Nothing, Nothing, New Integer() {purchaseOrderLineId_})
	End Function

	''' <summary>
	''' Gets the unreceived serial numbers which have the given ids.
	''' </summary>
	''' <param name="unreceivedSerialNumberIds_">The ids of the unreceived serial numbers.</param>
	''' <returns>A list of unreceived serial numbers.</returns>
	Public Function GetUnreceivedSerialNumbers(ByVal unreceivedSerialNumberIds_ As IEnumerable(Of Integer)) As List(Of UnreceivedSerialNumber)
		Return GetUnreceivedSerialNumbers(unreceivedSerialNumberIds_, Nothing, Nothing)
	End Function

	''' <summary>
	''' Gets the unreceived serial number which has the given id.
	''' </summary>
	''' <param name="unreceivedSerialNumberId_">The id of a unreceived serial number.</param>
	''' <returns>An unreceived serial number, or <c>Nothing</c> if no unreceived serial number with that id is present in the remote database.</returns>
	''' <remarks>See also <see cref="GetUnreceivedSerialNumbersOfPurchaseOrderLine">GetUnreceivedSerialNumbersOfPurchaseOrderLine</see></remarks>
	Public Function GetUnreceivedSerialNumber(ByVal unreceivedSerialNumberId_ As Integer) As UnreceivedSerialNumber
		Dim unreceivedSerialNumbers_ As List(Of UnreceivedSerialNumber) = GetUnreceivedSerialNumbers(New Integer() {unreceivedSerialNumberId_}, Nothing, Nothing)
		If unreceivedSerialNumbers_.Count > 0 Then
			Return unreceivedSerialNumbers_.Item(0)
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Gets the unreceived serial numbers of the purchase orders specified.
	''' </summary>
	''' <returns>A list of unreceived serial numbers.</returns>
	Public Function GetUnreceivedSerialNumbersOfPurchaseOrders(ByVal purchaseOrderIds_ As IEnumerable(Of Integer)) As List(Of UnreceivedSerialNumber)
		Return GetUnreceivedSerialNumbers(Nothing, purchaseOrderIds_, Nothing)
	End Function

	''' <summary>
	''' Gets the unreceived serial numbers of the specified purchase order.
	''' </summary>
	''' <param name="purchaseOrderId_">The id of the purchase order containing the unreceived serial number.</param>
	''' <returns>A list of unreceived serial numbers.</returns>
	''' <remarks>See also <see cref="GetUnreceivedSerialNumbersOfPurchaseOrders">GetUnreceivedSerialNumbersOfPurchaseOrders</see>.</remarks>
	Public Function GetUnreceivedSerialNumbersOfPurchaseOrder(ByVal purchaseOrderId_ As Integer) As List(Of UnreceivedSerialNumber)
		Return GetUnreceivedSerialNumbers(Nothing, New Integer() {purchaseOrderId_}, Nothing)
	End Function

	''' <summary>
	''' Gets the unreceived serial numbers of the specified purchase order lines.
	''' </summary>
	''' <returns>A list of unreceived serial numbers.</returns>
	Public Function GetUnreceivedSerialNumbersOfPurchaseOrderLines(ByVal purchaseOrderLineIds_ As IEnumerable(Of Integer)) As List(Of UnreceivedSerialNumber)
		Return GetUnreceivedSerialNumbers(Nothing, Nothing, purchaseOrderLineIds_)
	End Function

	''' <summary>
	''' Gets the unreceived serial numbers of the specified purchase order line.
	''' </summary>
	''' <param name="purchaseOrderLineId_">The id of the purchase order line containing the serial number.</param>
	''' <returns>A list of unreceived serial numbers.</returns>
	''' <remarks>See also <see cref="GetUnreceivedSerialNumbersOfPurchaseOrderLines">GetUnreceivedSerialNumbersOfPurchaseOrderLines</see>.</remarks>
	Public Function GetUnreceivedSerialNumbersOfPurchaseOrderLine(ByVal purchaseOrderLineId_ As Integer) As List(Of UnreceivedSerialNumber)
		Return GetUnreceivedSerialNumbers(Nothing, Nothing, New Integer() {purchaseOrderLineId_})
	End Function

	''' <summary>
	''' Gets the purchase order receipts selected by receipt ids, purchase order ids or purchase order line ids.
	''' </summary>
	''' <param name="purchaseOrderReceiptIds_">The ids of the purchase order receipts.</param>
	''' <param name="purchaseOrderIds_">The ids of the purchase orders of the purchase order receipts.</param>
	''' <param name="purchaseOrderLineIds_">The ids of the purchase order lines of the purchase order receipts.</param>
	''' <returns>A list of purchase order receipts.</returns>
	Friend Function GetPurchaseOrderReceipts(ByVal purchaseOrderReceiptIds_ As IEnumerable(Of Integer), ByVal purchaseOrderIds_ As IEnumerable(Of Integer), ByVal purchaseOrderLineIds_ As IEnumerable(Of Integer)) As List(Of PurchaseOrderReceipt)
		' True selects receipts in the shared query. The flag must stay paired with the cast
		' below, or CType throws InvalidCastException.
		Dim retrieved_ As List(Of Object) = GetPurchaseOrderReceiptsOrUnreceivedSerialNumbers(purchaseOrderReceiptIds_, purchaseOrderIds_, purchaseOrderLineIds_, True)
		Dim retreivedReceipts_ As New List(Of PurchaseOrderReceipt)
		For Each o As Object In retrieved_
			retreivedReceipts_.Add(CType(o, PurchaseOrderReceipt))
		Next
		Return retreivedReceipts_
	End Function


	''' <summary>
	''' Gets the unreceived serial numbers selected by their ids, purchase order ids or purchase order line ids.
	''' </summary>
	''' <param name="unreceivedSerialNumberIds_">The ids of the <see cref="UnreceivedSerialNumber"/>s.</param>
	''' <param name="purchaseOrderIds_">The ids of the purchase orders of the unreceived serial numbers.</param>
	''' <param name="purchaseOrderLineIds_">The ids of the purchase order lines of the unreceived serial numbers.</param>
	''' <returns>A list of unreceived serial numbers.</returns>
	Friend Function GetUnreceivedSerialNumbers(ByVal unreceivedSerialNumberIds_ As IEnumerable(Of Integer), ByVal purchaseOrderIds_ As IEnumerable(Of Integer), ByVal purchaseOrderLineIds_ As IEnumerable(Of Integer)) As List(Of UnreceivedSerialNumber)
		' False selects unreceived serial numbers. It must stay paired with the cast to
		' UnreceivedSerialNumber below.
		Dim retrieved_ As List(Of Object) = GetPurchaseOrderReceiptsOrUnreceivedSerialNumbers(unreceivedSerialNumberIds_, purchaseOrderIds_, purchaseOrderLineIds_, False)
		Dim retreivedSerials_ As New List(Of UnreceivedSerialNumber)
		For Each o As Object In retrieved_
			retreivedSerials_.Add(CType(o, UnreceivedSerialNumber))
		Next
		Return retreivedSerials_
	End Function


End Class
