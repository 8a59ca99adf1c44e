' Stand-in of the job-tracking server: a small replacement for the real server, for running the
' library's example and tests on this machine. It is not the real server.
Imports System.Globalization

''' <summary>
''' Purchase orders, their lines, receipts and unreceived serial numbers. Lines of both kinds are
''' stored under the one noun purchaseOrderLine, the name they are queried and deleted by. The
''' received quantities, totals and statuses of an order and its lines are counted again whenever
''' their data changes, so the generic query and its status filter read them as stored.
''' </summary>
Partial Public Class StandIn

#Region "Purchase orders and lines"

    ''' <summary>
    ''' A supplierCustomFieldFilter tests the order's supplier; the rest of the filter is generic.
    ''' </summary>
    Private Sub Cmd_purchaseOrderQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        Dim filter As XmlElement = Child(command_, "filter")
        Dim supplierFilter As XmlElement = command_.OwnerDocument.CreateElement("filter")
        For Each supplierField As XmlElement In Children(filter, "supplierCustomFieldFilter")
            supplierFilter.AppendChild(supplierField)
        Next
        Dim found As List(Of XmlElement) = Items("purchaseOrder").FindAll(Function(order) Matches("purchaseOrder", order, filter) AndAlso Matches("supplier", Find("supplier", TextOf(order, "supplier/@id")), supplierFilter))
        For Each order As XmlElement In Page(found, command_, reply_)
            reply_.AppendChild(Render("purchaseOrder", order, reply_.OwnerDocument))
        Next
    End Sub

    Private Sub OnStore_purchaseOrder(ByVal stored_ As XmlElement)
        PoRecount(stored_.GetAttribute("id"))
    End Sub

    Private Sub OnDelete_purchaseOrder(ByVal stored_ As XmlElement)
        For Each line As XmlElement In Items("purchaseOrderLine").FindAll(Function(l) Refers(l, "purchaseOrder", stored_.GetAttribute("id")))
            Items("purchaseOrderLine").Remove(line)
            OnDelete_purchaseOrderLine(line)
        Next
    End Sub

    ''' <summary>
    ''' A product or miscellaneous line of an existing order is stored with its variant by id;
    ''' a purchaseOrderSplitLine splits a stored line.
    ''' </summary>
    Private Sub Cmd_purchaseOrderLineCreate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each request As XmlElement In Children(command_)
            If request.Name = "purchaseOrderSplitLine" Then
                PoSplit(request, reply_)
                Continue For
            End If
            FindOrFail("purchaseOrder", TextOf(request, "purchaseOrder/@id"))
            Dim byValues As XmlElement = Child(request, "purchaseProductVariantByValues")
            If byValues IsNot Nothing Then
                Dim reference As XmlElement = request.OwnerDocument.CreateElement("purchaseProductVariant")
                reference.SetAttribute("id", ResolveVariant(request).GetAttribute("id"))
                request.ReplaceChild(reference, byValues)
            End If
            Dim line As XmlElement = StoreNew("purchaseOrderLine", request)
            AppendElement(reply_, request.Name).SetAttribute("id", line.GetAttribute("id"))
        Next
    End Sub

    Private Sub Cmd_purchaseOrderLineUpdate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each body As XmlElement In Children(command_)
            Dim line As XmlElement = FindOrFail("purchaseOrderLine", body.GetAttribute("id"))
            Merge(line, body)
            PoRecount(TextOf(line, "purchaseOrder/@id"))
        Next
    End Sub

    Private Sub OnStore_purchaseOrderLine(ByVal stored_ As XmlElement)
        PoRecount(TextOf(stored_, "purchaseOrder/@id"))
    End Sub

    ''' <summary>
    ''' The receipts and unreceived serial numbers of a deleted line go with it, and so do their
    ''' serial numbers.
    ''' </summary>
    Private Sub OnDelete_purchaseOrderLine(ByVal stored_ As XmlElement)
        For Each noun As String In {"purchaseOrderReceipt", "unreceivedSerialNumber"}
            For Each item As XmlElement In Items(noun).FindAll(Function(i) Refers(i, "purchaseOrderLine", stored_.GetAttribute("id")))
                Items(noun).Remove(item)
                Items("serialNumber").Remove(Find("serialNumber", TextOf(item, "serialNumber/@id")))
            Next
        Next
        PoRecount(TextOf(stored_, "purchaseOrder/@id"))
    End Sub

    ''' <summary>
    ''' A product line's variant is answered as the variant query answers it, with its attribute
    ''' values and their types.
    ''' </summary>
    Private Sub Render_purchaseOrderLine(ByVal copy_ As XmlElement)
        If Child(copy_, "purchaseProductVariant") IsNot Nothing Then RenderInto(copy_, "purchaseProductVariant", TextOf(copy_, "purchaseProductVariant/@id"))
    End Sub

    ''' <summary>
    ''' Each splitLine makes a new line like the old one, with the splitLine's measurements and,
    ''' as ordered quantity, its available quantity, else the quantity of what it takes over; the
    ''' old line gives that quantity up. The named receipts and unreceived serial numbers move to
    ''' the new line.
    ''' </summary>
    Private Sub PoSplit(ByVal split_ As XmlElement, ByVal reply_ As XmlElement)
        Dim old As XmlElement = FindOrFail("purchaseOrderLine", TextOf(split_, "purchaseOrderLine/@id"))
        Dim answer As XmlElement = AppendElement(reply_, "purchaseOrderSplitLine")
        For Each part As XmlElement In Children(split_, "splitLine")
            Dim moved As New List(Of XmlElement)
            For Each reference As XmlElement In Children(part).FindAll(Function(r) r.Name = "unreceivedSerialNumber" OrElse r.Name = "purchaseOrderReceipt")
                moved.Add(FindOrFail(reference.Name, reference.GetAttribute("id")))
            Next
            Dim quantity As Decimal = If(Child(part, "availableQuantity") IsNot Nothing, PoNumber(part, "availableQuantity"), moved.Sum(Function(m) PoNumber(m, "quantity")))
            Dim changes As XmlElement = m_data.CreateElement("purchaseOrderLine")
            For Each measurement As XmlElement In Children(part, "measurement")
                changes.AppendChild(m_data.ImportNode(measurement, True))
            Next
            AppendText(changes, "orderedQty", quantity.ToString())
            Dim line As XmlElement = StoreNew("purchaseOrderLine", old)
            Merge(line, changes)
            PoSetText(old, "orderedQty", PoNumber(old, "orderedQty") - quantity)
            For Each item As XmlElement In moved
                Child(item, "purchaseOrderLine").SetAttribute("id", line.GetAttribute("id"))
            Next
            Dim answerLine As XmlElement = AppendElement(answer, "splitLine")
            answerLine.SetAttribute("requestId", part.GetAttribute("requestId"))
            AppendElement(answerLine, "purchaseOrderLine").SetAttribute("id", line.GetAttribute("id"))
        Next
        PoRecount(TextOf(old, "purchaseOrder/@id"))
    End Sub

    ''' <summary>
    ''' Counts again each line of the order: received quantity (its receipts), total units (the
    ''' ordered quantity), total cost, serializable quantity (all of a serialized product), the
    ''' product's serialized and inventoried flags and status; then the order's status and
    ''' completion date. Nothing received is Ordered once the order has an order date, else Not
    ''' Ordered; then Partially Filled, Received or Over-Filled.
    ''' </summary>
    Private Sub PoRecount(ByVal purchaseOrderId_ As String)
        Dim order As XmlElement = Find("purchaseOrder", purchaseOrderId_)
        If order Is Nothing Then Return
        Dim ordered, received As Decimal
        For Each line As XmlElement In Items("purchaseOrderLine").FindAll(Function(l) Refers(l, "purchaseOrder", purchaseOrderId_))
            Dim lineOrdered As Decimal = PoNumber(line, "orderedQty")
            Dim lineReceived As Decimal = Items("purchaseOrderReceipt").FindAll(Function(r) Refers(r, "purchaseOrderLine", line.GetAttribute("id"))).Sum(Function(r) PoNumber(r, "quantity"))
            PoSetText(line, "unitCost", PoNumber(line, "unitCost"))
            PoSetText(line, "receivedQty", lineReceived)
            PoSetText(line, "totalUnits", lineOrdered)
            PoSetText(line, "totalCost", lineOrdered * PoNumber(line, "unitCost"))
            PoSetText(line, "serializableQty", If(PoSerialized(line), lineOrdered, 0D))
            line.SetAttribute("isSerializable", PoProductFlag(line, "isSerialized"))
            line.SetAttribute("isInventoried", PoProductFlag(line, "isInventoried"))
            PoSetText(line, "status", PoStatus(order, lineOrdered, lineReceived))
            ordered += lineOrdered
            received += lineReceived
        Next
        PoSetText(order, "status", PoStatus(order, ordered, received))
        Dim receipts As List(Of XmlElement) = Items("purchaseOrderReceipt").FindAll(Function(r) Refers(r, "purchaseOrder", purchaseOrderId_))
        PoSetText(order, "completionDate", If(received > 0 AndAlso received >= ordered, receipts.Max(Function(r) TextOf(r, "deliveryDate")), ""))
    End Sub

    Private Shared Function PoStatus(ByVal order_ As XmlElement, ByVal ordered_ As Decimal, ByVal received_ As Decimal) As String
        If received_ = 0 Then Return If(TextOf(order_, "orderDate").Length > 0, "Ordered", "Not Ordered")
        If received_ < ordered_ Then Return "Partially Filled"
        Return If(received_ = ordered_, "Received", "Over-Filled")
    End Function

    Private Function PoVariant(ByVal line_ As XmlElement) As XmlElement
        Return Find("purchaseProductVariant", TextOf(line_, "purchaseProductVariant/@id"))
    End Function

    Private Function PoSerialized(ByVal line_ As XmlElement) As Boolean
        Return PoProductFlag(line_, "isSerialized") = "1"
    End Function

    ''' <summary>
    ''' "1" when the product of the line's variant has the flag, else "0".
    ''' </summary>
    Private Function PoProductFlag(ByVal line_ As XmlElement, ByVal flag_ As String) As String
        Dim product As XmlElement = Find("purchaseProduct", TextOf(PoVariant(line_), "purchaseProduct/@id"))
        Return If(product IsNot Nothing AndAlso product.GetAttribute(flag_) = "1", "1", "0")
    End Function

    Private Shared Function PoNumber(ByVal element_ As XmlElement, ByVal xpath_ As String) As Decimal
        Dim result As Decimal
        Decimal.TryParse(TextOf(element_, xpath_), NumberStyles.Number, CultureInfo.CurrentCulture, result)
        Return result
    End Function

    ''' <summary>
    ''' Replaces the children name_ of element_ by one with value_ as its text.
    ''' </summary>
    Private Shared Sub PoSetText(ByVal element_ As XmlElement, ByVal name_ As String, ByVal value_ As Object)
        For Each old As XmlElement In Children(element_, name_)
            element_.RemoveChild(old)
        Next
        AppendText(element_, name_, CStr(value_))
    End Sub

