' Builds XML command documents for serial number allocations, job activity materials, inventory
' counts and their details, and purchase and sell products, then sends them and turns query
' replies into objects. Each operation starts from CreateCommandDocument, appends child elements
' to the element it returns, and passes that element's OwnerDocument to
' ExecuteAndIfNecessaryTraceCommand. Single-item overloads wrap their argument in a one-element
' array and delegate to the sequence overload. Most sequence methods track a nothingToSend flag,
' so an empty input returns early or skips the call without contacting the server. Replies are
' read with paths of the form "commandName/itemName" below the reply's root element. Created and
' freshly loaded objects get ClearUpdateFlags, so later updates start with no pending changes.
Imports System.Xml

Partial Public Class Connection

    ''' <summary>
    ''' Writes a serialNumber element that names the serial number in exactly one way: an id
    ''' attribute when GetNullableSerialNumberId has a value, or otherwise a name child element. The
    ''' element is returned so callers can add more to it. Both the delete and update commands below
    ''' use this, so the two rules always match.
    ''' </summary>
    Private Function AppendSerialNumberSpecification(ByVal parentElement_ As XmlElement, ByVal serialNumberAllocation_ As SerialNumberAllocation) As XmlElement
        Dim serialNumberElement As XmlElement = AppendElement(parentElement_, "serialNumber")
        If serialNumberAllocation_.GetNullableSerialNumberId.HasValue Then
            serialNumberElement.SetAttribute("id", serialNumberAllocation_.SerialNumberId.ToString)
        Else
            AppendObjectAsTextElement(serialNumberElement, "name", serialNumberAllocation_.SerialNumberName, True)
        End If
        Return serialNumberElement
    End Function

#Region "SerialNumberAllocation"
    ''' <summary>
    ''' Wraps the single allocation in a one-element array so the sequence overload builds and sends
    ''' the command.
    ''' </summary>
    Public Sub DeleteSerialNumberAllocation(ByVal serialNumberAllocation_ As SerialNumberAllocation)
        DeleteSerialNumberAllocations(New SerialNumberAllocation() {serialNumberAllocation_})
    End Sub

    Public Sub DeleteSerialNumberAllocations(ByVal serialNumberAllocations_ As IEnumerable(Of SerialNumberAllocation))
        ' All allocations go into one command, each as a serialNumberAllocation element holding a
        ' jobActivity id and the serial number reference. The whole batch is sent in a single
        ' server call.
        Dim doc As XmlElement = CreateCommandDocument("serialNumberAllocationDelete", "4")
        ' nothingToSend starts True and becomes False at the first allocation. The command is sent only
        ' when it is False, so an empty sequence makes no server call.
        Dim nothingToSend As Boolean = True
        For Each serialNumberAllocation As SerialNumberAllocation In serialNumberAllocations_
            nothingToSend = False

            Dim serialNumberAllocationElement As XmlElement = AppendElement(doc, "serialNumberAllocation")
            Dim jobActivityElement As XmlElement = AppendElement(serialNumberAllocationElement, "jobActivity")
            jobActivityElement.SetAttribute("id", serialNumberAllocation.JobActivityId.ToString)
            AppendSerialNumberSpecification(serialNumberAllocationElement, serialNumberAllocation)
        Next

        If Not nothingToSend Then
            ' The connection is checked only once there is something to send, so an empty sequence
            ' succeeds even when not connected.
            ValidateConnected()
            ExecuteAndIfNecessaryTraceCommand("SerialNumberAllocation Delete", doc.OwnerDocument)
        End If
    End Sub

#End Region

