' Reads and writes account price lists, job templates, serial number imports and inventory
' adjustments by building XML command documents and parsing the XML responses. Every public
' operation follows the same path: ValidateConnected, CreateCommandDocument with a command name,
' filter and include elements, ExecuteAndIfNecessaryTraceCommand, then XPath over the response
' under an element named after the command. Objects built from responses have their update flags
' cleared, so the Modified* flags that create and update read reflect only the caller's later
' changes. Create and update send only the fields whose flags are set, then clear the flags once
' the command returns.
Option Strict On
Option Explicit On

Imports System.Xml

Partial Public Class Connection

#Region "Account Price Lists"

    ''' <summary>
    ''' Returns every price list attached to one account, or just the single pairing with
    ''' priceListId_ when that is given. The account id is set from the argument rather than read
    ''' back from the response, which is consistent because the XPath below keeps only rows for that
    ''' account.
    ''' </summary>
    Friend Function GetAccountPriceLists(ByVal accountId_ As Integer, ByVal priceListId_ As Integer?) As List(Of AccountPriceList)

        Dim ret As New List(Of AccountPriceList)

        ValidateConnected()

        Dim accountPriceListElement As XmlElement

        ' The include block names the fields the response must carry; the parsing loop reads
        ' priceList/@id, name, seqNum, defaultTaxPercent, taxPercent and discountPercent from it.
        Dim command As XmlElement = CreateCommandDocument("accountPriceListQuery", "4")

        Dim include As XmlElement = AppendElement(command, "include")
        Dim priceList As XmlElement = AppendElement(include, "priceList")
        AppendElements(priceList, "name", "isInactive", "seqNum", "defaultTaxPercent")
        ' seqNum is requested for both the price list and the pairing, but only the price list's
        ' seqNum string is read.
        AppendElements(include, "seqNum", "isInactive", "taxPercent", "discountPercent")
        AppendElement(AppendElement(include, "account"), "name")

        Dim filter As XmlElement = AppendElement(command, "filter")

        ' With a price list id, the filter targets one account/price list pair; without one, it
        ' matches every pairing of the account.
        If priceListId_.HasValue Then
            accountPriceListElement = AppendElement(filter, "accountPriceList")
            accountPriceListElement.SetAttribute("priceListId", priceListId_.ToString)
            accountPriceListElement.SetAttribute("accountId", accountId_.ToString)
        Else
            AppendElement(filter, "account").SetAttribute("id", accountId_.ToString)
        End If

        Dim result As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Account Price List query", command.OwnerDocument)


        ' The predicate repeats the account filter on the client. For example, accountId_ 42 gives
        ' the path accountPriceListQuery/accountPriceList[@accountId='42'].
        For Each accountPriceListElement In result.DocumentElement.SelectNodes("accountPriceListQuery/accountPriceList[@accountId='" & accountId_.ToString & "']")


            ' pLElement is dereferenced without a check, so each returned pairing must contain a
            ' priceList child; the include block above asks for it.
            Dim pLElement As XmlElement = GetChildElementIfThere(accountPriceListElement, "priceList")

            ' Only the exact text "1" means inactive. XmlElement.GetAttribute returns an empty
            ' string for a missing attribute, so an absent flag reads as active.
            Dim pLInactive As Boolean = "1" = pLElement.GetAttribute("isInactive")

            Dim apLInactive As Boolean = "1" = accountPriceListElement.GetAttribute("isInactive")

            Dim defaultTaxPercentString As String = GetTextOfChildIfThere(pLElement, "defaultTaxPercent", "")

            Dim pLSeqNumString As String = GetTextOfChildIfThere(pLElement, "seqNum", "")


            ' Optional decimals are taken as strings that are empty when the child is absent, and
            ' are handed to ParseDecimalIfThere instead of Decimal.Parse.
            Dim pl As New PriceList(CInt(pLElement.GetAttribute("id")), GetTextOfChildIfThere(pLElement, "name", ""), ParseDecimalIfThere(defaultTaxPercentString), pLInactive)

            Dim apLTaxPercentString As String = GetTextOfChildIfThere(accountPriceListElement, "taxPercent", "")
            Dim apLDiscountPercentString As String = GetTextOfChildIfThere(accountPriceListElement, "discountPercent", "")


            ' The account name is read from the nested account element that the include block
            ' requested.
            Dim apl As New AccountPriceList(accountId_, GetTextOfChildIfThere(accountPriceListElement, "account/name", ""), pl)
            apl.TaxPercent = ParseDecimalIfThere(apLTaxPercentString)
            apl.DiscountPercent = ParseDecimalIfThere(apLDiscountPercentString)
            apl.IsInactive = apLInactive

            ' The properties set just above are loaded values, not edits, so the flags are cleared
            ' before the object reaches the caller.
            apl.ClearUpdateFlags()
            ret.Add(apl)

        Next accountPriceListElement

        Return ret

    End Function

