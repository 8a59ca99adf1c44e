' Builds XML command documents for purchase order receipts, unreceived serial numbers and serial
' numbers, sends them through ExecuteAndIfNecessaryTraceCommand and turns the XML replies back
' into objects. Queries and deletes put one element per id into the command and skip the round
' trip when no id is given. Creates tag each element with its list index as requestId, so reply
' elements can be matched to the objects that asked for them. Creates and updates send only fields
' whose Modified flags are set, and objects built from a reply have their update flags cleared, so
' a later update sends only new changes. AddUpdateSerialNumberElementsIfNecessary is shared by
' every create and update path to nest serial number changes.
Imports System.Xml

Partial Public Class Connection

#Region "Functions for getting unreceived serial numbers"
    ''' <summary>
    ''' Queries either purchase order receipts or unreceived serial numbers, depending on receipts_,
    ''' filtering by any mix of their own ids, purchase order ids and purchase order line ids; any
    ''' of the three lists may be Nothing. Each result is a PurchaseOrderReceipt or an
    ''' UnreceivedSerialNumber typed as Object, so callers must cast. If every list is Nothing or
    ''' empty, no connection check or query happens and an empty list is returned.
    ''' </summary>
    Friend Function GetPurchaseOrderReceiptsOrUnreceivedSerialNumbers(ByVal porOrUSNIds_ As IEnumerable(Of Integer), ByVal purchaseOrderIds_ As IEnumerable(Of Integer), ByVal purchaseOrderLineIds_ As IEnumerable(Of Integer), ByVal receipts_ As Boolean) As List(Of Object)

        Dim result = New List(Of Object)

        ' The same tag drives the command name, the filter elements for own ids and the reply
        ' path. For receipts the command is purchaseOrderReceiptQuery, and each receipt id becomes
        ' a purchaseOrderReceipt filter element.
        Dim firstTagname As String = IIFG(Of String)(receipts_, "purchaseOrderReceipt", "unreceivedSerialNumber")

        Dim porOrUSNId As Integer
        Dim purchaseOrderId As Integer
        Dim purchaseOrderLineId As Integer
        ' Stays True until any id is appended to the filter; it gates both the connection check
        ' and the query below.
        Dim nothingToSend As Boolean = True

        Dim commandDoc As Xml.XmlElement = CreateCommandDocument(firstTagname & "Query", "4")
        Dim filterElement As XmlElement = AppendElement(commandDoc, "filter")

        If porOrUSNIds_ IsNot Nothing Then
            For Each porOrUSNId In porOrUSNIds_
                nothingToSend = False
                AppendElement(filterElement, firstTagname).SetAttribute("id", porOrUSNId.ToString())
            Next
        End If
        If purchaseOrderIds_ IsNot Nothing Then
            For Each purchaseOrderId In purchaseOrderIds_
                nothingToSend = False
                AppendElement(filterElement, "purchaseOrder").SetAttribute("id", purchaseOrderId.ToString())
            Next
        End If
        If purchaseOrderLineIds_ IsNot Nothing Then
            For Each purchaseOrderLineId In purchaseOrderLineIds_
                nothingToSend = False
                AppendElement(filterElement, "purchaseOrderLine").SetAttribute("id", purchaseOrderLineId.ToString())
            Next
        End If
        If Not nothingToSend Then
            ' The connection is only checked once there is something to send, so a call with only
            ' empty lists works even when not connected.
            ValidateConnected()
            Dim includeElement As XmlElement = AppendElement(commandDoc, "include")
            AppendElement(includeElement, "all")
            Dim resultsDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand(firstTagname & " query", commandDoc.OwnerDocument)

            Dim porOrUSNElement As XmlElement
            ' The reply path is relative to the reply's document element, for example
            ' purchaseOrderReceiptQuery/purchaseOrderReceipt, so elements outside that wrapper are
            ' ignored.
            For Each porOrUSNElement In resultsDoc.DocumentElement.SelectNodes(firstTagname & "Query/" & firstTagname)
                result.Add(GetPurchaseOrderReceiptOrUnreceivedSerialNumberFromElement(porOrUSNElement, receipts_))
            Next
        End If

        Return result
    End Function
    ''' <summary>
    ''' Turns one reply element into a PurchaseOrderReceipt when receipt_ is True, else into an
    ''' UnreceivedSerialNumber. Both share the readings of id, purchase order, line, quantity and
    ''' serial number; only receipts read a delivery date.
    ''' </summary>
    Private Function GetPurchaseOrderReceiptOrUnreceivedSerialNumberFromElement(ByVal porOrUSNElement_ As XmlElement, ByVal receipt_ As Boolean) As Object
        Dim purchaseOrderReceiptId As Integer = CInt(porOrUSNElement_.GetAttribute("id"))
        Dim purchaseOrderId As Integer
        Dim purchaseOrderLineId As Integer

        ' The purchase order and line ids come from the id attribute of those child elements;
        ' .Value throws if either is read as no value, so the reply must carry both.
        purchaseOrderId = GetNullableIntFromAttribute(porOrUSNElement_, "id", True, "purchaseOrder").Value
        purchaseOrderLineId = GetNullableIntFromAttribute(porOrUSNElement_, "id", True, "purchaseOrderLine").Value

        ' The reply must carry quantity, because the empty default given to Decimal.Parse cannot be
        ' converted.
        Dim quantity As Decimal = Decimal.Parse(GetTextOfChildIfThere(porOrUSNElement_, "quantity", ""), CultureInfo.InvariantCulture)
        Dim deliveryDate As Date
        ' Only receipts have a delivery date; for unreceived serial numbers deliveryDate keeps the
        ' default Date and is not passed on. For receipts, .Value means the reply must hold a
        ' parseable deliveryDate.
        If receipt_ Then
            deliveryDate = ParseDate(GetTextOfChildIfThere(porOrUSNElement_, "deliveryDate", "")).Value
        End If
        Dim serialNumber As SerialNumber = Nothing
        Dim serialNumberElement As Xml.XmlElement = GetChildElementIfThere(porOrUSNElement_, "serialNumber")
        ' A missing serialNumber child leaves serialNumber as Nothing rather than failing.
        If serialNumberElement IsNot Nothing Then
            serialNumber = GetSerialNumberFromSerialNumberElement(serialNumberElement)
        End If

        Dim jto As JTObject
        If receipt_ Then
            jto = New PurchaseOrderReceipt(purchaseOrderReceiptId, purchaseOrderId, purchaseOrderLineId, quantity, deliveryDate, serialNumber)
        Else
            jto = New UnreceivedSerialNumber(purchaseOrderReceiptId, purchaseOrderId, purchaseOrderLineId, quantity, serialNumber)
        End If

        ' Construction may set the object's Modified flags; clearing them means a later Update
        ' call sends only the fields the caller changes after loading.
        jto.ClearUpdateFlags()
        Return jto
    End Function
