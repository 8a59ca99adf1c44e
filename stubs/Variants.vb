' Stand-in of the job-tracking server: a small replacement for the real server, for running the
' library's example and tests on this machine. It is not the real server.

''' <summary>
''' Product variants named by id or by values, and the serial numbers made from them; shared by
''' materials, purchase order lines, imports, remnants, receipts and adjustments.
''' </summary>
Partial Public Class StandIn

    ''' <summary>
    ''' The stored variant that parent_ names, by &lt;purchaseProductVariant id/&gt; or by
    ''' &lt;purchaseProductVariantByValues&gt;; Nothing when parent_ names none.
    ''' </summary>
    Friend Function ResolveVariant(ByVal parent_ As XmlElement) As XmlElement
        Dim byId As XmlElement = Child(parent_, "purchaseProductVariant[@id]")
        If byId IsNot Nothing Then Return FindOrFail("purchaseProductVariant", byId.GetAttribute("id"))
        Dim byValues As XmlElement = Child(parent_, "purchaseProductVariantByValues")
        If byValues Is Nothing Then Return Nothing
        Dim result As XmlElement = VariantByValues("purchase", byValues.SelectSingleNode("purchaseProduct/@id").Value, byValues)
        If result Is Nothing Then Throw New StandInException(ErrorCode_Enum.NonExistentObject, "No purchase product variant has these attribute values.")
        Return result
    End Function

    ''' <summary>
    ''' The first variant of the prefix_ ("purchase" or "sell") product with this id that holds
    ''' every attribute value that values_ names: &lt;productAttributeValue id/&gt;, or
    ''' &lt;productAttributeValueValue&gt; with the type by id or name and the value's text.
    ''' </summary>
    Friend Function VariantByValues(ByVal prefix_ As String, ByVal productId_ As String, ByVal values_ As XmlElement) As XmlElement
        Dim wanted As New List(Of String)
        For Each value As XmlElement In Children(values_)
            If value.Name = "productAttributeValue" Then
                wanted.Add(value.GetAttribute("id"))
            ElseIf value.Name = "productAttributeValueValue" Then
                Dim typeId As String = TextOf(value, "productAttributeType/@id")
                If typeId.Length = 0 Then
                    Dim namedType As XmlElement = Items("productAttributeType").Find(Function(t) String.Equals(TextOf(t, "name"), TextOf(value, "productAttributeTypeName"), StringComparison.OrdinalIgnoreCase))
                    If namedType IsNot Nothing Then typeId = namedType.GetAttribute("id")
                End If
                Dim stored As XmlElement = Items("productAttributeValue").Find(Function(v) Refers(v, "productAttributeType", typeId) AndAlso String.Equals(TextOf(v, "value"), TextOf(value, "value"), StringComparison.OrdinalIgnoreCase))
                wanted.Add(If(stored Is Nothing, "", stored.GetAttribute("id")))
            End If
        Next
        Return Items(prefix_ & "ProductVariant").Find(Function(v) Refers(v, prefix_ & "Product", productId_) AndAlso wanted.TrueForAll(Function(id) Refers(v, "productAttributeValue", id)))
    End Function

    ''' <summary>
    ''' Stores a serial number of variant_ in its read form, with the quantity, the source that
    ''' made it (type Received, Unreceived, Import or Remnant) and the fields of written_, a
    ''' serial number in the form the library writes; a name is made when written_ gives none.
    ''' </summary>
    Friend Function NewSerialNumber(ByVal variant_ As XmlElement, ByVal quantity_ As String, ByVal sourceType_ As String, ByVal sourceId_ As String, ByVal written_ As XmlElement, Optional ByVal remnantType_ As String = "Not Remnant") As XmlElement
        Dim product As XmlElement = FindOrFail("purchaseProduct", variant_.SelectSingleNode("purchaseProduct/@id").Value)
        Dim body As XmlElement = m_data.CreateElement("serialNumber")
        AppendElement(body, "purchaseProduct").SetAttribute("id", product.GetAttribute("id"))
        AppendElement(body, "purchaseProductVariant").SetAttribute("id", variant_.GetAttribute("id"))
        AppendText(body, "quantity", quantity_)
        AppendElement(body, "unitOfMeasure").SetAttribute("id", TextOf(product, "unitOfMeasure/@id"))
        Dim source As XmlElement = AppendElement(body, "source")
        source.SetAttribute("id", sourceId_)
        AppendText(source, "type", sourceType_)
        AppendText(body, "remnantType", remnantType_)
        Dim result As XmlElement = StoreNew("serialNumber", body)
        If written_ IsNot Nothing Then Merge(result, written_)
        If TextOf(result, "name").Length = 0 Then
            For Each old As XmlElement In Children(result, "name")
                result.RemoveChild(old)
            Next
            AppendText(result, "name", "SN-" & result.GetAttribute("id"))
        End If
        Return result
    End Function

End Class