#End Region

#Region "Job Templates"

    ''' <summary>
    ''' Lists the job templates of one process, by default JobProcessId, as id and name pairs.
    ''' </summary>
    Public Function GetJobTemplates(Optional ByVal processId_ As Integer = JobProcessId) As List(Of JobTemplate)

        Dim ret As New List(Of JobTemplate)

        ValidateConnected()

        Dim command As XmlElement = CreateCommandDocument("jobTemplateQuery", "4")


        ' The filter has one process element and the include asks only for the name, so each
        ' result carries just an id attribute and a name child.
        AppendElement(AppendElement(command, "filter"), "process").SetAttribute("id", processId_.ToString)
        AppendElement(AppendElement(command, "include"), "name")

        Dim result As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Job Template query", command.OwnerDocument)


        Dim jobTemplateElement As XmlElement

        For Each jobTemplateElement In result.DocumentElement.SelectNodes("jobTemplateQuery/jobTemplate")

            ' A template whose name child is absent gets an empty name; a missing or non-numeric
            ' id makes CInt throw.
            ret.Add(New JobTemplate(CInt(jobTemplateElement.GetAttribute("id")), _
                                    GetTextOfChildIfThere(jobTemplateElement, "name", "")))

        Next jobTemplateElement

        Return ret

    End Function

#End Region

#Region "Serial Number Imports"

    ''' <summary>
    ''' Single-id wrapper over GetSerialNumberImports that returns Nothing when the response holds
    ''' no matching import.
    ''' </summary>
    Public Function GetSerialNumberImport(ByVal serialNumberImportId_ As Integer) As SerialNumberImport

        Dim list As List(Of SerialNumberImport) = GetSerialNumberImports(New Integer() {serialNumberImportId_})
        If list.Count > 0 Then
            Return list(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Fetches the imports for the given ids in one command, one filter element per id. A Nothing
    ''' or empty sequence returns an empty list without contacting the server.
    ''' </summary>
    Public Function GetSerialNumberImports(ByVal serialNumberImportIds_ As IEnumerable(Of Integer)) As List(Of SerialNumberImport)

        ValidateConnected()

        Dim ret As New List(Of SerialNumberImport)

        Dim command As XmlElement
        ' The sequence is only an IEnumerable with no count, so the flag is cleared from inside
        ' the loop to record that at least one id was added.
        Dim nothingToSend As Boolean = True

        command = CreateCommandDocument("serialNumberImportQuery", "4")
        Dim filter As XmlElement = AppendElement(command, "filter")


        ' Duplicate ids are not removed; each one becomes its own filter element.
        If serialNumberImportIds_ IsNot Nothing Then
            Dim id As Integer
            For Each id In serialNumberImportIds_
                nothingToSend = False
                AppendElement(filter, "serialNumberImport").SetAttribute("id", id.ToString)
            Next id
        End If

        Dim importElement As XmlElement

        If Not nothingToSend Then
            ValidateConnected()

            Dim include As XmlElement = AppendElement(command, "include")
            ' The include "all" asks for every field, which GetImportFromImportElement needs
            ' because it parses unitCost, quantity and creationDate without fallbacks.
            AppendElement(include, "all")
            Dim result As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Serial number import query", command.OwnerDocument)

            For Each importElement In result.DocumentElement.SelectNodes("serialNumberImportQuery/serialNumberImport")

                ret.Add(GetImportFromImportElement(importElement))

            Next importElement
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Turns one serialNumberImport response element into an object with its nested serial number
    ''' and measurements, marked as unmodified.
    ''' </summary>
    Private Function GetImportFromImportElement(ByVal importElement_ As XmlElement) As SerialNumberImport
        Dim snImportId As Integer = CInt(importElement_.GetAttribute("id"))
        ' unitCost and quantity must be present in the response. Decimal.Parse of the empty fallback
        ' string throws.
        Dim unitCost As Decimal = Decimal.Parse(GetTextOfChildIfThere(importElement_, "unitCost", ""), CultureInfo.InvariantCulture)
        Dim quantity As Decimal = Decimal.Parse(GetTextOfChildIfThere(importElement_, "quantity", ""), CultureInfo.InvariantCulture)
        ' creationDate must also be present, because .Value is taken on the parsed result with no
        ' check.
        Dim creationDate As DateTime = ParseDate(GetTextOfChildIfThere(importElement_, "creationDate", "")).Value
        ' isRemnant comes from an attribute, not a child element, and reads as False when absent.
        Dim isRemnant As Boolean = GetBooleanFromAttribute(importElement_, "isRemnant", False)

        Dim snElement As XmlElement = GetChildElementIfThere(importElement_, "serialNumber")
        Dim sn As SerialNumber = GetSerialNumberFromSerialNumberElement(snElement)
        Dim ret As New SerialNumberImport(snImportId, 0, unitCost, creationDate, sn, quantity, isRemnant)

        Dim measurementElement As XmlElement
        ' Measurements are plain-text children, each parsed with the invariant culture and added
        ' in document order. For example, a measurement of 12.5 must be written with a period.
        For Each measurementElement In importElement_.SelectNodes("measurement")
            ret.Measurements.AddMeasurement(New Measurement(Decimal.Parse(measurementElement.InnerText, CultureInfo.InvariantCulture)))
        Next measurementElement

        ' Both the import and its measurement collection are cleared, so measurements loaded
        ' through AddMeasurement do not later show up as changes that an update would resend.
        ret.ClearUpdateFlags()
        ret.Measurements.ClearUpdateFlags()
        Return ret
    End Function

    ''' <summary>
    ''' Writes the purchase product variant reference in one of two forms: by variant id, or by
    ''' product id plus attribute values. attrs_ is ignored when usePPVId_ is True.
    ''' </summary>
    Private Sub AppendPPVCommandElements(ByVal ppvParentElement_ As XmlElement, _
                                         ByVal ppvId_ As Integer, _
                                         ByVal productId_ As Integer, _
                                         ByVal attrs_ As ProductAttributeValueContainer, _
                                         ByVal usePPVId_ As Boolean)
        If usePPVId_ Then
            AppendElement(ppvParentElement_, "purchaseProductVariant").SetAttribute("id", ppvId_.ToString)
        Else

            Dim ppElement As XmlElement = AppendElement(ppvParentElement_, "purchaseProductVariantByValues")
            AppendElement(ppElement, "purchaseProduct").SetAttribute("id", productId_.ToString)

            Dim pav As ProductAttributeValue
            For Each pav In attrs_
                ' A value with a positive id is sent by reference. For example, id 7 gives
                ' productAttributeValue id="7". Otherwise the value is described by its type and
                ' its text.
                If pav.ProductAttributeValueId > 0 Then
                    AppendElement(ppElement, "productAttributeValue").SetAttribute("id", pav.ProductAttributeValueId.ToString)
                Else
                    Dim vElement As XmlElement = AppendElement(ppElement, "productAttributeValueValue")
                    ' The attribute type is identified by id when that is positive, otherwise by
                    ' name. For example, type id 3 with value "Red" gives
                    ' productAttributeValueValue with productAttributeType id="3" and value Red.
                    If pav.ProductAttributeTypeId > 0 Then
                        AppendElement(vElement, "productAttributeType").SetAttribute("id", pav.ProductAttributeTypeId.ToString)
                    Else
                        AppendTextElementIfIsValue(vElement, "productAttributeTypeName", pav.ProductAttributeTypeName)
                    End If
                    AppendTextElementIfIsValue(vElement, "value", pav.Value)
                End If
            Next pav

        End If
    End Sub

    ''' <summary>
    ''' Creates an import on the server from a new object (id 0) and writes the assigned import id
    ''' and serial number id back into that same object before returning the import id.
    ''' </summary>
    Public Function CreateSerialNumberImport(ByVal serialNumberImport_ As SerialNumberImport) As Integer
        If serialNumberImport_.SerialNumberImportId <> 0 Then
            Throw New Exception("When creating a serial number import, you must use a new SerialNumberImport object")
        End If

        ValidateConnected()


        Dim cmd As XmlElement = CreateCommandDocument("serialNumberImportCreate", "4")

        Dim imp As XmlElement = AppendElement(cmd, "serialNumberImport")

        ' PrepedToCreateByPVId selects between referencing the variant by id and describing it by
        ' product and attribute values.
        AppendPPVCommandElements(imp, _
                                 serialNumberImport_.PurchaseProductVariantId, _
                                 serialNumberImport_.PurchaseProductId, _
                                 serialNumberImport_.ProductAttributeValues, _
                                 serialNumberImport_.PrepedToCreateByPVId)

        ' Formatting with yyyy-MM-dd sends only the calendar date, so any time-of-day in
        ' CreationDate is dropped.
        If serialNumberImport_.ModifiedCreationDate Then
            AppendTextElementIfIsValue(imp, "creationDate", Format(serialNumberImport_.CreationDate, "yyyy-MM-dd"))
        End If

        If serialNumberImport_.ModifiedQuantity Then
            AppendTextElementIfIsValue(imp, "quantity", serialNumberImport_.Quantity.ToString(CultureInfo.InvariantCulture))
        End If

        ' When the measurement collection is flagged, every measurement is sent again, not only
        ' the changed ones.
        Dim m As Measurement
        If serialNumberImport_.ModifiedMeasurements Then
            For Each m In serialNumberImport_.Measurements
                AppendTextElementIfIsValue(imp, "measurement", m.Value.ToString(CultureInfo.InvariantCulture))
            Next m
        End If

        If serialNumberImport_.ModifiedUnitCost Then
            AppendTextElementIfIsValue(imp, "unitCost", serialNumberImport_.UnitCost.ToString(CultureInfo.InvariantCulture))
        End If

        ' Serial number details are added by the shared helper, which
        ' CreateOrUpdateSerialNumberInventoryAdjustment also uses and whose returned element it
        ' inspects.
        AddUpdateSerialNumberElementsIfNecessary(imp, serialNumberImport_.SerialNumber)

        ' isRemnant is sent as an attribute with "1" or "0", matching how
        ' GetImportFromImportElement reads it back.
        If serialNumberImport_.ModifiedIsRemnant Then
            imp.SetAttribute("isRemnant", IIFG(serialNumberImport_.IsRemnant, "1", "0"))
        End If

        Dim result As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Serial number import create", cmd.OwnerDocument)


        ' The first element under serialNumberImportCreate in the response is taken to be the
        ' created import; its id and its serialNumber child are both dereferenced without checks.
        Dim resElement As XmlElement = DirectCast(result.DocumentElement.SelectSingleNode("serialNumberImportCreate/*"), XmlElement)

        serialNumberImport_.SetSerialNumberImportId(CInt(resElement.GetAttribute("id")))
        Dim serialNumberElement As XmlElement = GetChildElementIfThere(resElement, "serialNumber")

        ' A SerialNumber is created when the caller supplied none, so the server-assigned serial
        ' number id has somewhere to be stored.
        If serialNumberImport_.SerialNumber Is Nothing Then
            serialNumberImport_.SetSerialNumber(New SerialNumber())
        End If
        serialNumberImport_.SerialNumber.SetSerialNumberId(CInt(serialNumberElement.GetAttribute("id")))

        ' Flags are cleared only after the ids are stored. If an earlier step throws, the object
        ' keeps its flags and a retry sends the same fields.
        serialNumberImport_.ClearUpdateFlags()

        Return serialNumberImport_.SerialNumberImportId
    End Function

    ''' <summary>
    ''' Sends only the flagged fields of an existing import, identified by its non-zero id; the
    ''' response is not read.
    ''' </summary>
    Public Sub UpdateSerialNumberImport(ByVal serialNumberImport_ As SerialNumberImport)
        If serialNumberImport_.SerialNumberImportId = 0 Then
            Throw New Exception("When updating a serial number import, you must use a SerialNumberImport object intended for updates.")
        End If

        ValidateConnected()


        Dim cmd As XmlElement = CreateCommandDocument("serialNumberImportUpdate", "4")

        Dim imp As XmlElement = AppendElement(cmd, "serialNumberImport")
        ' The id goes on the import element as an attribute, which is what tells the server which
        ' record to change.
        imp.SetAttribute("id", serialNumberImport_.SerialNumberImportId.ToString)

        If serialNumberImport_.ModifiedCreationDate Then
            AppendTextElementIfIsValue(imp, "creationDate", Format(serialNumberImport_.CreationDate, "yyyy-MM-dd"))
        End If

        If serialNumberImport_.ModifiedQuantity Then
            AppendTextElementIfIsValue(imp, "quantity", serialNumberImport_.Quantity.ToString(CultureInfo.InvariantCulture))
        End If

        Dim m As Measurement
        If serialNumberImport_.ModifiedMeasurements Then
            For Each m In serialNumberImport_.Measurements
                AppendTextElementIfIsValue(imp, "measurement", m.Value.ToString(CultureInfo.InvariantCulture))
            Next m
        End If

        If serialNumberImport_.ModifiedUnitCost Then
            AppendTextElementIfIsValue(imp, "unitCost", serialNumberImport_.UnitCost.ToString(CultureInfo.InvariantCulture))
        End If

        If serialNumberImport_.ModifiedIsRemnant Then
            imp.SetAttribute("isRemnant", IIFG(serialNumberImport_.IsRemnant, "1", "0"))
        End If

        AddUpdateSerialNumberElementsIfNecessary(imp, serialNumberImport_.SerialNumber)


        ' The returned document is discarded, so server-side changes beyond the sent fields are
        ' not reflected in the object.
        ExecuteAndIfNecessaryTraceCommand("Serial number import update", cmd.OwnerDocument)

        ' Cleared after the command returns, so if the call throws, the flags survive and the same
        ' fields are sent again on retry.
        serialNumberImport_.ClearUpdateFlags()
    End Sub

    ''' <summary>
    ''' Single-id wrapper over DeleteSerialNumberImports.
    ''' </summary>
    Public Sub DeleteSerialNumberImport(ByVal serialNumberImportId_ As Integer)
        DeleteSerialNumberImports(New Integer() {serialNumberImportId_})
    End Sub

    ''' <summary>
    ''' Deletion is delegated to the shared DeleteByIds helper, passing the element name and a trace
    ''' label; the two trailing arguments are Nothing.
    ''' </summary>
    Public Sub DeleteSerialNumberImports(ByVal serialNumberImportIds_ As IEnumerable(Of Integer))
        DeleteByIds(serialNumberImportIds_, "serialNumberImport", "Serial Number Import ", Nothing, Nothing)
    End Sub