#End Region

#Region "Delete functions"
    ''' <summary>
    ''' Single-id wrapper; retainUnreceivedSerialNumbers_ is passed through unchanged.
    ''' </summary>
    Public Sub DeletePurchaseOrderReceipt(ByVal purchaseOrderReceiptId_ As Integer, Optional ByVal retainUnreceivedSerialNumbers_ As Boolean = False)
        DeletePurchaseOrderReceipts(New Integer() {purchaseOrderReceiptId_}, retainUnreceivedSerialNumbers_)
    End Sub
    ''' <summary>
    ''' When retainUnreceivedSerialNumbers_ is True, the delete command element gets
    ''' retainUnreceivedSerialNumbers="1". When it is False, both name and value are Nothing, so
    ''' DeleteByIds adds no attribute at all.
    ''' </summary>
    Public Sub DeletePurchaseOrderReceipts(ByVal purchaseOrderReceiptIds_ As IEnumerable(Of Integer), Optional ByVal retainUnreceivedSerialNumbers_ As Boolean = False)
        DeleteByIds(Of Integer)(purchaseOrderReceiptIds_, "purchaseOrderReceipt", "Purchase Order Receipt",
                                IIFG(Of String)(retainUnreceivedSerialNumbers_, "retainUnreceivedSerialNumbers", Nothing),
                                IIFG(Of String)(retainUnreceivedSerialNumbers_, "1", Nothing))
    End Sub
    Public Sub DeleteUnreceivedSerialNumber(ByVal unreceivedSerialNumberId_ As Integer)
        DeleteUnreceivedSerialNumbers(New Integer() {unreceivedSerialNumberId_})
    End Sub
    ''' <summary>
    ''' Goes through DeleteByIds with no command attribute, so an empty or Nothing id list sends
    ''' nothing.
    ''' </summary>
    Public Sub DeleteUnreceivedSerialNumbers(ByVal unreceivedSerialNumberIds_ As IEnumerable(Of Integer))
        DeleteByIds(Of Integer)(unreceivedSerialNumberIds_, "unreceivedSerialNumber", "Unreceived Serial Number")
    End Sub