#End Region

#Region "Receipts and unreceived serial numbers"

    ''' <summary>
    ''' A request by unreceived serial number receives its quantity and serial number; by line,
    ''' the given quantity or what is still to come; by order, what is still to come of each
    ''' line. A serialized product's line gets a new serial number made from the written one.
    ''' </summary>
    Private Sub Cmd_purchaseOrderReceiptCreate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each request As XmlElement In Children(command_, "purchaseOrderReceipt")
            Dim unreceived As XmlElement = Nothing
            Dim lines As New List(Of XmlElement)
            Dim quantity As String = TextOf(request, "quantity")
            If Child(request, "unreceivedSerialNumber") IsNot Nothing Then
                unreceived = FindOrFail("unreceivedSerialNumber", TextOf(request, "unreceivedSerialNumber/@id"))
                lines.Add(FindOrFail("purchaseOrderLine", TextOf(unreceived, "purchaseOrderLine/@id")))
                quantity = TextOf(unreceived, "quantity")
            ElseIf Child(request, "purchaseOrderLine") IsNot Nothing Then
                lines.Add(FindOrFail("purchaseOrderLine", TextOf(request, "purchaseOrderLine/@id")))
            Else
                Dim orderId As String = FindOrFail("purchaseOrder", TextOf(request, "purchaseOrder/@id")).GetAttribute("id")
                lines = Items("purchaseOrderLine").FindAll(Function(l) Refers(l, "purchaseOrder", orderId) AndAlso PoNumber(l, "orderedQty") > PoNumber(l, "receivedQty"))
            End If
            For Each line As XmlElement In lines
                Dim receipt As XmlElement = PoNewItem("purchaseOrderReceipt", line, If(quantity.Length > 0, quantity, CStr(PoNumber(line, "orderedQty") - PoNumber(line, "receivedQty"))))
                AppendText(receipt, "deliveryDate", If(Child(request, "deliveryDate") IsNot Nothing, TextOf(request, "deliveryDate"), Date.Today.ToString("yyyy-MM-dd")))
                Dim serial As XmlElement = Nothing
                If unreceived IsNot Nothing Then
                    Items("unreceivedSerialNumber").Remove(unreceived)
                    serial = FindOrFail("serialNumber", TextOf(unreceived, "serialNumber/@id"))
                    If Child(request, "serialNumber") IsNot Nothing Then Merge(serial, Child(request, "serialNumber"))
                    PoSetSource(serial, "Received", receipt)
                ElseIf PoSerialized(line) Then
                    serial = NewSerialNumber(PoVariant(line), TextOf(receipt, "quantity"), "Received", receipt.GetAttribute("id"), Child(request, "serialNumber"))
                End If
                PoAnswer(reply_, receipt, request, serial)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Each unreceived serial number of a line of a serialized product gets a serial number made
    ''' from the written one; its quantity is 1 unless given.
    ''' </summary>
    Private Sub Cmd_unreceivedSerialNumberCreate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each request As XmlElement In Children(command_, "unreceivedSerialNumber")
            Dim line As XmlElement = FindOrFail("purchaseOrderLine", TextOf(request, "purchaseOrderLine/@id"))
            If Not PoSerialized(line) Then Throw New StandInException(ErrorCode_Enum.GeneralException, "Purchase order line " & line.GetAttribute("id") & " is not of a serialized product.")
            Dim unreceived As XmlElement = PoNewItem("unreceivedSerialNumber", line, If(Child(request, "quantity") IsNot Nothing, TextOf(request, "quantity"), "1"))
            PoAnswer(reply_, unreceived, request, NewSerialNumber(PoVariant(line), TextOf(unreceived, "quantity"), "Unreceived", unreceived.GetAttribute("id"), Child(request, "serialNumber")))
        Next
    End Sub

    ''' <summary>
    ''' Stores a new noun_ of line_ and its order, with this quantity.
    ''' </summary>
    Private Function PoNewItem(ByVal noun_ As String, ByVal line_ As XmlElement, ByVal quantity_ As String) As XmlElement
        Dim body As XmlElement = m_data.CreateElement(noun_)
        AppendElement(body, "purchaseOrder").SetAttribute("id", TextOf(line_, "purchaseOrder/@id"))
        AppendElement(body, "purchaseOrderLine").SetAttribute("id", line_.GetAttribute("id"))
        AppendText(body, "quantity", quantity_)
        Return StoreNew(noun_, body)
    End Function

    ''' <summary>
    ''' Gives the stored item its serial number, when there is one, counts its order again and
    ''' answers its id, the request's requestId and the serial number's id.
    ''' </summary>
    Private Sub PoAnswer(ByVal reply_ As XmlElement, ByVal stored_ As XmlElement, ByVal request_ As XmlElement, ByVal serial_ As XmlElement)
        Dim answer As XmlElement = AppendElement(reply_, stored_.Name)
        answer.SetAttribute("id", stored_.GetAttribute("id"))
        answer.SetAttribute("requestId", request_.GetAttribute("requestId"))
        If serial_ IsNot Nothing Then
            AppendElement(stored_, "serialNumber").SetAttribute("id", serial_.GetAttribute("id"))
            AppendElement(answer, "serialNumber").SetAttribute("id", serial_.GetAttribute("id"))
        End If
        PoRecount(TextOf(stored_, "purchaseOrder/@id"))
    End Sub

    Private Shared Sub PoSetSource(ByVal serial_ As XmlElement, ByVal type_ As String, ByVal source_ As XmlElement)
        Child(serial_, "source").SetAttribute("id", source_.GetAttribute("id"))
        PoSetText(Child(serial_, "source"), "type", type_)
    End Sub

    Private Sub Cmd_purchaseOrderReceiptUpdate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        PoUpdateWithSerialNumber("purchaseOrderReceipt", command_)
    End Sub

    Private Sub Cmd_unreceivedSerialNumberUpdate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        PoUpdateWithSerialNumber("unreceivedSerialNumber", command_)
    End Sub

    ''' <summary>
    ''' Merges each body into the stored noun_, but its written serial number into the stored
    ''' serial number, which also takes a new quantity.
    ''' </summary>
    Private Sub PoUpdateWithSerialNumber(ByVal noun_ As String, ByVal command_ As XmlElement)
        For Each body As XmlElement In Children(command_, noun_)
            Dim stored As XmlElement = FindOrFail(noun_, body.GetAttribute("id"))
            Dim serial As XmlElement = Find("serialNumber", TextOf(stored, "serialNumber/@id"))
            Dim written As XmlElement = Child(body, "serialNumber")
            If written IsNot Nothing Then body.RemoveChild(written)
            If serial IsNot Nothing AndAlso written IsNot Nothing Then Merge(serial, written)
            Merge(stored, body)
            If serial IsNot Nothing Then PoSetText(serial, "quantity", TextOf(stored, "quantity"))
            PoRecount(TextOf(stored, "purchaseOrder/@id"))
        Next
    End Sub

    ''' <summary>
    ''' The serial number of a deleted receipt goes with it, unless the command retains it as an
    ''' unreceived serial number of the same line.
    ''' </summary>
    Private Sub Cmd_purchaseOrderReceiptDelete(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each body As XmlElement In Children(command_, "purchaseOrderReceipt")
            Dim receipt As XmlElement = FindOrFail("purchaseOrderReceipt", body.GetAttribute("id"))
            Items("purchaseOrderReceipt").Remove(receipt)
            Dim serial As XmlElement = Find("serialNumber", TextOf(receipt, "serialNumber/@id"))
            If serial IsNot Nothing AndAlso command_.GetAttribute("retainUnreceivedSerialNumbers") = "1" Then
                PoSetSource(serial, "Unreceived", StoreNew("unreceivedSerialNumber", receipt))
            Else
                Items("serialNumber").Remove(serial)
            End If
            PoRecount(TextOf(receipt, "purchaseOrder/@id"))
        Next
    End Sub

    Private Sub OnDelete_unreceivedSerialNumber(ByVal stored_ As XmlElement)
        Items("serialNumber").Remove(Find("serialNumber", TextOf(stored_, "serialNumber/@id")))
    End Sub

#End Region

End Class