#End Region

#Region "Serial Number Inventory Adjustments"

    ''' <summary>
    ''' Single-id wrapper that returns Nothing when no adjustment matches.
    ''' </summary>
    Public Function GetSerialNumberInventoryAdjustment(ByVal serialNumberInventoryAdjustmentId_ As Integer) As SerialNumberInventoryAdjustment

        Dim list As List(Of SerialNumberInventoryAdjustment) = GetSerialNumberInventoryAdjustments(New Integer() {serialNumberInventoryAdjustmentId_})
        If list.Count > 0 Then
            Return list(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Same pattern as GetSerialNumberImports: one filter element per id, no request for a Nothing
    ''' or empty sequence, and include "all" so that parsing finds quantity and adjustmentDate.
    ''' </summary>
    Public Function GetSerialNumberInventoryAdjustments(ByVal serialNumberInventoryAdjustmentIds_ As IEnumerable(Of Integer)) As List(Of SerialNumberInventoryAdjustment)

        ValidateConnected()

        Dim ret As New List(Of SerialNumberInventoryAdjustment)

        Dim command As XmlElement
        Dim nothingToSend As Boolean = True

        command = CreateCommandDocument("serialNumberInventoryAdjustmentQuery", "4")
        Dim filter As XmlElement = AppendElement(command, "filter")

        If serialNumberInventoryAdjustmentIds_ IsNot Nothing Then
            Dim id As Integer
            For Each id In serialNumberInventoryAdjustmentIds_
                nothingToSend = False
                AppendElement(filter, "serialNumberInventoryAdjustment").SetAttribute("id", id.ToString)
            Next id
        End If

        Dim adjustmentElement As XmlElement

        If Not nothingToSend Then
            ValidateConnected()

            Dim include As XmlElement = AppendElement(command, "include")
            AppendElement(include, "all")
            Dim result As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Serial number inventory adjustment query", command.OwnerDocument)

            For Each adjustmentElement In result.DocumentElement.SelectNodes("serialNumberInventoryAdjustmentQuery/serialNumberInventoryAdjustment")

                ret.Add(GetSerialNumberInventoryAdjustmentFromInventoryAdjustmentElement(adjustmentElement))

            Next adjustmentElement
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Builds a serial number inventory adjustment from its response element. A missing description
    ''' becomes an empty string, while quantity and adjustmentDate are required.
    ''' </summary>
    Private Function GetSerialNumberInventoryAdjustmentFromInventoryAdjustmentElement(ByVal inventoryAdjustmentElement_ As XmlElement) As SerialNumberInventoryAdjustment

        Dim invAdjId As Integer = CInt(inventoryAdjustmentElement_.GetAttribute("id"))
        Dim description As String = GetTextOfChildIfThere(inventoryAdjustmentElement_, "description", "")
        Dim quantity As Decimal = Decimal.Parse(GetTextOfChildIfThere(inventoryAdjustmentElement_, "quantity", ""), CultureInfo.InvariantCulture)
        ' adjustmentDate and quantity must be present. Decimal.Parse of an empty string and .Value
        ' of an empty date both throw.
        Dim adjustmentDate As DateTime = ParseDate(GetTextOfChildIfThere(inventoryAdjustmentElement_, "adjustmentDate", "")).Value

        ' The nested serialNumber element is parsed by the same routine that serial number imports
        ' use.
        Dim snElement As XmlElement = GetChildElementIfThere(inventoryAdjustmentElement_, "serialNumber")
        Dim sn As SerialNumber = GetSerialNumberFromSerialNumberElement(snElement)

        Dim ret As New SerialNumberInventoryAdjustment(invAdjId, adjustmentDate, quantity, description, sn)
        ret.ClearUpdateFlags()
        Return ret
    End Function

    ''' <summary>
    ''' Rejects objects that already have an id, then delegates to the shared builder in create mode
    ''' and returns the new id.
    ''' </summary>
    Public Function CreateSerialNumberInventoryAdjustment(ByVal serialNumberInventoryAdjustment_ As SerialNumberInventoryAdjustment) As Integer

        If serialNumberInventoryAdjustment_.SerialNumberInventoryAdjustmentId <> 0 Then
            Throw New Exception("When creating a serial number inventory adjustment, you must use a new SerialNumberInventoryAdjustment object")
        End If

        Return CreateOrUpdateSerialNumberInventoryAdjustment(serialNumberInventoryAdjustment_, True)

    End Function

    ''' <summary>
    ''' Rejects objects without an id, then delegates to the shared builder in update mode and
    ''' ignores its return value.
    ''' </summary>
    Public Sub UpdateSerialNumberInventoryAdjustment(ByVal serialNumberInventoryAdjustment_ As SerialNumberInventoryAdjustment)

        If serialNumberInventoryAdjustment_.SerialNumberInventoryAdjustmentId = 0 Then
            Throw New Exception("When updating a serial number inventory adjustment, you must use a SerialNumberInventoryAdjustment object intended to update an adjustment.")
        End If

        CreateOrUpdateSerialNumberInventoryAdjustment(serialNumberInventoryAdjustment_, False)

    End Sub

    ''' <summary>
    ''' Builds and sends either a create or an update command for an adjustment. Create mode always
    ''' names the serial number by id and returns the new adjustment id; update mode names the
    ''' adjustment by id and sends only the serial number details the helper produced.
    ''' </summary>
    Private Function CreateOrUpdateSerialNumberInventoryAdjustment(ByVal serialNumberInventoryAdjustment_ As SerialNumberInventoryAdjustment, _
                                                                   ByVal create_ As Boolean) As Integer

        ValidateConnected()

        ' This one string builds the command name, the trace label and the response XPath. For
        ' example, Create gives serialNumberInventoryAdjustmentCreate in all three places, so they
        ' must stay in step.
        Dim strCreateOrUpdate As String = IIFG(create_, "Create", "Update")

        Dim cmd As XmlElement = CreateCommandDocument("serialNumberInventoryAdjustment" & strCreateOrUpdate, "4")

        Dim sniai As XmlElement = AppendElement(cmd, "serialNumberInventoryAdjustment")
        ' The helper returns the serialNumber element it appended, or Nothing when it appended
        ' none; both branches below depend on that.
        Dim snElement As XmlElement = AddUpdateSerialNumberElementsIfNecessary(sniai, serialNumberInventoryAdjustment_.SerialNumber)

        If create_ Then
            If snElement Is Nothing Then
                snElement = AppendElement(sniai, "serialNumber")
            End If
            ' On create the serial number id is always sent, so SerialNumber must be set on the
            ' object, or this line throws.
            snElement.SetAttribute("id", serialNumberInventoryAdjustment_.SerialNumber.SerialNumberId.ToString)
        Else
            sniai.SetAttribute("id", serialNumberInventoryAdjustment_.SerialNumberInventoryAdjustmentId.ToString)

            ' ChildNodes does not count attributes, so an appended serialNumber with no child
            ' elements is removed. This keeps an update from sending an empty serial number
            ' reference.
            If snElement IsNot Nothing AndAlso snElement.ChildNodes.Count = 0 Then
                sniai.RemoveChild(snElement)
            End If
        End If

        If serialNumberInventoryAdjustment_.ModifiedDescription Then
            AppendTextElementIfIsValue(sniai, "description", serialNumberInventoryAdjustment_.Description)
        End If

        If serialNumberInventoryAdjustment_.ModifiedAdjustmentDate Then
            AppendTextElementIfIsValue(sniai, "adjustmentDate", Format(serialNumberInventoryAdjustment_.AdjustmentDate, "yyyy-MM-dd"))
        End If

        If serialNumberInventoryAdjustment_.ModifiedQuantity Then
            AppendTextElementIfIsValue(sniai, "quantity", serialNumberInventoryAdjustment_.Quantity.ToString(CultureInfo.InvariantCulture))
        End If

        Dim result As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Serial number inventory adjustment " & strCreateOrUpdate, cmd.OwnerDocument)

        ' Only create mode reads this element; in update mode it is looked up but not used.
        Dim resElement As XmlElement = DirectCast(result.DocumentElement.SelectSingleNode("serialNumberInventoryAdjustment" & strCreateOrUpdate & "/*"), XmlElement)

        If create_ Then serialNumberInventoryAdjustment_.SetSerialNumberInventoryAdjustmentId(CInt(resElement.GetAttribute("id")))

        serialNumberInventoryAdjustment_.ClearUpdateFlags()
        ' In update mode execution falls through to End Function, and an Integer function then
        ' returns 0, which UpdateSerialNumberInventoryAdjustment discards.
        If create_ Then Return serialNumberInventoryAdjustment_.SerialNumberInventoryAdjustmentId

    End Function

    Public Sub DeleteSerialNumberInventoryAdjustment(ByVal serialNumberInventoryAdjustmentId_ As Integer)
        DeleteSerialNumberInventoryAdjustments(New Integer() {serialNumberInventoryAdjustmentId_})
    End Sub

    Public Sub DeleteSerialNumberInventoryAdjustments(ByVal serialNumberInventoryAdjustmentIds_ As IEnumerable(Of Integer))
        DeleteByIds(serialNumberInventoryAdjustmentIds_, "serialNumberInventoryAdjustment", "Serial Number Inventory Adjustment", Nothing, Nothing)
    End Sub