#End Region
#Region "Create functions"
    ''' <summary>
    ''' Creates receipts by purchase order id; the reply may hold several receipts for this one
    ''' request, and all of them are returned.
    ''' </summary>
    Public Function CreatePurchaseOrderReceiptsForPurchaseOrder(ByVal purchaseOrderId_ As Integer) As List(Of PurchaseOrderReceipt)
        Return CreatePurchaseOrderReceipts(New PurchaseOrderReceipt(purchaseOrderId_, PurchaseOrderReceipt.IdType_Enum.PurchaseOrder_IdType))
    End Function
    Public Function CreatePurchaseOrderReceiptsForPurchaseOrderLine(ByVal purchaseOrderLineId_ As Integer) As List(Of PurchaseOrderReceipt)
        Return CreatePurchaseOrderReceipts(New PurchaseOrderReceipt(purchaseOrderLineId_, PurchaseOrderReceipt.IdType_Enum.PurchaseOrderLine_IdType))
    End Function
    Public Function CreatePurchaseOrderReceiptsForPurchaseOrderLines(ByVal purchaseOrderLineIds_ As IEnumerable(Of Integer)) As List(Of PurchaseOrderReceipt)
        Return CreatePurchaseOrderReceipts(CreateListOfPORs(purchaseOrderLineIds_, PurchaseOrderReceipt.IdType_Enum.PurchaseOrderLine_IdType))
    End Function
    Public Function CreatePurchaseOrderReceiptsForUnreceivedSerialNumbers(ByVal unreceivedSerialNumberIds_ As IEnumerable(Of Integer)) As List(Of PurchaseOrderReceipt)
        Return CreatePurchaseOrderReceipts(CreateListOfPORs(unreceivedSerialNumberIds_, PurchaseOrderReceipt.IdType_Enum.UnreceivedSerialNumber_IdType))
    End Function
    ''' <summary>
    ''' Wraps each id in a request-only PurchaseOrderReceipt of the given id type, keeping input
    ''' order. ids_ must not be Nothing, since For Each over Nothing throws.
    ''' </summary>
    Private Function CreateListOfPORs(ByVal ids_ As IEnumerable(Of Integer), ByVal idType_ As PurchaseOrderReceipt.IdType_Enum) As List(Of PurchaseOrderReceipt)
        Dim result = New List(Of PurchaseOrderReceipt)
        For Each id_ As Integer In ids_
            result.Add(New PurchaseOrderReceipt(id_, idType_))
        Next
        Return result
    End Function
    Public Function CreatePurchaseOrderReceipts(ByVal purchaseOrderReceipt_ As PurchaseOrderReceipt) As List(Of PurchaseOrderReceipt)
        Return CreatePurchaseOrderReceipts(New PurchaseOrderReceipt() {purchaseOrderReceipt_})
    End Function
    ''' <summary>
    ''' Sends one create command for all requests and maps reply elements back through requestId.
    ''' Requests made by unreceived serial number, or by line with a SerialNumber, are updated in
    ''' place and returned. Other requests can give rise to several receipts, so fresh objects are
    ''' returned, and the request object gets the id and serial number of the last reply for it.
    ''' </summary>
    Public Function CreatePurchaseOrderReceipts(ByVal purchaseOrderReceipts_ As IEnumerable(Of PurchaseOrderReceipt)) As List(Of PurchaseOrderReceipt)
        ValidateConnected()
        Dim receiptsToCreate_ As New List(Of PurchaseOrderReceipt)
        Dim porReceipt_ As PurchaseOrderReceipt
        For Each porReceipt_ In purchaseOrderReceipts_
            ' Only the three supported id types are sent; any other request is dropped here, so
            ' each requestId indexes receiptsToCreate_, not the caller's sequence.
            If porReceipt_.IdTypeUsedAtCreation = PurchaseOrderReceipt.IdType_Enum.PurchaseOrder_IdType Or porReceipt_.IdTypeUsedAtCreation = PurchaseOrderReceipt.IdType_Enum.PurchaseOrderLine_IdType Or porReceipt_.IdTypeUsedAtCreation = PurchaseOrderReceipt.IdType_Enum.UnreceivedSerialNumber_IdType Then
                receiptsToCreate_.Add(porReceipt_)
            End If
        Next
        Dim commandDoc As Xml.XmlElement = CreateCommandDocument("purchaseOrderReceiptCreate", "4")
        Dim i_ As Integer
        Dim purchaseOrderReceiptElement As XmlElement
        ' receiptsToCreate_ is walked by index, not For Each, because the index itself becomes the
        ' requestId.
        For i_ = 0 To receiptsToCreate_.Count - 1
            porReceipt_ = receiptsToCreate_(i_)
            purchaseOrderReceiptElement = AppendElement(commandDoc, "purchaseOrderReceipt")
            purchaseOrderReceiptElement.SetAttribute("requestId", i_.ToString())
            ' The id type picks which single parent reference is sent. Anything not by serial
            ' number or by line falls to the purchase order branch, which after the filter above
            ' can only be PurchaseOrder_IdType.
            If porReceipt_.IdTypeUsedAtCreation = PurchaseOrderReceipt.IdType_Enum.UnreceivedSerialNumber_IdType Then
                AppendElement(purchaseOrderReceiptElement, "unreceivedSerialNumber").SetAttribute("id", porReceipt_.UnreceivedSerialNumberId.ToString())
            ElseIf porReceipt_.IdTypeUsedAtCreation = PurchaseOrderReceipt.IdType_Enum.PurchaseOrderLine_IdType Then
                AppendElement(purchaseOrderReceiptElement, "purchaseOrderLine").SetAttribute("id", porReceipt_.PurchaseOrderLineId.ToString())
            Else
                AppendElement(purchaseOrderReceiptElement, "purchaseOrder").SetAttribute("id", porReceipt_.PurchaseOrderId.ToString())
            End If
            ' Unlike the update path, this runs whenever SerialNumber is set, regardless of
            ' ModifiedSerialNumber; with no SerialNumber nothing is added.
            AddUpdateSerialNumberElementsIfNecessary(purchaseOrderReceiptElement, porReceipt_.SerialNumber)
            If porReceipt_.ModifiedQuantity Then
                AppendTextElementIfIsValue(purchaseOrderReceiptElement, "quantity", porReceipt_.Quantity.ToString(CultureInfo.InvariantCulture))
            End If
            If porReceipt_.ModifiedDeliveryDate Then
                ' Dates go as a four-digit year, two-digit month and two-digit day joined by
                ' hyphens, with no time part.
                AppendTextElementIfIsValue(purchaseOrderReceiptElement, "deliveryDate", Format(porReceipt_.DeliveryDate, "yyyy-MM-dd"))
            End If
        Next
        Dim resultsDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Purchase Order Receipt create", commandDoc.OwnerDocument)

        Dim indexToReceipt_ As Dictionary(Of Integer, PurchaseOrderReceipt) = New Dictionary(Of Integer, PurchaseOrderReceipt)
        Dim result As New List(Of PurchaseOrderReceipt)
        Dim resultReceipt As PurchaseOrderReceipt

        For Each purchaseOrderReceiptElement In resultsDoc.DocumentElement.SelectNodes("purchaseOrderReceiptCreate/purchaseOrderReceipt")
            Dim recordIndex_ As Integer
            Dim purchaseOrderReceiptId_ As Integer

            Console.WriteLine("Got a PORelement.")
            purchaseOrderReceiptId_ = CInt(purchaseOrderReceiptElement.GetAttribute("id"))
            recordIndex_ = CInt(purchaseOrderReceiptElement.GetAttribute("requestId"))
            ' requestId points back into receiptsToCreate_; a requestId outside its range throws
            ' ArgumentOutOfRangeException.
            porReceipt_ = receiptsToCreate_.Item(recordIndex_)
            Dim serialNumberId As Integer?
            ' The serial number id is read from the serialNumber child and may be absent; HasValue
            ' is checked below before it is used.
            serialNumberId = GetNullableIntFromAttribute(purchaseOrderReceiptElement, "id", False, "serialNumber")
            ' These two cases are treated as one reply per request, and the request object itself
            ' gets the new ids. For example, a line request carrying a SerialNumber, with reply id
            ' 57 and serial number id 9, becomes receipt 57 whose SerialNumber has id 9.
            If porReceipt_.IdTypeUsedAtCreation = PurchaseOrderReceipt.IdType_Enum.UnreceivedSerialNumber_IdType Or (porReceipt_.IdTypeUsedAtCreation = PurchaseOrderReceipt.IdType_Enum.PurchaseOrderLine_IdType And porReceipt_.SerialNumber IsNot Nothing) Then
                porReceipt_.SetPurchaseOrderReceiptId(purchaseOrderReceiptId_)
                If serialNumberId.HasValue Then
                    ' When the request had no SerialNumber object, a new one holding only the id
                    ' is attached; otherwise the existing object keeps its fields and gains the
                    ' id.
                    If porReceipt_.SerialNumber Is Nothing Then
                        porReceipt_.SetSerialNumber(New SerialNumber(serialNumberId.Value))
                    Else
                        porReceipt_.SerialNumber.SetSerialNumberId(serialNumberId.Value)
                    End If
                End If
            Else
                If serialNumberId.HasValue Then
                    ' Other requests get a new receipt object built from the reply id and the
                    ' request's purchase order, line and delivery date, with quantity 0 and a
                    ' serial number holding only the reply's id when one is present.
                    porReceipt_ = New PurchaseOrderReceipt(purchaseOrderReceiptId_, porReceipt_.PurchaseOrderId, porReceipt_.PurchaseOrderLineId, 0, porReceipt_.DeliveryDate, New SerialNumber(serialNumberId.Value))
                Else
                    porReceipt_ = New PurchaseOrderReceipt(purchaseOrderReceiptId_, porReceipt_.PurchaseOrderId, porReceipt_.PurchaseOrderLineId, 0, porReceipt_.DeliveryDate, Nothing)
                End If
                ' Replacing the entry means the last reply element for each requestId wins; with
                ' three replies for request 0, the third is kept.
                If indexToReceipt_.ContainsKey(recordIndex_) Then
                    indexToReceipt_.Remove(recordIndex_)
                End If
                indexToReceipt_.Add(recordIndex_, porReceipt_)
            End If
            ' Whichever object was chosen is returned and has its flags cleared, including request
            ' objects updated in place.
            result.Add(porReceipt_)
            porReceipt_.ClearUpdateFlags()
        Next
        Dim index_ As Integer
        ' Writes the last reply's receipt id and serial number back onto each request that
        ' produced new objects, so the caller's request also holds a created id.
        For Each index_ In indexToReceipt_.Keys
            porReceipt_ = receiptsToCreate_(index_)
            resultReceipt = indexToReceipt_(index_)
            porReceipt_.SetPurchaseOrderReceiptId(resultReceipt.PurchaseOrderReceiptId)
            porReceipt_.SetSerialNumber(resultReceipt.SerialNumber)
        Next
        Return result
    End Function
