' Builds version "4" XML command documents that query cost lists, jobs, attached files and form
' templates, or delete files. Each one is sent through ExecuteAndIfNecessaryTraceCommand, and the
' response elements are mapped into the library's objects. A query starts with
' CreateCommandDocument, whose result is used as the command element, then gets optional filter
' and include children. The code then selects "<command>/<item>" nodes under the response root and
' hands each to a GetXFromXElement helper. Those helpers read child text with an empty-string
' default and call ClearUpdateFlags last, so freshly loaded objects start unmodified. Public
' overloads funnel into private workers that take id sequences, where Nothing means no filter.
Imports System.Xml

Imports Velberix.JobTrackerAPI4.modXMLHelperFunctions

Partial Public Class Connection

  ''' <summary>
  ''' Maps a ship-to location element; the id attribute and the seqNum child must hold integers,
  ''' because CInt of the empty-string default throws.
  ''' </summary>
  Private Function GetShipToLocationFromShipToLocationElement(ByVal shipToLocationElement_ As XmlElement) As ShipToLocation
    Dim id = CInt(shipToLocationElement_.GetAttribute("id"))
    Dim shipToLocation As New ShipToLocation(id)
    shipToLocation.ShipToLocationName = GetTextOfChildIfThere(shipToLocationElement_, "name", "")
    ' True only when the attribute is exactly "1"; a missing attribute reads as "" and gives
    ' False.
    shipToLocation.IsInactive = ("1" = shipToLocationElement_.GetAttribute("isInactive"))
    ' When the address child is absent, GetAddressFromAddressElement receives Nothing and returns
    ' Nothing, so the address stays empty.
    shipToLocation.Address = GetAddressFromAddressElement(GetChildElementIfThere(shipToLocationElement_, "address"))
    shipToLocation.SetSeqNum(CInt(GetTextOfChildIfThere(shipToLocationElement_, "seqNum", "")))
    ' Cleared after all setters so the values just loaded from the server do not count as pending
    ' changes.
    shipToLocation.ClearUpdateFlags()
    Return shipToLocation
  End Function