#End Region

#Region "Purchase Product Variant Inventory Adjustments"

    ''' <summary>
    ''' Single-id wrapper that returns Nothing when no purchase product variant adjustment matches.
    ''' </summary>
    Public Function GetPurchaseProductVariantInventoryAdjustment(ByVal purchaseProductVariantInventoryAdjustmentId_ As Integer) As PurchaseProductVariantInventoryAdjustment

        Dim list As List(Of PurchaseProductVariantInventoryAdjustment) = GetPurchaseProductVariantInventoryAdjustments(New Integer() {purchaseProductVariantInventoryAdjustmentId_})
        If list.Count > 0 Then
            Return list(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Same query pattern as the serial number adjustments. Here each result carries a
    ''' purchaseProductVariant element instead of a serial number.
    ''' </summary>
    Public Function GetPurchaseProductVariantInventoryAdjustments(ByVal purchaseProductVariantInventoryAdjustmentIds_ As IEnumerable(Of Integer)) As List(Of PurchaseProductVariantInventoryAdjustment)

        ValidateConnected()

        Dim ret As New List(Of PurchaseProductVariantInventoryAdjustment)

        Dim command As XmlElement
        Dim nothingToSend As Boolean = True

        command = CreateCommandDocument("purchaseProductVariantInventoryAdjustmentQuery", "4")
        Dim filter As XmlElement = AppendElement(command, "filter")


        If purchaseProductVariantInventoryAdjustmentIds_ IsNot Nothing Then
            Dim id As Integer
            For Each id In purchaseProductVariantInventoryAdjustmentIds_
                nothingToSend = False
                AppendElement(filter, "purchaseProductVariantInventoryAdjustment").SetAttribute("id", id.ToString)
            Next id
        End If


        Dim adjustmentElement As XmlElement

        If Not nothingToSend Then
            ValidateConnected()
            Dim include As XmlElement = AppendElement(command, "include")
            AppendElement(include, "all")
            Dim result As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Purchase product variant inventory adjustment query", command.OwnerDocument)

            For Each adjustmentElement In result.DocumentElement.SelectNodes("purchaseProductVariantInventoryAdjustmentQuery/purchaseProductVariantInventoryAdjustment")

                ret.Add(GetPurchaseProductVariantInventoryAdjustmentFromInventoryAdjustmentElement(adjustmentElement))

            Next adjustmentElement
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Parses one purchase product variant adjustment; quantity and adjustmentDate are required
    ''' exactly as in the serial number version.
    ''' </summary>
    Private Function GetPurchaseProductVariantInventoryAdjustmentFromInventoryAdjustmentElement(ByVal inventoryAdjustmentElement_ As XmlElement) As PurchaseProductVariantInventoryAdjustment

        Dim purchaseProductVariantInventoryAdjustmentId As Integer = CInt(inventoryAdjustmentElement_.GetAttribute("id"))
        Dim description As String = GetTextOfChildIfThere(inventoryAdjustmentElement_, "description", "")
        Dim quantity As Decimal = Decimal.Parse(GetTextOfChildIfThere(inventoryAdjustmentElement_, "quantity", ""), CultureInfo.InvariantCulture)
        Dim adjustmentDate As DateTime = ParseDate(GetTextOfChildIfThere(inventoryAdjustmentElement_, "adjustmentDate", "")).Value

        Dim productVariantElement As XmlElement = GetChildElementIfThere(inventoryAdjustmentElement_, "purchaseProductVariant")

        ' The variant parser returns the general ProductVariant type. The DirectCast at
        ' construction throws InvalidCastException if the element does not yield a
        ' PurchaseProductVariant.
        Dim productVariant As ProductVariant = GetProductVariantFromPVElement(productVariantElement, True)

        Dim ret As New PurchaseProductVariantInventoryAdjustment(purchaseProductVariantInventoryAdjustmentId, _
                                                         adjustmentDate, quantity, description, _
                                                         DirectCast(productVariant, PurchaseProductVariant))

        ret.ClearUpdateFlags()

        Return ret
    End Function

    ''' <summary>
    ''' Rejects objects that already have an id and delegates in create mode, returning the id
    ''' produced there.
    ''' </summary>
    Public Function CreatePurchaseProductVariantInventoryAdjustment(ByVal purchaseProductVariantInventoryAdjustment_ As PurchaseProductVariantInventoryAdjustment) As Integer

        If purchaseProductVariantInventoryAdjustment_.PurchaseProductVariantInventoryAdjustmentId <> 0 Then
            Throw New Exception("When creating a purchase product variant inventory adjustment, you must use a new PurchaseProductVariantInventoryAdjustment object")
        End If

        Return CreateOrUpdatePurchaseProductVariantInventoryAdjustment(purchaseProductVariantInventoryAdjustment_, True)

    End Function

    ''' <summary>
    ''' Rejects objects without an id and delegates in update mode, discarding any return value.
    ''' </summary>
    Public Sub UpdatePurchaseProductVariantInventoryAdjustment(ByVal purchaseProductVariantInventoryAdjustment_ As PurchaseProductVariantInventoryAdjustment)

        If purchaseProductVariantInventoryAdjustment_.PurchaseProductVariantInventoryAdjustmentId = 0 Then
            Throw New Exception("When updating a purchase product variant inventory adjustment, you must use a PurchaseProductVariantInventoryAdjustment object intended to update an adjustment.")
        End If

        CreateOrUpdatePurchaseProductVariantInventoryAdjustment(purchaseProductVariantInventoryAdjustment_, False)

    End Sub

#End Region

End Class