#End Region
#Region "Update functions"
    Public Sub UpdatePurchaseOrderReceipt(ByVal purchaseOrderReceipt_ As PurchaseOrderReceipt)
        UpdatePurchaseOrderReceipts(New PurchaseOrderReceipt() {purchaseOrderReceipt_})
    End Sub
    ''' <summary>
    ''' Sends one update element per receipt, keyed by its PurchaseOrderReceiptId and carrying only
    ''' the fields whose Modified flags are set; the flags are not cleared here. An element holding
    ''' only the id is still sent when nothing changed.
    ''' </summary>
    Public Sub UpdatePurchaseOrderReceipts(ByVal purchaseOrderReceipts_ As IEnumerable(Of PurchaseOrderReceipt))
        ValidateConnected()
        Dim commandDoc As Xml.XmlElement = CreateCommandDocument("purchaseOrderReceiptUpdate", "4")
        Dim purchaseOrderReceipt_ As PurchaseOrderReceipt
        Dim purchaseOrderReceiptElement As XmlElement
        For Each purchaseOrderReceipt_ In purchaseOrderReceipts_
            purchaseOrderReceiptElement = AppendElement(commandDoc, "purchaseOrderReceipt")
            purchaseOrderReceiptElement.SetAttribute("id", purchaseOrderReceipt_.PurchaseOrderReceiptId.ToString())
            If purchaseOrderReceipt_.ModifiedSerialNumber Then
                AddUpdateSerialNumberElementsIfNecessary(purchaseOrderReceiptElement, purchaseOrderReceipt_.SerialNumber)
            End If
            If purchaseOrderReceipt_.ModifiedQuantity Then
                AppendTextElementIfIsValue(purchaseOrderReceiptElement, "quantity", purchaseOrderReceipt_.Quantity.ToString(CultureInfo.InvariantCulture))
            End If
            If purchaseOrderReceipt_.ModifiedDeliveryDate Then
                AppendTextElementIfIsValue(purchaseOrderReceiptElement, "deliveryDate", Format(purchaseOrderReceipt_.DeliveryDate, "yyyy-MM-dd"))
            End If

        Next
        ExecuteAndIfNecessaryTraceCommand("Purchase Order Receipt update", commandDoc.OwnerDocument)

    End Sub
    ''' <summary>
    ''' Appends a serialNumber element under the given parent, holding only the changed description,
    ''' batch number, name and inventory location, plus whatever
    ''' AddCustomFieldsUpdateOrCreationElement adds for custom fields. Returns that element, or
    ''' Nothing when serialNumber_ is Nothing, in which case nothing is appended.
    ''' </summary>
    Private Function AddUpdateSerialNumberElementsIfNecessary(ByVal serialNumberElementParent_ As XmlElement, ByVal serialNumber_ As SerialNumber) As Xml.XmlElement
        Dim serialNumberElement As XmlElement = Nothing
        If serialNumber_ IsNot Nothing Then
            serialNumberElement = AppendElement(serialNumberElementParent_, "serialNumber")

            If serialNumber_.ModifiedDescription Then
                AppendObjectAsTextElement(serialNumberElement, "description", serialNumber_.Description, True)
            End If
            If serialNumber_.ModifiedBatchNumber Then
                AppendObjectAsTextElement(serialNumberElement, "batchNumber", serialNumber_.BatchNumber, True)
            End If
            If serialNumber_.ModifiedSerialNumberName Then
                AppendObjectAsTextElement(serialNumberElement, "name", serialNumber_.SerialNumberName, True)
            End If
            If serialNumber_.ModifiedInventoryLocation Then
                ' When the location was changed but InventoryLocationId is Nothing, an
                ' inventoryLocation element with no id is still sent.
                Dim invLocationElement = AppendElement(serialNumberElement, "inventoryLocation")
                If serialNumber_.InventoryLocationId IsNot Nothing Then
                    invLocationElement.SetAttribute("id", serialNumber_.InventoryLocationId.ToString())
                End If
            End If
            AddCustomFieldsUpdateOrCreationElement(serialNumberElement, serialNumber_.CustomFieldValues, "serialNumber")
        End If
        Return serialNumberElement
    End Function
#End Region
#Region "Create functions"
    Public Function CreateUnreceivedSerialNumbers(ByVal purchaseOrderProductLineId_ As Integer) As List(Of UnreceivedSerialNumber)
        Return CreateUnreceivedSerialNumbers(New UnreceivedSerialNumber(purchaseOrderProductLineId_))
    End Function
    Public Function CreateUnreceivedSerialNumbers(ByVal unreceivedSerialNumber_ As UnreceivedSerialNumber) As List(Of UnreceivedSerialNumber)
        Return CreateUnreceivedSerialNumbers(New UnreceivedSerialNumber() {unreceivedSerialNumber_})
    End Function
    ''' <summary>
    ''' Unlike receipt creation, every request is sent with no id-type filter, each under its
    ''' purchase order line. The reply must give a serial number id for every element. Requests
    ''' without a SerialNumber get new result objects whose ids are then copied back; requests that
    ''' have one are updated in place.
    ''' </summary>
    Public Function CreateUnreceivedSerialNumbers(ByVal unreceivedSerialNumbers_ As IEnumerable(Of UnreceivedSerialNumber)) As List(Of UnreceivedSerialNumber)
        ValidateConnected()
        Dim unreceivedSerialNumbersToCreate_ As New List(Of UnreceivedSerialNumber)
        Dim usn_ As UnreceivedSerialNumber
        For Each usn_ In unreceivedSerialNumbers_
            unreceivedSerialNumbersToCreate_.Add(usn_)
        Next
        Dim commandDoc As Xml.XmlElement = CreateCommandDocument("unreceivedSerialNumberCreate", "4")
        Dim i_ As Integer
        Dim unreceivedSerialNumberElement As XmlElement
        For i_ = 0 To unreceivedSerialNumbersToCreate_.Count - 1
            usn_ = unreceivedSerialNumbersToCreate_(i_)
            unreceivedSerialNumberElement = AppendElement(commandDoc, "unreceivedSerialNumber")
            ' requestId is the index into unreceivedSerialNumbersToCreate_ and is used to find the
            ' request object again when the reply comes back.
            unreceivedSerialNumberElement.SetAttribute("requestId", i_.ToString())
            ' Only PurchaseOrderLineId is sent as the parent; PurchaseOrderId is only carried into
            ' objects built from the reply.
            AppendElement(unreceivedSerialNumberElement, "purchaseOrderLine").SetAttribute("id", usn_.PurchaseOrderLineId.ToString())

            AddUpdateSerialNumberElementsIfNecessary(unreceivedSerialNumberElement, usn_.SerialNumber)
            If usn_.ModifiedQuantity Then
                AppendTextElementIfIsValue(unreceivedSerialNumberElement, "quantity", usn_.Quantity.ToString(CultureInfo.InvariantCulture))
            End If
        Next
        Dim resultsDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Unreceived Serial Number create", commandDoc.OwnerDocument)

        Dim indexToUsn_ As Dictionary(Of Integer, UnreceivedSerialNumber) = New Dictionary(Of Integer, UnreceivedSerialNumber)
        Dim result As New List(Of UnreceivedSerialNumber)
        Dim resultUsn As UnreceivedSerialNumber

        For Each unreceivedSerialNumberElement In resultsDoc.DocumentElement.SelectNodes("unreceivedSerialNumberCreate/unreceivedSerialNumber")
            Dim recordIndex_ As Integer
            Dim unreceivedSerialNumberId_ As Integer
            Dim serialNumberId_ As Integer

            unreceivedSerialNumberId_ = CInt(unreceivedSerialNumberElement.GetAttribute("id"))
            recordIndex_ = CInt(unreceivedSerialNumberElement.GetAttribute("requestId"))
            usn_ = unreceivedSerialNumbersToCreate_.Item(recordIndex_)
            Dim serialNumberId As Integer?
            ' Here the third argument is True and .Value is taken, so a reply element without a
            ' serial number id fails, unlike the receipt create path.
            serialNumberId = GetNullableIntFromAttribute(unreceivedSerialNumberElement, "id", True, "serialNumber")
            serialNumberId_ = serialNumberId.Value
            ' With no SerialNumber on the request, a fresh object is built with quantity 0 and a
            ' serial number holding only the id. It is recorded by index, so the last reply for
            ' that index is copied back below.
            If usn_.SerialNumber Is Nothing Then
                usn_ = New UnreceivedSerialNumber(unreceivedSerialNumberId_, usn_.PurchaseOrderId, usn_.PurchaseOrderLineId, 0, New SerialNumber(serialNumberId_))
                If indexToUsn_.ContainsKey(recordIndex_) Then
                    indexToUsn_.Remove(recordIndex_)
                End If
                indexToUsn_.Add(recordIndex_, usn_)
            Else
                ' A request that already carried a SerialNumber receives both new ids in place and
                ' keeps its other fields.
                usn_.SetUnreceivedSerialNumberId(unreceivedSerialNumberId_)
                usn_.SerialNumber.SetSerialNumberId(serialNumberId_)
            End If
            result.Add(usn_)
            usn_.ClearUpdateFlags()
        Next
        Dim index_ As Integer
        ' Copies the unreceived serial number id and the new SerialNumber onto the caller's
        ' request objects.
        For Each index_ In indexToUsn_.Keys
            usn_ = unreceivedSerialNumbersToCreate_(index_)
            resultUsn = indexToUsn_(index_)
            usn_.SetUnreceivedSerialNumberId(resultUsn.UnreceivedSerialNumberId)
            usn_.SetSerialNumber(resultUsn.SerialNumber)
        Next
        Return result
    End Function
#End Region
#Region "Update functions"
    Public Sub UpdateUnreceivedSerialNumber(ByVal unreceivedSerialNumber_ As UnreceivedSerialNumber)
        UpdateUnreceivedSerialNumbers(New UnreceivedSerialNumber() {unreceivedSerialNumber_})
    End Sub
    ''' <summary>
    ''' Same pattern as the receipt update: one element per item keyed by id, with serial number and
    ''' quantity sent only when their flags are set; there is no delivery date.
    ''' </summary>
    Public Sub UpdateUnreceivedSerialNumbers(ByVal unreceivedSerialNumbers_ As IEnumerable(Of UnreceivedSerialNumber))
        ValidateConnected()
        Dim commandDoc As Xml.XmlElement = CreateCommandDocument("unreceivedSerialNumberUpdate", "4")
        Dim unreceivedSerialNumber_ As UnreceivedSerialNumber
        Dim unreceivedSerialNumberElement As XmlElement
        For Each unreceivedSerialNumber_ In unreceivedSerialNumbers_
            unreceivedSerialNumberElement = AppendElement(commandDoc, "unreceivedSerialNumber")
            unreceivedSerialNumberElement.SetAttribute("id", unreceivedSerialNumber_.UnreceivedSerialNumberId.ToString())
            If unreceivedSerialNumber_.ModifiedSerialNumber Then
                AddUpdateSerialNumberElementsIfNecessary(unreceivedSerialNumberElement, unreceivedSerialNumber_.SerialNumber)
            End If
            If unreceivedSerialNumber_.ModifiedQuantity Then
                AppendTextElementIfIsValue(unreceivedSerialNumberElement, "quantity", unreceivedSerialNumber_.Quantity.ToString(CultureInfo.InvariantCulture))
            End If
        Next
        ExecuteAndIfNecessaryTraceCommand("Unreceived Serial Number update", commandDoc.OwnerDocument)

    End Sub
#End Region


#Region "Generic Delete function"
    ''' <summary>
    ''' Builds one tag-plus-Delete command with an id element per id, using ToString for any id
    ''' type. The optional command attribute is set only when its name is non-empty, and a Nothing
    ''' value is written as an empty string. The connection check and the call happen only when at
    ''' least one id was appended.
    ''' </summary>
    Private Sub DeleteByIds(Of T)(ByVal ids_ As IEnumerable(Of T), ByVal xmlTagName_ As String, ByVal descriptiveName_ As String, Optional commandAttributeName_ As String = Nothing, Optional ByVal commandAttributeValue_ As String = Nothing)
        Dim commandDoc As Xml.XmlElement = CreateCommandDocument(xmlTagName_ & "Delete", "4")
        If commandAttributeName_ IsNot Nothing AndAlso commandAttributeName_.Length > 0 Then
            If commandAttributeValue_ Is Nothing Then commandAttributeValue_ = ""
            commandDoc.SetAttribute(commandAttributeName_, commandAttributeValue_)
        End If
        Dim id_ As T
        Dim deleteRecords As Boolean = False
        If ids_ IsNot Nothing Then
            For Each id_ In ids_
                AppendElement(commandDoc, xmlTagName_).SetAttribute("id", id_.ToString())
                deleteRecords = True
            Next
        End If
        If deleteRecords Then
            ValidateConnected()
            ExecuteAndIfNecessaryTraceCommand(descriptiveName_ & " delete", commandDoc.OwnerDocument)
        End If
    End Sub
#End Region
#Region "Serial Number Get functions"
    ''' <summary>
    ''' Returns the first serial number from a one-id query, or Nothing when the reply has none.
    ''' </summary>
    Public Function GetSerialNumber(ByVal serialNumberId_ As Integer) As SerialNumber
        Dim serialNumbers As List(Of SerialNumber) = GetSerialNumbers(New Integer() {serialNumberId_})
        If serialNumbers.Count = 0 Then
            Return Nothing
        Else
            Return serialNumbers(0)
        End If
    End Function
    Public Function GetSerialNumbers(ByVal serialNumberIds_ As IEnumerable(Of Integer)) As List(Of SerialNumber)
        Return GetSerialNumbers(serialNumberIds_, True, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Filter-mode entry. serialNumberFilter_ must not be Nothing, because its filter lists are
    ''' read directly, while pagingOptions_ may be Nothing.
    ''' </summary>
    Public Function GetSerialNumbers(ByVal serialNumberFilter_ As SerialNumberFilter, ByVal pagingOptions_ As PagingOptions) As List(Of SerialNumber)
        Return GetSerialNumbers(Nothing, False, serialNumberFilter_, pagingOptions_)
    End Function
    ''' <summary>
    ''' Shared worker for both public forms: queryById_ chooses whether the filter holds id elements
    ''' or the filter object's custom, text and list-of-values filters. Unlike the receipt query,
    ''' the connection is checked before it is known whether anything will be sent.
    ''' </summary>
    Private Function GetSerialNumbers(ByVal serialNumberIds_ As IEnumerable(Of Integer), ByVal queryById_ As Boolean, ByVal serialNumberFilter_ As SerialNumberFilter, ByVal pagingOptions_ As PagingOptions) As List(Of SerialNumber)

        Dim result = New List(Of SerialNumber)
        ' getAllFields is never changed, so custom field include elements are always requested.
        Dim getAllFields As Boolean = True
        ' In id mode, nothingToSend stays True unless at least one id is given, so a null or empty
        ' id list sends no query and returns an empty list. In filter mode a query is always sent.
        Dim nothingToSend As Boolean = queryById_
        ValidateConnected()
        Dim commandDoc As Xml.XmlElement = CreateCommandDocument("serialNumberQuery", "4")
        Dim filterElement As XmlElement = AppendElement(commandDoc, "filter")

        If pagingOptions_ IsNot Nothing Then
            ' Paging is only sent when options are given; FirstRecord and PageSize are passed
            ' through unchanged.
            AppendPagingSpec(commandDoc, pagingOptions_.FirstRecord, pagingOptions_.PageSize)
        End If

        Dim includeElement As XmlElement = AppendElement(commandDoc, "include")
        AppendElement(includeElement, "all")
        If getAllFields Then
            AddObjectCustomFieldIncludeElements(includeElement, "serialNumber")
        End If
        If queryById_ Then
            If serialNumberIds_ IsNot Nothing Then
                Dim serialNumberId_ As Integer
                For Each serialNumberId_ In serialNumberIds_
                    nothingToSend = False
                    AppendElement(filterElement, "serialNumber").SetAttribute("id", serialNumberId_.ToString())
                Next
            End If
        Else
            AppendNecessaryCustomFilters(filterElement, serialNumberFilter_.CustomFieldFilters)

            AppendBuiltInTextFilters(Of SerialNumberFilter.SerialNumberTextFilterFields_Enum)(filterElement, serialNumberFilter_.TextFilters)
            AppendBuiltInListOfValuesFilters(Of SerialNumberFilter.SerialNumberListOfValuesFilterFields_Enum)(filterElement, serialNumberFilter_.ListOfValuesFilters)
        End If
        If Not nothingToSend Then
            Dim resultsDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Serial Number query", commandDoc.OwnerDocument)

            If pagingOptions_ IsNot Nothing AndAlso pagingOptions_.TotalRecords IsNot Nothing Then
                pagingOptions_.SetTotalRecords(CInt(GetChildElementIfThere(resultsDoc.DocumentElement, "serialNumberQuery").GetAttribute("totalRecords")))
            End If

            Dim serialNumberElement As XmlElement
            ' Each serialNumber element in the reply becomes one SerialNumber, in reply order.
            For Each serialNumberElement In resultsDoc.DocumentElement.SelectNodes("serialNumberQuery/serialNumber")
                result.Add(GetSerialNumberFromSerialNumberElement(serialNumberElement))
            Next
        End If

        ' In id mode with no ids this is the empty list, since no query was sent.
        Return result
    End Function


#End Region

End Class