#Region " cost list "

  ''' <summary>
  ''' Fetches one cost list by running the list worker with a one-id filter, and returns Nothing
  ''' when the server sends back no match.
  ''' </summary>
  Public Function GetCostList(ByVal costListId_ As Integer) As CostList
    ' Zero is rejected before any command is built.
    If 0 = costListId_ Then Throw New Exception("Invalid argument.  costListId_ can not be '0'.")
    Dim costLists = Me.GetCostLists(New Integer() {costListId_})
    If 0 = costLists.Count Then
      Return Nothing
    Else
      Return costLists(0)
    End If

  End Function

  Public Function GetCostLists() As List(Of CostList)
    ' Nothing means no filter element, so the server is asked for every cost list.
    Return Me.GetCostLists(Nothing)
  End Function

  ''' <summary>
  ''' Treats Nothing as no filter, and a non-Nothing but empty sequence as a filter that can match
  ''' nothing. For example, {} returns an empty list without contacting the server, while {5, 7}
  ''' sends a filter with two costList elements.
  ''' </summary>
  Private Function GetCostLists(ByVal costListIds_ As IEnumerable(Of Integer)) As List(Of CostList)
    Dim result As New List(Of CostList)
    Dim cmdDoc = CreateCommandDocument("costListQuery", "4")
    Dim isInvalidFilter As Boolean = False
    If costListIds_ IsNot Nothing Then
      ' Set before the loop and cleared by the first id, so it stays True only when the sequence
      ' yields no ids.
      isInvalidFilter = True
      Dim filterElt = modXMLHelperFunctions.AppendElement(cmdDoc, "filter")
      For Each costListId In costListIds_
        isInvalidFilter = False
        modXMLHelperFunctions.AppendElement(filterElt, "costList").SetAttribute("id", costListId.ToString)
      Next
    End If
    If Not (isInvalidFilter) Then
      ' Reached only when a request will actually be sent, so an empty filter returns an empty
      ' list even while disconnected.
      Me.ValidateConnected()
      ' The include asks for the cost list name and the supplier name, the fields that
      ' GetCostListFromCostListElement reads.
      Dim includeElt = modXMLHelperFunctions.AppendElement(cmdDoc, "include")
      modXMLHelperFunctions.AppendElement(includeElt, "name")
      modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(includeElt, "supplier"), "name")

      Dim xmlResp = Me.ExecuteAndIfNecessaryTraceCommand("CostList query", cmdDoc.OwnerDocument)
      ' The XPath is relative to the response root element.
      For Each costListElt As XmlElement In xmlResp.DocumentElement.SelectNodes("costListQuery/costList")
        result.Add(Me.GetCostListFromCostListElement(costListElt))
      Next
    End If
    Return result

  End Function

  Private Function GetCostListFromCostListElement(ByVal costListElement_ As XmlElement) As CostList
    Dim id = CInt(costListElement_.GetAttribute("id"))
    Dim costList As New CostList(id)
    costList.CostListName = GetTextOfChildIfThere(costListElement_, "name", "")

    ' The supplier id and name come from the supplier child requested by the include in
    ' GetCostLists.
    Dim supplierElt = GetChildElementIfThere(costListElement_, "supplier")
    costList.SetSupplier(CInt(supplierElt.GetAttribute("id")), GetTextOfChildIfThere(supplierElt, "name", ""))

    ' Cleared last so the loaded name and supplier are not reported as updates.
    costList.ClearUpdateFlags()
    Return costList
  End Function

#End Region

#Region " Job "

  ''' <summary>
  ''' Returns Nothing for a missing element, which is how GetJob yields Nothing when no job matched.
  ''' </summary>
  Private Function GetJobFromJobElement(ByVal jobElement_ As XmlElement) As Job
    If jobElement_ Is Nothing Then Return Nothing

    ' The creation date is treated as required, since .Value is taken without a HasValue check.
    Dim creationDate = ParseDate(GetTextOfChildIfThere(jobElement_, "creationDate", "")).Value
    Dim salesperson = Me.GetSalespersonFromSalespersonElement(GetChildElementIfThere(jobElement_, "salesperson"))
    Dim address = GetAddressFromAddressElement(GetChildElementIfThere(jobElement_, "address"))
    Dim id = CInt(jobElement_.GetAttribute("id"))
    Dim job As New Job(id)
    ' The contacts container is only set when a jobContacts child came back, which
    ' ExecuteGetJobQuery requests only when includeContacts_ is set.
    Dim contactsElt = GetChildElementIfThere(jobElement_, "jobContacts")
    If contactsElt IsNot Nothing Then
      job.SetContacts(New JobContactContainer)
      For Each jobContactElt As XmlElement In contactsElt.SelectNodes("jobContact")
        ' The jobContact element itself is read as the address, matching the include that lists
        ' address fields directly under jobContact.
        Dim contactAddress = GetAddressFromAddressElement(jobContactElt)
        job.Contacts.AddJobContact(New JobContact(CInt(jobContactElt.GetAttribute("id")), contactAddress))
      Next
    End If
    Dim jobPhases As New List(Of JobPhase)
    Dim jobPhasesElt = GetChildElementIfThere(jobElement_, "jobPhases")
    If jobPhasesElt IsNot Nothing Then
      For Each jobPhaseElt As XmlElement In jobPhasesElt.SelectNodes("jobPhase")
        ' Each phase is built with the owning job's id.
        jobPhases.Add(Me.GetJobPhaseFromJobPhaseElement(jobPhaseElt, id))
      Next
    End If
    job.JobName = GetTextOfChildIfThere(jobElement_, "name", "")
    job.Notes = Me.CanonicalizeMultiLineTextFromResponse(GetTextOfChildIfThere(jobElement_, "notes", ""))
    job.CreationDate = creationDate
    ' The salesperson is optional; the job keeps its default when the child is missing.
    If salesperson IsNot Nothing Then job.SetSalesperson(salesperson.SalespersonId, salesperson.SalespersonName)
    job.Address = address
    Dim accountElt = GetChildElementIfThere(jobElement_, "account")
    ' The account child supplies both the id and the name; ExecuteGetJobQuery always requests the
    ' account name.
    job.SetAccountId(CInt(accountElt.GetAttribute("id")))
    job.SetAccountName(GetTextOfChildIfThere(accountElt, "name", ""))

    job.JobPhases = jobPhases
    ' Custom fields are read from the job element's direct customField children.
    job.SetCustomFieldValues(GetCustomFieldValuesForObject(jobElement_))
    Dim processElement = GetChildElementIfThere(jobElement_, "process")
    job.SetProcessId(CInt(processElement.GetAttribute("id")))
    job.SetProcessName(GetTextOfChildIfThere(processElement, "name", ""))
    ' Cleared after everything is assigned, so the loaded state is the baseline for later change
    ' tracking.
    job.ClearUpdateFlags()

    Return job
  End Function

  ''' <summary>
  ''' Builds one container entry per direct customField child, setting the field's id, name, data
  ''' type, optional value id and a single text value.
  ''' </summary>
  Private Function GetCustomFieldValuesForObject(ByVal objectElement_ As XmlElement) As CustomFieldValueContainer
    Dim result As New CustomFieldValueContainer

    Dim customFieldValue As CustomFieldValue
    For Each customFieldValueElt As Xml.XmlElement In objectElement_.SelectNodes("customField")
      Dim dataType As String
      Dim url As String
      Dim customFieldId = CInt(customFieldValueElt.GetAttribute("id"))
      Dim customFieldName = GetTextOfChildIfThere(customFieldValueElt, "name", "")
      dataType = customFieldValueElt.GetAttribute("dataType")
      Dim textValue = GetTextOfChildIfThere(customFieldValueElt, "text", "")
      Dim valueElement = GetChildElementIfThere(customFieldValueElt, "value")

      Dim fieldValueId As Integer? = Nothing

      ' fieldValueId stays Nothing unless a value child exists and carries an id attribute.
      If valueElement IsNot Nothing AndAlso valueElement.HasAttribute("id") Then
        fieldValueId = CInt(valueElement.GetAttribute("id"))
      End If

      Dim valueValue = GetTextOfChildIfThere(customFieldValueElt, "value", "")
      Dim numberValue = GetTextOfChildIfThere(customFieldValueElt, "number", "")
      Dim dateValue = GetTextOfChildIfThere(customFieldValueElt, "date", "")
      url = GetTextOfChildIfThere(customFieldValueElt, "url", "")
      customFieldValue = result.AddCustomFieldValue(customFieldId, customFieldName, dataType)
      ' Absent children contribute "", so a field carrying only <number>42</number> yields "42".
      ' If several children are present, their texts are joined in the order text, value, number,
      ' date, url.
      Dim finalValue = Me.CanonicalizeMultiLineTextFromResponse(textValue & _
                                                                valueValue & _
                                                                numberValue & _
                                                                dateValue & _
                                                                url)
      ' fieldValueId may be Nothing when the value child is absent or has no id attribute.
      customFieldValue.SetFieldIdAndValue(fieldValueId, finalValue)
      ' Each entry is cleared individually so the loaded values are not seen as edits.
      customFieldValue.ClearUpdateFlags()
    Next
    Return result
  End Function

  ''' <summary>
  ''' Returns Nothing for a missing element. Otherwise it reads the same thirteen fields that
  ''' AddressIncludeFields requests, in the Address constructor's parameter order.
  ''' </summary>
  Private Function GetAddressFromAddressElement(ByVal addressElement_ As XmlElement) As Address
    If addressElement_ Is Nothing Then
      GetAddressFromAddressElement = Nothing
      Return Nothing
    End If

    Dim contactName = GetTextOfChildIfThere(addressElement_, "contactName", "")
    Dim addressLine1 = GetTextOfChildIfThere(addressElement_, "addressLine1", "")
    Dim addressLine2 = GetTextOfChildIfThere(addressElement_, "addressLine2", "")
    Dim city = GetTextOfChildIfThere(addressElement_, "city", "")
    Dim state = GetTextOfChildIfThere(addressElement_, "state", "")
    Dim zip = GetTextOfChildIfThere(addressElement_, "zip", "")
    Dim country = GetTextOfChildIfThere(addressElement_, "country", "")
    Dim phone = GetTextOfChildIfThere(addressElement_, "phone", "")
    Dim phone2 = GetTextOfChildIfThere(addressElement_, "phone2", "")
    Dim cell = GetTextOfChildIfThere(addressElement_, "cell", "")
    Dim fax = GetTextOfChildIfThere(addressElement_, "fax", "")
    Dim email = GetTextOfChildIfThere(addressElement_, "email", "")
    ' Notes are the only multi-line address field, and only they are canonicalized.
    Dim notes = Me.CanonicalizeMultiLineTextFromResponse(GetTextOfChildIfThere(addressElement_, "notes", ""))
    GetAddressFromAddressElement = New Address(contactName, _
                                               addressLine1, _
                                               addressLine2, _
                                               city, _
                                               state, _
                                               zip, _
                                               country, _
                                               phone, _
                                               phone2, _
                                               cell, _
                                               fax, _
                                               email, _
                                               notes)
    ' Works on the function-name variable, whose value is what End Function returns.
    GetAddressFromAddressElement.ClearUpdateFlags()

  End Function

  ''' <summary>
  ''' Builds and sends a job query. A positive accountId_ filters by account and ignores jobId_;
  ''' otherwise the filter is the single job jobId_. For example, GetJobsForAccount(12, 3) sends a
  ''' processes filter with process id 3 plus account id 12.
  ''' </summary>
  Private Function ExecuteGetJobQuery(ByVal accountId_ As Integer, _
                                   ByVal jobId_ As Integer, _
                                   ByVal includeContacts_ As Boolean, _
                                   ByVal includeJobPhases_ As Boolean, _
                                   ByVal processIds_ As IEnumerable(Of Integer)) As Xml.XmlDocument
    Me.ValidateConnected()
    Dim cmdDoc = CreateCommandDocument("jobQuery", "4")
    Dim filterElt = modXMLHelperFunctions.AppendElement(cmdDoc, "filter")

    If processIds_ IsNot Nothing Then
      ' A separate enumerator probes for emptiness. An empty sequence is replaced by {0}, so a
      ' processes filter is still sent rather than dropped.
      If Not (processIds_.GetEnumerator.MoveNext) Then
        processIds_ = New Integer() {0}
      End If
      Dim processesElt = modXMLHelperFunctions.AppendElement(filterElt, "processes")
      For Each processId In processIds_
        modXMLHelperFunctions.AppendElement(processesElt, "process").SetAttribute("id", processId.ToString)
      Next
    End If

    ' GetJob passes 0 here, which selects the job branch.
    If accountId_ > 0 Then
      modXMLHelperFunctions.AppendElement(filterElt, "account").SetAttribute("id", "" & accountId_)
    Else
      modXMLHelperFunctions.AppendElement(filterElt, "job").SetAttribute("id", "" & jobId_)
    End If
    Dim includeElt = modXMLHelperFunctions.AppendElement(cmdDoc, "include")
    If includeContacts_ Then
      ' Address fields are listed directly under jobContact, matching how GetJobFromJobElement
      ' reads each jobContact as an address.
      AppendElements(modXMLHelperFunctions.AppendElement(includeElt, "jobContact"), AddressIncludeFields)
    End If
    If includeJobPhases_ Then
      modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(includeElt, "jobPhase"), "all")
    End If
    ' Requests jobCustomField with name, dataType and allFieldTypes, which feed
    ' GetCustomFieldValuesForObject.
    AddObjectCustomFieldIncludeElements(includeElt, "job")
    AppendElements(includeElt, "name", "creationDate", "notes")
    modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(includeElt, "process"), "name")
    modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(includeElt, "salesperson"), "name")
    modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(includeElt, "account"), "name")
    ' Requests the job address fields read by GetAddressFromAddressElement.
    AppendAddressInclude(includeElt)
    Return Me.ExecuteAndIfNecessaryTraceCommand("Job query", cmdDoc.OwnerDocument)

  End Function

  ''' <summary>
  ''' Appends an include element named prefix_ plus "CustomField"; for example, "job" gives
  ''' jobCustomField and "file" gives fileCustomField.
  ''' </summary>
  Private Sub AddObjectCustomFieldIncludeElements(ByVal parentIncludeElement_ As XmlElement, _
                                                  ByVal prefix_ As String)
    Dim customFieldIncludeElt = AppendElement(parentIncludeElement_, prefix_ & "CustomField")
    AppendElements(customFieldIncludeElt, "name", "dataType", "allFieldTypes")
  End Sub

  ''' <summary>
  ''' A new array is returned on each call. Adding a field here also needs a matching read and
  ''' constructor argument in GetAddressFromAddressElement.
  ''' </summary>
  Private Function AddressIncludeFields() As String()
    Return New String() {"contactName", _
                         "addressLine1", _
                         "addressLine2", _
                         "city", _
                         "state", _
                         "zip", _
                         "country", _
                         "phone", _
                         "phone2", _
                         "cell", _
                         "fax", _
                         "email", _
                         "notes"}
  End Function

  Private Sub AppendAddressInclude(ByVal includeElement_ As XmlElement)
    modXMLHelperFunctions.AppendElements( _
      modXMLHelperFunctions.AppendElement(includeElement_, "address"), _
      AddressIncludeFields)
  End Sub
  Public Function GetJobsForAccount(ByVal accountId_ As Integer, _
                                    Optional ByVal includeContacts_ As Boolean = False, _
                                    Optional ByVal includeJobPhases_ As Boolean = False) As List(Of Job)

    ' Nothing means no processes filter, so jobs of every process are returned.
    Return GetJobsForAccount(accountId_, includeContacts_, includeJobPhases_, Nothing)

  End Function

  Public Function GetJobsForAccount(ByVal accountId_ As Integer, _
                                    ByVal processId_ As Integer, _
                                    Optional ByVal includeContacts_ As Boolean = False, _
                                    Optional ByVal includeJobPhases_ As Boolean = False) As List(Of Job)

    ' Wraps the single process id in an array so the worker sends a one-entry processes filter.
    Return GetJobsForAccount(accountId_, includeContacts_, includeJobPhases_, New Integer() {processId_})
  End Function

  Private Function GetJobsForAccount(ByVal accountId_ As Integer, _
                                    ByVal includeContacts_ As Boolean, _
                                    ByVal includeJobPhases_ As Boolean, _
                                    ByVal processIds_ As IEnumerable(Of Integer)) As List(Of Job)
    Dim result As New List(Of Job)
    ' The job id is 0 because the account filter is used whenever accountId_ is positive.
    Dim xmlSource = Me.ExecuteGetJobQuery(accountId_, 0, includeContacts_, includeJobPhases_, processIds_)

    For Each jobElt As XmlElement In xmlSource.DocumentElement.SelectNodes("jobQuery/job")
      result.Add(Me.GetJobFromJobElement(jobElt))
    Next

    Return result

  End Function

  ''' <summary>
  ''' Fetches one job by id. accountId_ is 0 so the query filters by job, and the first jobQuery/job
  ''' element is mapped, or Nothing is returned when there is none.
  ''' </summary>
  Public Function GetJob(ByVal jobId_ As Integer, _
                         Optional ByVal includeContacts_ As Boolean = False, _
                         Optional ByVal includeJobPhases_ As Boolean = False) As Job

    Return Me.GetJobFromJobElement(GetChildElementIfThere(Me.ExecuteGetJobQuery(0, jobId_, includeContacts_, includeJobPhases_, Nothing).DocumentElement, "jobQuery/job"))

  End Function


#Region " File functions "

  ''' <summary>
  ''' Each AttachedFile from the shared worker is converted to JobFile on Add. The same pattern is
  ''' used for every parent type below.
  ''' </summary>
  Public Function GetJobFiles(ByVal jobId_ As Integer, ByVal includeJobPhases_ As Boolean) As List(Of JobFile)
    Dim result As New List(Of JobFile)
    For Each file In Me.GetFilesOfStandardParentObject(jobId_, "job", includeJobPhases_)
      result.Add(file)
    Next
    Return result
  End Function

  ''' <summary>
  ''' Returns all of the account's files.
  ''' </summary>
  Public Function GetAccountFiles(ByVal accountId_ As Integer) As List(Of AccountFile)
    Dim result As New List(Of AccountFile)
    For Each file In Me.GetFilesOfStandardParentObject(accountId_, "account")
      result.Add(file)
    Next
    Return result
  End Function

  Friend Function GetQuoteFiles(ByVal quoteId_ As Integer) As List(Of QuoteFile)
    Dim result As New List(Of QuoteFile)
    For Each file In Me.GetFilesOfStandardParentObject(quoteId_, "quote")
      result.Add(file)
    Next
    Return result
  End Function

  Public Function GetPurchaseOrderFiles(ByVal poId_ As Integer) As List(Of PurchaseOrderFile)
    Dim result As New List(Of PurchaseOrderFile)
    For Each file In Me.GetFilesOfStandardParentObject(poId_, "purchaseOrder")
      result.Add(file)
    Next
    Return result
  End Function

  Public Function GetSupplierFiles(ByVal supplierId_ As Integer) As List(Of SupplierFile)
    Dim result As New List(Of SupplierFile)
    For Each file In Me.GetFilesOfStandardParentObject(supplierId_, "supplier")
      result.Add(file)
    Next
    Return result
  End Function

  Public Function GetSerialNumberFiles(ByVal serialNumberId_ As Integer) As List(Of SerialNumberFile)
    Dim result As New List(Of SerialNumberFile)
    For Each file In Me.GetFilesOfStandardParentObject(serialNumberId_, "serialNumber")
      result.Add(file)
    Next
    Return result
  End Function

  ''' <summary>
  ''' Looks up a single file by file id, using the job parent type name and optionally including job
  ''' phases.
  ''' </summary>
  Public Function GetJobFile(ByVal fileId_ As Integer, ByVal includeJobPhases_ As Boolean) As JobFile
    Return Me.GetFileOfStandardParentObject(fileId_, "job", includeJobPhases_)
  End Function

  Public Function GetAccountFile(ByVal fileId_ As Integer) As AccountFile
    Return Me.GetFileOfStandardParentObject(fileId_, "account", False)
  End Function

  Friend Function GetQuoteFile(ByVal fileId_ As Integer) As QuoteFile
    Return Me.GetFileOfStandardParentObject(fileId_, "quote", False)
  End Function

  Public Function GetPurchaseOrderFile(ByVal fileId_ As Integer) As PurchaseOrderFile
    Return Me.GetFileOfStandardParentObject(fileId_, "purchaseOrder", False)
  End Function

  Public Function GetSupplierFile(ByVal fileId_ As Integer) As SupplierFile
    Return Me.GetFileOfStandardParentObject(fileId_, "supplier", False)
  End Function

  Public Function GetSerialNumberFile(ByVal fileId_ As Integer) As SerialNumberFile
    Return Me.GetFileOfStandardParentObject(fileId_, "serialNumber", False)
  End Function