#Region "JobActivityMaterial"

    Public Sub DeleteJobActivityMaterial(ByVal jobActivityMaterial_ As JobActivityMaterial)
        DeleteJobActivityMaterial(New JobActivityMaterial() {jobActivityMaterial_})
    End Sub

    ''' <summary>
    ''' The connection is checked before any elements are built. There is no empty check here, so an
    ''' empty sequence still sends a command with no jobActivityMaterial children.
    ''' </summary>
    Public Sub DeleteJobActivityMaterial(ByVal jobActivityMaterial_ As IEnumerable(Of JobActivityMaterial))
        ValidateConnected()
        Dim doc As XmlElement = CreateCommandDocument("jobActivityMaterialDelete", "4")
        For Each jobActivityMaterial As JobActivityMaterial In jobActivityMaterial_
            ' Each item must carry both a non-zero PurchaseProductVariantId and a non-zero
            ' JobActivityId. An exception here is thrown before ExecuteAndIfNecessaryTraceCommand
            ' runs, so one bad item in the batch means nothing at all is sent.
            If jobActivityMaterial.PurchaseProductVariantId = 0 Then
                Throw New Exception("No PurchaseProductVariantId has been set!" & vbCrLf & vbCrLf & _
                        "When deleting JobActivityMaterial, you must use refer to the JobActivityMaterial using the JobActivityId and PurchaseProductVariantId")
            End If
            If jobActivityMaterial.JobActivityId = 0 Then
                Throw New Exception("No JobActivityId has been set!" & vbCrLf & vbCrLf & _
                        "When deleting JobActivityMaterial, you must use refer to the JobActivityMaterial using the JobActivityId and PurchaseProductVariantId")
            End If
            Dim jobActivityMaterialElement As XmlElement = AppendElement(doc, "jobActivityMaterial")
            Dim jobActivityElement As XmlElement = AppendElement(jobActivityMaterialElement, "jobActivity")
            jobActivityElement.SetAttribute("id", jobActivityMaterial.JobActivityId.ToString)
            Dim purchaseProductVariantElement As XmlElement = AppendElement(jobActivityMaterialElement, "purchaseProductVariant")
            purchaseProductVariantElement.SetAttribute("id", jobActivityMaterial.PurchaseProductVariantId.ToString)
        Next
        ExecuteAndIfNecessaryTraceCommand("Delete JobActivityMaterial", doc.OwnerDocument)
    End Sub

    Public Sub UpdateJobActivityMaterial(ByVal jobActivityMaterial_ As JobActivityMaterial)
        UpdateJobActivityMaterial(New JobActivityMaterial() {jobActivityMaterial_})
    End Sub

    ''' <summary>
    ''' Each material becomes a jobActivityMaterial element with its jobActivity id, a
    ''' purchaseProductVariantAllocation holding the product variant reference and quantity, and one
    ''' serialNumberAllocation element per serial allocation. Nothing is sent for an empty sequence,
    ''' but the connection is still checked first.
    ''' </summary>
    Public Sub UpdateJobActivityMaterial(ByVal jobActivityMaterial_ As IEnumerable(Of JobActivityMaterial))
        ValidateConnected()
        Dim doc As XmlElement = CreateCommandDocument("jobActivityMaterialUpdate", "4")
        Dim nothingToSend As Boolean = True
        For Each material As JobActivityMaterial In jobActivityMaterial_
            nothingToSend = False
            Dim jobActivityMaterialElement As XmlElement = AppendElement(doc, "jobActivityMaterial")
            AppendElement(jobActivityMaterialElement, "jobActivity").SetAttribute("id", material.JobActivityId.ToString)
            Dim purchaseProductVariantAllocationElement As XmlElement = AppendElement(jobActivityMaterialElement, "purchaseProductVariantAllocation")
            ' These four values decide how the product variant is referenced. Without
            ' PurchaseProductVariantForCreate, the existing PurchaseProductVariantId is used by
            ' id. With it, a non-zero ProductVariantId or a zero ProductId also selects an id,
            ' taken from ProductVariantId. Example: ProductVariantId 0 and ProductId 12 leave
            ' usePPVId False, so product 12 and its attribute values are passed on instead.
            Dim ppvProductAttributeValues As ProductAttributeValueContainer = Nothing
            Dim ppvId As Integer = material.PurchaseProductVariantId
            Dim productId As Integer
            Dim usePPVId As Boolean = False
            If material.PurchaseProductVariantForCreate Is Nothing Then
                usePPVId = True
            Else
                productId = material.PurchaseProductVariantForCreate.ProductId
                ppvProductAttributeValues = material.PurchaseProductVariantForCreate.ProductAttributeValues
                If material.PurchaseProductVariantForCreate.ProductVariantId <> 0 Or material.PurchaseProductVariantForCreate.ProductId = 0 Then
                    usePPVId = True
                    ppvId = material.PurchaseProductVariantForCreate.ProductVariantId
                End If
            End If
            AppendPPVCommandElements(purchaseProductVariantAllocationElement, ppvId, productId, ppvProductAttributeValues, usePPVId)
            ' The "###0.#####" format with the invariant culture gives a period separator, no
            ' grouping and at most five decimals, rounded. Examples: 2 gives "2", 1234.5 gives
            ' "1234.5", and 0.123456 gives "0.12346". The reply parser reads these values back
            ' with the invariant culture.
            AppendObjectAsTextElement(purchaseProductVariantAllocationElement, "quantity", material.PurchaseProductVariantAllocation.Quantity.ToString("###0.#####", CultureInfo.InvariantCulture), True)
            ' Serial number allocations are siblings of purchaseProductVariantAllocation under the
            ' same jobActivityMaterial element, each with its own quantity in the same number
            ' format.
            For Each serialNumberAllocation As SerialNumberAllocation In material.SerialNumberAllocations
                Dim serialNumberAllocationElement As XmlElement = AppendElement(jobActivityMaterialElement, "serialNumberAllocation")
                AppendSerialNumberSpecification(serialNumberAllocationElement, serialNumberAllocation)
                AppendObjectAsTextElement(serialNumberAllocationElement, "quantity", serialNumberAllocation.Quantity.ToString("###0.#####", CultureInfo.InvariantCulture), True)
            Next
        Next
        If Not nothingToSend Then
            ExecuteAndIfNecessaryTraceCommand("JobActivityMaterial update", doc.OwnerDocument)
        End If
    End Sub

    ''' <summary>
    ''' Get all the JobMaterials associated with this Job.
    ''' </summary>
    Public Function GetJobActivityMaterialForJob(ByVal jobId_ As Integer) As List(Of JobActivityMaterial)
        Return GetJobActivityMaterialForJobs(New Integer() {jobId_})
    End Function

    ''' <summary>
    ''' Get all the JobMaterials associated with these Jobs.
    ''' </summary>
    Public Function GetJobActivityMaterialForJobs(ByVal jobIds_ As IEnumerable(Of Integer)) As List(Of JobActivityMaterial)
        Return GetJobActivityMaterial(jobIds_, Nothing)
    End Function

    ''' <summary>
    ''' Get all the JobMaterials associated with this JobActivity.
    ''' </summary>
    Public Function GetJobActivityMaterialForJobActivity(ByVal jobActivityId_ As Integer) As List(Of JobActivityMaterial)
        Return GetJobActivityMaterialForJobActivities(New Integer() {jobActivityId_})
    End Function

    ''' <summary>
    ''' Get all the JobMaterials associated with these JobActivities.
    ''' </summary>
    Public Function GetJobActivityMaterialForJobActivities(ByVal jobActivityIds_ As IEnumerable(Of Integer)) As List(Of JobActivityMaterial)
        Return GetJobActivityMaterial(Nothing, jobActivityIds_)
    End Function

    ''' <summary>
    ''' Job and job activity ids may both be given, and they all go into one filter element. When
    ''' both arguments are Nothing, or every supplied sequence is empty, an empty list is returned
    ''' without connecting. Otherwise an include/all element requests full details.
    ''' </summary>
    Private Function GetJobActivityMaterial(ByVal jobIds_ As IEnumerable(Of Integer), ByVal jobActivityIds_ As IEnumerable(Of Integer)) As List(Of JobActivityMaterial)
        Dim result As New List(Of JobActivityMaterial)
        Dim nothingToSend As Boolean = True
        Dim doc As XmlElement = CreateCommandDocument("jobActivityMaterialQuery", "4")
        Dim filter As XmlElement = AppendElement(doc, "filter")
        If jobIds_ IsNot Nothing Then
            For Each jobId As Integer In jobIds_
                nothingToSend = False
                AppendElement(filter, "job").SetAttribute("id", jobId.ToString)
            Next
        End If
        If jobActivityIds_ IsNot Nothing Then
            For Each jobActivityId As Integer In jobActivityIds_
                nothingToSend = False
                AppendElement(filter, "jobActivity").SetAttribute("id", jobActivityId.ToString)
            Next
        End If
        If Not nothingToSend Then
            ValidateConnected()
            ' The include element is appended after the filter, so the command lists filter first
            ' and include second.
            Dim include As XmlElement = AppendElement(doc, "include")
            AppendElement(include, "all")
            Dim resultsDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("JobActivityMaterial query", doc.OwnerDocument)
            For Each e As XmlElement In resultsDoc.DocumentElement.SelectNodes("jobActivityMaterialQuery/jobActivityMaterial")
                result.Add(GetJobActivityMaterialFromJobActivityMaterialElement(e))
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads one reply element into a JobActivityMaterial. The id attributes are turned into
    ''' Integer by VB's implicit string conversion, so they must hold whole numbers. Quantities are
    ''' parsed with the invariant culture, matching the update format. A missing quantity yields the
    ''' default "", which Decimal.Parse rejects with a FormatException.
    ''' </summary>
    Private Function GetJobActivityMaterialFromJobActivityMaterialElement(ByVal element_ As XmlElement) As JobActivityMaterial

        Dim ppvAllocationElement As XmlElement = GetChildElementIfThere(element_, "purchaseProductVariantAllocation")
        Dim ppvElement As XmlElement = GetChildElementIfThere(ppvAllocationElement, "purchaseProductVariant")
        Dim jobActivityElement As XmlElement = GetChildElementIfThere(element_, "jobActivity")
        Dim jobActivityTypeElement As XmlElement = GetChildElementIfThere(jobActivityElement, "jobActivityType")
        Dim jobElement As XmlElement = GetChildElementIfThere(element_, "job")

        Dim ppvId As Integer = ppvElement.GetAttribute("id")
        Dim ppvName As String = GetTextOfChildIfThere(ppvElement, "name", "")
        Dim jobActivityId As Integer = jobActivityElement.GetAttribute("id")
        Dim jobActivityTypeId As Integer = jobActivityTypeElement.GetAttribute("id")
        Dim jobActivityTypeName As String = GetTextOfChildIfThere(jobActivityTypeElement, "name", "")
        Dim allocationQuantity As Decimal = Decimal.Parse(GetTextOfChildIfThere(ppvAllocationElement, "quantity", ""), CultureInfo.InvariantCulture)
        Dim jobId As Integer = jobElement.GetAttribute("id")
        Dim jobName As String = GetTextOfChildIfThere(jobElement, "name", "")

        Dim jam As New JobActivityMaterial(Nothing, ppvId, ppvName, jobId, jobName, jobActivityId, jobActivityTypeId, jobActivityTypeName, allocationQuantity)
        ' Each serial allocation reuses the parent's product variant, job and activity details and
        ' adds its own id, name and quantity. Reassigning allocationQuantity here does not change
        ' the parent, which already received its Decimal value at construction.
        For Each serialNumberAllocationElement As XmlElement In element_.SelectNodes("serialNumberAllocation")
            Dim serialNumberId As Integer = GetChildElementIfThere(serialNumberAllocationElement, "serialNumber").GetAttribute("id")
            allocationQuantity = Decimal.Parse(GetTextOfChildIfThere(serialNumberAllocationElement, "quantity", ""), CultureInfo.InvariantCulture)
            jam.SerialNumberAllocations.AddAllocation(New SerialNumberAllocation(serialNumberId, GetTextOfChildIfThere(serialNumberAllocationElement, "serialNumber/name", ""), ppvId, ppvName, jobId, jobName, jobActivityId, jobActivityTypeId, jobActivityTypeName, allocationQuantity))
        Next
        Return jam
    End Function

#End Region

#Region "InventoryCount"

    ''' <summary>
    ''' Get an InventoryCount.
    ''' </summary>
    Public Function GetInventoryCount(ByVal inventoryCountId_ As Integer) As InventoryCount
        ' Passes False for all_, so only this id is filtered for. The method returns the first
        ' match, or Nothing when the server returns none.
        Dim inventoryCounts As List(Of InventoryCount) = GetInventoryCounts(New Integer() {inventoryCountId_}, False)
        If inventoryCounts.Count > 0 Then
            Return inventoryCounts(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Get all the InventoryCounts.
    ''' </summary>
    Public Function GetInventoryCounts() As List(Of InventoryCount)
        ' Passing True for all_ skips the filter entirely, so every inventory count is queried.
        Return GetInventoryCounts(Nothing, True)
    End Function

    ''' <summary>
    ''' Get the InventoryCounts with these ids
    ''' </summary>
    Public Function GetInventoryCounts(ByVal inventoryCountIds_ As IEnumerable(Of Integer)) As List(Of InventoryCount)
        Return GetInventoryCounts(inventoryCountIds_, False)
    End Function

    ''' <summary>
    ''' With all_ True the empty branch leaves nothingToSend False, so the query is sent unfiltered.
    ''' With all_ False a filter is required: a Nothing or empty id sequence returns an empty list
    ''' without contacting the server. So GetInventoryCounts() queries everything, while
    ''' GetInventoryCounts(New Integer() {}) returns nothing.
    ''' </summary>
    Private Function GetInventoryCounts(ByVal inventoryCountIds_ As IEnumerable(Of Integer), ByVal all_ As Boolean) As List(Of InventoryCount)
        Dim result As New List(Of InventoryCount)
        Dim doc As XmlElement
        Dim nothingToSend As Boolean = False
        doc = CreateCommandDocument("inventoryCountQuery", "4")
        If all_ Then
        Else
            nothingToSend = True
            If inventoryCountIds_ IsNot Nothing Then
                Dim filter As XmlElement = AppendElement(doc, "filter")
                For Each inventoryCountId As Integer In inventoryCountIds_
                    nothingToSend = False
                    AppendElement(filter, "inventoryCount").SetAttribute("id", inventoryCountId.ToString)
                Next
            End If
        End If
        If Not nothingToSend Then
            ValidateConnected()
            Dim include As XmlElement = AppendElement(doc, "include")
            AppendElement(include, "all")
            Dim resultsDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("InventoryCount query", doc.OwnerDocument)
            For Each inventoryCountElement As XmlElement In resultsDoc.DocumentElement.SelectNodes("inventoryCountQuery/inventoryCount")
                result.Add(GetInventoryCountFromInventoryCountElement(inventoryCountElement))
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds the count from its id, name, frozen timestamp and frozenBy text. ClearUpdateFlags
    ''' then makes the freshly loaded object report no pending modifications, so a following
    ''' UpdateInventoryCount sends only later changes.
    ''' </summary>
    Private Function GetInventoryCountFromInventoryCountElement(ByVal inventoryCountElement_ As XmlElement) As InventoryCount
        Dim InventoryCountId As Integer

        InventoryCountId = inventoryCountElement_.GetAttribute("id")
        Dim result As New InventoryCount(InventoryCountId,
                                        GetTextOfChildIfThere(inventoryCountElement_, "name", ""),
                                        ParseDateTime(GetTextOfChildIfThere(inventoryCountElement_, "frozenTimestamp", "")),
                                        GetTextOfChildIfThere(inventoryCountElement_, "frozenBy", ""))

        result.ClearUpdateFlags()
        Return result
    End Function

    Public Sub DeleteInventoryCount(ByVal inventoryCountId_ As Integer)
        DeleteInventoryCounts(New Integer() {inventoryCountId_})
    End Sub

    ''' <summary>
    ''' Deletion is delegated to DeleteByIds, together with the XML element name and a readable
    ''' label for the command.
    ''' </summary>
    Public Sub DeleteInventoryCounts(ByVal inventoryCountIds_ As IEnumerable(Of Integer))
        DeleteByIds(inventoryCountIds_, "inventoryCount", "Inventory Count", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Only an object whose InventoryCountId is still 0 can be created. The frozen attribute is
    ''' written only when Frozen was both modified and set True; otherwise no attribute is sent. The
    ''' server-assigned id is read from the reply, stored on the same object and returned after its
    ''' flags are cleared.
    ''' </summary>
    Public Function CreateInventoryCount(ByVal inventoryCount_ As InventoryCount) As Integer
        If Not inventoryCount_.InventoryCountId = 0 Then Throw New Exception("When creating an inventory count, you must use a new InventoryCount object")
        ValidateConnected()
        Dim doc As XmlElement = CreateCommandDocument("inventoryCountCreate", "4")
        Dim inventoryCountElement As XmlElement = AppendElement(doc, "inventoryCount")

        AppendObjectAsTextElement(inventoryCountElement, "name", inventoryCount_.InventoryCountName, True)
        If inventoryCount_.ModifiedFrozen AndAlso inventoryCount_.Frozen Then
            inventoryCountElement.SetAttribute("frozen", "1")
        End If
        Dim resultsDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("InventoryCount create", doc.OwnerDocument)
        Dim createdInventoryCountElement As XmlElement = resultsDoc.DocumentElement.SelectSingleNode("inventoryCountCreate/inventoryCount")
        inventoryCount_.SetInventoryCountId(createdInventoryCountElement.GetAttribute("id"))
        inventoryCount_.ClearUpdateFlags()
        Return inventoryCount_.InventoryCountId
    End Function

    ''' <summary>
    ''' Only fields whose Modified flags are set are sent, with frozen written as "1" or "0". IIf
    ''' returns Object, hence the ToString. ClearUpdateFlags runs only after the command returns, so
    ''' if the call throws the flags stay set and a retry resends the same changes.
    ''' </summary>
    Public Sub UpdateInventoryCount(ByVal inventoryCount_ As InventoryCount)
        ValidateConnected()
        Dim doc As XmlElement = CreateCommandDocument("inventoryCountUpdate", "4")
        Dim inventoryCountElement As XmlElement = AppendElement(doc, "inventoryCount")
        inventoryCountElement.SetAttribute("id", inventoryCount_.InventoryCountId.ToString)
        If inventoryCount_.ModifiedFrozen Then
            inventoryCountElement.SetAttribute("frozen", IIf(inventoryCount_.Frozen, "1", "0").ToString)
        End If
        If inventoryCount_.ModifiedName Then
            AppendObjectAsTextElement(inventoryCountElement, "name", inventoryCount_.InventoryCountName, True)
        End If
        ExecuteAndIfNecessaryTraceCommand("InventoryCount update", doc.OwnerDocument)
        inventoryCount_.ClearUpdateFlags()
    End Sub

#End Region

#Region "InventoryCountDetail"

    ''' <summary>
    ''' Requires a non-zero InventoryCountId identifying the parent count. When IdTypeOnCreate is
    ''' Nothing, the item is referenced by serial number name. The PurchaseProductVariant type sends
    ''' a product variant id, and any other type sends a serial number id. The reply's id attribute
    ''' is parsed as a Guid, stored on the object and returned.
    ''' </summary>
    Public Function CreateInventoryCountDetail(ByVal inventoryCountDetail_ As InventoryCountDetail) As Guid
        If inventoryCountDetail_.InventoryCountId = 0 Then Throw New Exception("When creating an inventory count detail, you must use a new InventoryCountDetail object")
        ValidateConnected()
        Dim doc As XmlElement = CreateCommandDocument("inventoryCountDetailCreate", "4")
        Dim inventoryCountDetailElement As XmlElement = AppendElement(doc, "inventoryCountDetail")
        AppendElement(inventoryCountDetailElement, "inventoryCount").SetAttribute("id", inventoryCountDetail_.InventoryCountId.ToString)
        AppendObjectAsTextElement(inventoryCountDetailElement, "countType", inventoryCountDetail_.CountType, False)


        If inventoryCountDetail_.IdTypeOnCreate Is Nothing Then
            AppendObjectAsTextElement(AppendElement(inventoryCountDetailElement, "serialNumber"), "name", inventoryCountDetail_.SerialNumberName, True)
        Else
            Select Case CType(inventoryCountDetail_.IdTypeOnCreate, InventoryCountDetail.IdType_Enum)
                Case InventoryCountDetail.IdType_Enum.PurchaseProductVariant_IdType
                    Dim purchaseProductVariantElement As XmlElement = AppendElement(inventoryCountDetailElement, "purchaseProductVariant")
                    purchaseProductVariantElement.SetAttribute("id", inventoryCountDetail_.PurchaseProductVariantId.ToString)
                Case Else
                    Dim serialNumberElement As XmlElement = AppendElement(inventoryCountDetailElement, "serialNumber")
                    serialNumberElement.SetAttribute("id", inventoryCountDetail_.SerialNumberId.ToString)
            End Select
        End If
        AppendObjectAsTextElement(inventoryCountDetailElement, "quantity", inventoryCountDetail_.Quantity, False)
        AppendObjectAsTextElement(inventoryCountDetailElement, "location", inventoryCountDetail_.Location, False)
        Dim resultsDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("InventoryCountDetail create", doc.OwnerDocument)
        Dim createdInventoryCountDetailElement As XmlElement = resultsDoc.DocumentElement.SelectSingleNode("inventoryCountDetailCreate/inventoryCountDetail")
        inventoryCountDetail_.SetId(New Guid(createdInventoryCountDetailElement.GetAttribute("id")))
        inventoryCountDetail_.ClearUpdateFlags()
        Return inventoryCountDetail_.Id
    End Function

    ''' <summary>
    ''' Get all the InventoryCountDetails associated with this InventoryCount.
    ''' </summary>
    Public Function GetInventoryCountDetails(ByVal inventoryCountId_ As Integer) As List(Of InventoryCountDetail)
        ' Always sends a query, because a single id never makes an empty filter. The connection is
        ' checked before the command is built.
        ValidateConnected()
        Dim result As New List(Of InventoryCountDetail)

        Dim doc As XmlElement = CreateCommandDocument("inventoryCountDetailQuery", "4")

        Dim filter As XmlElement = AppendElement(doc, "filter")
        AppendElement(filter, "inventoryCount").SetAttribute("id", inventoryCountId_.ToString)

        Dim include As XmlElement = AppendElement(doc, "include")
        AppendElement(include, "all")

        Dim resultsDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("InventoryCountDetail query", doc.OwnerDocument)
        For Each e As XmlElement In resultsDoc.DocumentElement.SelectNodes("inventoryCountDetailQuery/inventoryCountDetail")
            result.Add(GetInventoryCountDetailFromInventoryCountDetailElement(e))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Get the InventoryCountDetail with this id.
    ''' </summary>
    Public Function GetInventoryCountDetail(ByVal inventoryCountDetailId_ As Guid) As InventoryCountDetail
        Dim inventoryCountDetails As List(Of InventoryCountDetail) = GetInventoryCountDetails(New Guid() {inventoryCountDetailId_})
        If inventoryCountDetails.Count > 0 Then
            Return inventoryCountDetails(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Get the InventoryCountDetails with these ids.
    ''' </summary>
    Public Function GetInventoryCountDetails(ByVal inventoryCountDetailIds_ As IEnumerable(Of Guid)) As List(Of InventoryCountDetail)
        ' A Nothing sequence returns an empty list immediately. Each Guid is written in "D"
        ' format, meaning hyphenated 8-4-4-4-12 hex groups without braces, and upper-cased.
        ' DeleteInventoryCountDetails sends ids in this same form.
        Dim result As New List(Of InventoryCountDetail)
        If inventoryCountDetailIds_ Is Nothing Then Return result
        Dim doc As XmlElement = CreateCommandDocument("inventoryCountDetailQuery", "4")
        Dim nothingToSend As Boolean = True

        Dim filter As XmlElement = AppendElement(doc, "filter")
        For Each inventoryCountDetailId As Guid In inventoryCountDetailIds_
            nothingToSend = False
            AppendElement(filter, "inventoryCountDetail").SetAttribute("id", inventoryCountDetailId.ToString("D").ToUpper)
        Next

        If nothingToSend Then Return result 'don't waste time querying the server if there is nothing filtered for

        ValidateConnected()
        Dim include As XmlElement = AppendElement(doc, "include")
        AppendElement(include, "all")

        Dim resultsDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("InventoryCountDetail query", doc.OwnerDocument)
        For Each e As XmlElement In resultsDoc.DocumentElement.SelectNodes("inventoryCountDetailQuery/inventoryCountDetail")
            result.Add(GetInventoryCountDetailFromInventoryCountDetailElement(e))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fills the detail through its Set methods plus the Location property. The countTimestamp must
    ''' be present and parse to a value, because .Value is taken directly. The product variant and
    ''' product ids are required, while the serial number id is read as nullable. ClearUpdateFlags
    ''' runs last, so the loaded object starts with no pending modifications.
    ''' </summary>
    Private Function GetInventoryCountDetailFromInventoryCountDetailElement(ByVal element_ As XmlElement) As InventoryCountDetail
        Dim result As New InventoryCountDetail
        result.SetCountedBy(GetTextOfChildIfThere(element_, "countedBy", ""))
        result.SetCountTimestamp(ParseDateTime(GetTextOfChildIfThere(element_, "countTimestamp", "")).Value)
        result.SetCountType(GetTextOfChildIfThere(element_, "countType", ""))
        result.Location = GetTextOfChildIfThere(element_, "location", "")

        Dim purchaseProductVariantElement As XmlElement = GetChildElementIfThere(element_, "purchaseProductVariant")
        result.SetPurchaseProductVariantId(purchaseProductVariantElement.GetAttribute("id"))
        result.SetPurchaseProductVariantName(GetTextOfChildIfThere(purchaseProductVariantElement, "name", ""))

        Dim purchaseProductElement As XmlElement = GetChildElementIfThere(element_, "purchaseProduct")
        result.SetPurchaseProductId(purchaseProductElement.GetAttribute("id"))
        result.SetPurchaseProductName(GetTextOfChildIfThere(purchaseProductElement, "name", ""))

        result.SetQuantity(Decimal.Parse(GetTextOfChildIfThere(element_, "quantity", ""), CultureInfo.InvariantCulture))
        result.SetInventoryCountId(GetChildElementIfThere(element_, "inventoryCount").GetAttribute("id"))

        Dim serialNumberElement As XmlElement = GetChildElementIfThere(element_, "serialNumber")
        result.SetSerialNumberId(GetNullableIntFromAttribute(serialNumberElement, "id", False, Nothing))
        result.SetSerialNumberName(GetTextOfChildIfThere(serialNumberElement, "name", ""))

        result.SetId(New Guid(element_.GetAttribute("id")))

        result.ClearUpdateFlags()

        Return result
    End Function

    Public Sub DeleteInventoryCountDetail(ByVal inventoryCountDetailId_ As Guid)
        DeleteInventoryCountDetails(New Guid() {inventoryCountDetailId_})
    End Sub

    ''' <summary>
    ''' Converts each Guid to the same upper-case "D" string used by the query before handing the
    ''' list to DeleteByIds.
    ''' </summary>
    Public Sub DeleteInventoryCountDetails(ByVal inventoryCountDetailIds_ As IEnumerable(Of Guid))
        Dim ids As New List(Of String)
        For Each i As Guid In inventoryCountDetailIds_
            ids.Add(i.ToString("D").ToUpper)
        Next
        DeleteByIds(ids, "inventoryCountDetail", "Inventory Count Detail", Nothing, Nothing)
    End Sub

#End Region

#Region "PurchaseProduct"

    ''' <summary>
    ''' Queries a single id and returns Nothing when no product comes back.
    ''' </summary>
    Public Function GetPurchaseProduct(ByVal purchaseProductId_ As Integer) As PurchaseProduct
        Dim products As List(Of PurchaseProduct) = GetPurchaseProducts(New Integer() {purchaseProductId_})

        If products.Count = 0 Then Return Nothing

        Return products(0)
    End Function

    ''' <summary>
    ''' Get the PurchaseProducts with the ids provided.
    ''' </summary>
    Public Function GetPurchaseProducts(ByVal purchaseProductIds_ As IEnumerable(Of Integer)) As List(Of PurchaseProduct)
        ' Shares one query routine with the sell products, where True selects purchase products.
        Return GetPurchaseOrSellProducts(purchaseProductIds_, True)
    End Function

    ''' <summary>
    ''' Get all the PurchaseProducts.
    ''' </summary>
    Public Function GetPurchaseProducts() As List(Of PurchaseProduct)
        ' Passes Nothing as the id list, so the shared routine receives no ids to filter on.
        Return GetPurchaseProducts(Nothing)
    End Function


#End Region

#Region "SellProduct"

    ''' <summary>
    ''' Queries a single id and returns Nothing when no product comes back.
    ''' </summary>
    Public Function GetSellProduct(ByVal sellProductId_ As Integer) As SellProduct
        Dim products As List(Of SellProduct) = GetSellProducts(New Integer() {sellProductId_})

        If products.Count = 0 Then Return Nothing

        Return products(0)
    End Function

    ''' <summary>
    ''' Get the SellProducts with the ids provided.
    ''' </summary>
    Public Function GetSellProducts(ByVal sellProductIds_ As IEnumerable(Of Integer)) As List(Of SellProduct)
        ' Uses the same shared routine as the purchase products, with False selecting sell
        ' products.
        Return GetPurchaseOrSellProducts(sellProductIds_, False)
    End Function

    ''' <summary>
    ''' Get all the SellProducts.
    ''' </summary>
    Public Function GetSellProducts() As List(Of SellProduct)
        ' Passes Nothing as the id list, so the shared routine receives no ids to filter on.
        Return GetSellProducts(Nothing)
    End Function

#End Region

End Class