#End Region

#Region " form template "

  ''' <summary>
  ''' Runs the template worker with a one-id filter and no process filter, and returns Nothing when
  ''' no template comes back.
  ''' </summary>
  Public Function GetFormTemplate(ByVal formTemplateId_ As Integer, _
                                  ByVal includeFields_ As Boolean) As FormTemplate
    Dim templates = Me.GetFormTemplateOrTemplates(includeFields_, New Integer() {formTemplateId_}, Nothing)
    If templates.Count = 0 Then
      Return Nothing
    Else
      Return templates(0)
    End If

  End Function

  Public Function GetFormTemplates(ByVal includeFields_ As Boolean) As List(Of FormTemplate)
    ' Nothing for both filters requests every template.
    Return Me.GetFormTemplateOrTemplates(includeFields_, Nothing, Nothing)
  End Function

  Public Function GetFormTemplates(ByVal includeFields_ As Boolean, ByVal processId_ As Integer) As List(Of FormTemplate)
    Return Me.GetFormTemplateOrTemplates(includeFields_, Nothing, New Integer() {processId_})
  End Function

  ''' <summary>
  ''' A Nothing list is turned into an empty one, so this overload then returns an empty list
  ''' instead of fetching every template.
  ''' </summary>
  Public Function GetFormTemplates(ByVal formTemplateIds_ As IEnumerable(Of Integer), ByVal includeFields_ As Boolean) As List(Of FormTemplate)
    If formTemplateIds_ Is Nothing Then formTemplateIds_ = New Integer() {}
    Return Me.GetFormTemplateOrTemplates(includeFields_, formTemplateIds_, Nothing)
  End Function

  ''' <summary>
  ''' Connection is validated before the empty check, unlike GetCostLists. A non-Nothing but empty
  ''' id sequence skips the query and returns an empty list. The filter element is created lazily
  ''' and shared by the template ids and the processes.
  ''' </summary>
  Friend Function GetFormTemplateOrTemplates(ByVal includeFields_ As Boolean, _
                                             ByVal formTemplateIds_ As IEnumerable(Of Integer), _
                                             ByVal processIds_ As IEnumerable(Of Integer)) As List(Of FormTemplate)
    Dim result As New List(Of FormTemplate)

    Me.ValidateConnected()
    Dim doSearch As Boolean = True
    If formTemplateIds_ IsNot Nothing Then doSearch = formTemplateIds_.GetEnumerator.MoveNext
    If doSearch Then
      Dim cmdDoc = CreateCommandDocument("jobFormTemplateQuery", "4")

      Dim filterElt As XmlElement = Nothing
      If formTemplateIds_ IsNot Nothing Then
        filterElt = modXMLHelperFunctions.AppendElement(cmdDoc, "filter")
        For Each formTemplateId In formTemplateIds_
          modXMLHelperFunctions.AppendElement(filterElt, "formTemplate").SetAttribute("id", formTemplateId.ToString)
        Next
      End If
      If processIds_ IsNot Nothing Then
        ' Creates the filter here only when no template ids already created it.
        If filterElt Is Nothing Then filterElt = modXMLHelperFunctions.AppendElement(cmdDoc, "filter")
        AppendProcessesToFilter(filterElt, processIds_)
      End If

      Dim includeElt = modXMLHelperFunctions.AppendElement(cmdDoc, "include")
      ' Requests processes, name, isInactive and seqNum for each template.
      modXMLHelperFunctions.AppendElements(includeElt, "processes", "name", "isInactive", "seqNum")

      If includeFields_ Then
        Dim formFieldElt = modXMLHelperFunctions.AppendElement(includeElt, "formTemplateField")
        modXMLHelperFunctions.AppendElements(formFieldElt, "name", "isCustomSort", "dataType")
      End If
      Dim xmlResp = Me.ExecuteAndIfNecessaryTraceCommand("Job Form Template query", cmdDoc.OwnerDocument)
      For Each formTemplateElt As XmlElement In xmlResp.DocumentElement.SelectNodes("jobFormTemplateQuery/formTemplate")
        Dim formTemplate As FormTemplate
        Dim formTemplateName As String
        Dim formTemplateId As Integer
        Dim isInactive As Boolean
        formTemplateName = GetTextOfChildIfThere(formTemplateElt, "name", "")
        formTemplateId = CInt(formTemplateElt.GetAttribute("id"))
        isInactive = ("1" = formTemplateElt.GetAttribute("isInactive"))
        Dim processesElement = GetChildElementIfThere(formTemplateElt, "processes")
        ' Process ids come from the processes child requested by the include above.
        Dim processList As List(Of Integer) = BuildProcessIdList(processesElement)

        formTemplate = New FormTemplate(formTemplateId, formTemplateName, isInactive, processList)
        ' FormFields is only assigned when fields were requested; otherwise it keeps whatever
        ' FormTemplate's constructor gave it.
        If includeFields_ Then
          formTemplate.FormFields = New List(Of FormTemplateField)
          ' Fields sit under a formTemplateFields wrapper in the response, even though the include
          ' asked for formTemplateField directly.
          For Each formFieldElt As XmlElement In formTemplateElt.SelectNodes("formTemplateFields/formTemplateField")
            Dim formFieldId As Integer
            Dim formFieldName As String
            Dim formFieldDataType As String
            Dim formFieldIsCustomSort As Boolean
            formFieldId = CInt(formFieldElt.GetAttribute("id"))
            formFieldName = GetTextOfChildIfThere(formFieldElt, "name", "")
            formFieldDataType = formFieldElt.GetAttribute("dataType")
            formFieldIsCustomSort = ("1" = formFieldElt.GetAttribute("isCustomSort"))

            formTemplate.FormFields.Add(New FormTemplateField(formFieldId, formFieldName, formFieldIsCustomSort, formFieldDataType))
          Next
        End If
        result.Add(formTemplate)
      Next
    End If
    Return result

  End Function

#End Region

  Public Sub DeleteJobFile(ByVal fileId_ As Integer)
    Me.DeleteFile(fileId_, "job")
  End Sub

  Public Sub DeleteAccountFile(ByVal fileId_ As Integer)
    Me.DeleteFile(fileId_, "account")
  End Sub

  Friend Sub DeleteQuoteFile(ByVal fileId_ As Integer)
    Me.DeleteFile(fileId_, "quote")
  End Sub
  Public Sub DeletePurchaseOrderFile(ByVal fileId_ As Integer)
    Me.DeleteFile(fileId_, "purchaseOrder")
  End Sub
  Public Sub DeleteSerialNumberFile(ByVal fileId_ As Integer)
    Me.DeleteFile(fileId_, "serialNumber")
  End Sub

  Public Sub DeleteSupplierFile(ByVal fileId_ As Integer)
    Me.DeleteFile(fileId_, "supplier")
  End Sub

  ''' <summary>
  ''' The command name is the parent type name plus "FileDelete"; for example, "job" gives
  ''' jobFileDelete. The response document is not used.
  ''' </summary>
  Private Sub DeleteFile(ByVal fileId_ As Integer, _
                         ByVal parentFileTypeName_ As String)
    Dim cmdDoc = CreateCommandDocument(parentFileTypeName_ & "FileDelete", "4")
    modXMLHelperFunctions.AppendElement(cmdDoc, "file").SetAttribute("id", fileId_.ToString)
    Me.ExecuteAndIfNecessaryTraceCommand(parentFileTypeName_ & " File query", cmdDoc.OwnerDocument)

  End Sub

  ''' <summary>
  ''' Queries the files of one parent object. For example, "purchaseOrder" with id 9 sends
  ''' purchaseOrderFileQuery with a filter of purchaseOrder id 9, and reads
  ''' purchaseOrderFileQuery/file nodes from the response. Each file requests name, description,
  ''' size and fileCustomField values.
  ''' </summary>
  Private Function GetFilesOfStandardParentObject(ByVal parentObjectId_ As Integer, _
                                                  ByVal parentFileTypeName_ As String, _
                                                  Optional ByVal includeJobPhases_ As Boolean = False) As List(Of AttachedFile)

    Dim result As New List(Of AttachedFile)
    Dim cmdDoc = CreateCommandDocument(parentFileTypeName_ & "FileQuery", "4")
    Dim parentElt = modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(cmdDoc, "filter"), parentFileTypeName_)
    parentElt.SetAttribute("id", CStr(parentObjectId_))
    Dim includeElt = modXMLHelperFunctions.AppendElement(cmdDoc, "include")
    modXMLHelperFunctions.AppendElements(includeElt, "name", "description", "size")
    AddObjectCustomFieldIncludeElements(includeElt, "file")

    If includeJobPhases_ Then
      ' Job phases are only requested when the caller asks, which only GetJobFiles can do.
      modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(includeElt, "jobPhase"), "all")
    End If
    Dim xmlSource = Me.ExecuteAndIfNecessaryTraceCommand(parentFileTypeName_ & " File query", cmdDoc.OwnerDocument)
    For Each fileElt As XmlElement In xmlSource.DocumentElement.SelectNodes(parentFileTypeName_ & "FileQuery/file")
      result.Add(GetFileOfStandardParentObjectFromElement(fileElt, parentFileTypeName_))
    Next
    Return result

  End Function

#End Region

End Class
