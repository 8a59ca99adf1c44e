' Builds XML command documents for accounts, account contacts, jobs, job forms, account price-list
' links and custom list-of-values ordering, and runs them through
' ExecuteAndIfNecessaryTraceCommand. Each public method gets a command element from
' CreateCommandDocument with a command name and "4", appends children under it, and sends its
' OwnerDocument. Create methods read the new id from the result at "<command>/<entity>" and write
' it back into the object passed in. The private helpers emit only the parts whose Modified flags
' are set. ClearUpdateFlags runs only after the command returns, so if execution throws, the flags
' stay set and a retry sends the same changes.
Imports System.Xml
Imports System.Collections.Generic
Imports System.Collections

Partial Public Class Connection

    ''' <summary>
    ''' Sends one customFieldValue element per id, in the order the enumerable yields them, all
    ''' nested under a single customFieldType element. For example, ids {5, 3} produce
    ''' customFieldValue id="5" followed by id="3", so the caller's sequence is the order that is
    ''' sent.
    ''' </summary>
    Public Sub ReorderCustomLOVFieldValues(ByVal customFieldTypeId_ As Integer, ByVal fieldValueIds_ As IEnumerable(Of Integer))
        ValidateConnected()
        Dim doc As XmlElement = CreateCommandDocument("customLOVFieldValueReorder", "4")
        Dim customFieldType As XmlElement = modXMLHelperFunctions.AppendElement(doc, "customFieldType")
        customFieldType.SetAttribute("id", customFieldTypeId_.ToString)
        ' The loop does not check for repeated ids. Each value yielded becomes its own element, so
        ' a duplicate id is sent twice.
        For Each fieldValueId As Integer In fieldValueIds_
            Dim newFieldValue = modXMLHelperFunctions.AppendElement(customFieldType, "customFieldValue")
            newFieldValue.SetAttribute("id", fieldValueId.ToString)
        Next

        If doc.SelectSingleNode("*") IsNot Nothing Then
            ExecuteAndIfNecessaryTraceCommand("Custom List of Values field reorder", doc.OwnerDocument)
        End If
    End Sub

    Public Function CreateJobForm(ByVal jobForm_ As JobForm) As Integer
        Dim doc As XmlElement = CreateCommandDocument("jobFormCreate", "4")

        Dim jobElement As XmlElement = modXMLHelperFunctions.AppendElement(doc, "job")
        jobElement.SetAttribute("id", jobForm_.JobId.ToString)

        Dim jobFormElement As XmlElement = modXMLHelperFunctions.AppendElement(jobElement, "jobForm")
        Dim formTemplateElement As XmlElement = modXMLHelperFunctions.AppendElement(jobFormElement, "formTemplate")
        formTemplateElement.SetAttribute("id", jobForm_.FormTemplateId.ToString)
        modXMLHelperFunctions.AppendObjectAsTextElement(jobFormElement, "name", jobForm_.JobFormName, False)
        ' The whole field value container is passed in. AddFormFieldsForUpdateOrCreate sends it
        ' only when the container is Modified, and then sends only the values whose ModifiedValue
        ' flag is set.
        Me.AddFormFieldsForUpdateOrCreate(jobFormElement, jobForm_.FormTemplateId, jobForm_.FieldValues)
        ' Phases are optional on create. When JobPhases is Nothing, no phase elements are added.
        If jobForm_.JobPhases IsNot Nothing Then
            Me.AppendJobPhasesForCreateOrUpdate(jobFormElement, jobForm_.JobPhases, False)
        End If

        Dim resultDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Job Form create", doc.OwnerDocument)
        ' The new form is read from jobFormCreate/job/jobForm, which mirrors the request nesting.
        ' If the result lacks that path, resultElement is Nothing and the GetAttribute call on the
        ' next line throws.
        Dim resultElement As XmlElement = DirectCast(resultDoc.DocumentElement.SelectSingleNode("jobFormCreate/job/jobForm"), XmlElement)
        ' The id must be set before ClearUpdateFlags, and the return value is read back from the
        ' object. A non-numeric id attribute makes CInt throw before any flags are cleared.
        jobForm_.SetJobFormId(CInt(resultElement.GetAttribute("id")))
        jobForm_.ClearUpdateFlags()
        Return jobForm_.JobFormId

    End Function

    ''' <summary>
    ''' Sends only the changed parts of an existing form, identified by its JobFormId. The name and
    ''' phases are gated by flags here, and form fields are filtered inside
    ''' AddFormFieldsForUpdateOrCreate. If nothing changed, a jobForm element with only its id is
    ''' still sent.
    ''' </summary>
    Public Sub UpdateJobForm(ByVal jobForm_ As JobForm)
        Dim doc As XmlElement = CreateCommandDocument("jobFormUpdate", "4")
        Dim jobFormElement As XmlElement = modXMLHelperFunctions.AppendElement(doc, "jobForm")
        jobFormElement.SetAttribute("id", jobForm_.JobFormId.ToString)

        If jobForm_.ModifiedJobFormName Then
            modXMLHelperFunctions.AppendObjectAsTextElement(jobFormElement, "name", jobForm_.JobFormName, False)
        End If

        ' AndAlso short-circuits, so Modified is never read on a Nothing phase container.
        If jobForm_.JobPhases IsNot Nothing AndAlso jobForm_.JobPhases.Modified Then
            Me.AppendJobPhasesForCreateOrUpdate(jobFormElement, jobForm_.JobPhases, False)
        End If

        Me.AddFormFieldsForUpdateOrCreate(jobFormElement, jobForm_.FormTemplateId, jobForm_.FieldValues)

        ExecuteAndIfNecessaryTraceCommand("Job Form update", doc.OwnerDocument)

        ' Clearing the flags after a successful update means the next UpdateJobForm sends only
        ' changes made after this point.
        jobForm_.ClearUpdateFlags()

    End Sub

    ''' <summary>
    ''' Wraps the account fields in an account element that carries the id. Nothing is passed for
    ''' contacts, so contacts are never sent on update. create_ is False, so accountingId, notes and
    ''' the address are appended with the last flag set to True.
    ''' </summary>
    Public Sub UpdateAccount(ByVal account_ As Account, Optional ByVal allowDuplicates_ As Boolean = False)
        ValidateConnected()
        Dim accountElement As XmlElement

        Dim Doc As XmlElement = CreateCommandDocument("accountUpdate", "4")

        ' The allowDuplicateAccount element is an empty marker. Its presence is the only thing
        ' that carries the flag, and it sits before the account element.
        If allowDuplicates_ Then
            modXMLHelperFunctions.AppendElement(Doc, "allowDuplicateAccount")
        End If

        accountElement = modXMLHelperFunctions.AppendElement(Doc, "account")
        accountElement.SetAttribute("id", account_.AccountId.ToString)

        Me.UpdateElementForAccountUpdateOrCreate(accountElement, account_, Nothing, False)

        ExecuteAndIfNecessaryTraceCommand("Account Update", Doc.OwnerDocument)

        ' Flags are reset only after ExecuteAndIfNecessaryTraceCommand returns. An exception from
        ' the call leaves them set.
        account_.ClearUpdateFlags()

    End Sub

    ''' <summary>
    ''' Create a new Account through the API
    ''' </summary>
    ''' <param name="account_">Account object to create.</param>
    ''' <param name="contacts_">A collection of AccountContact objects associated with the Account. (Optional)</param>
    ''' <returns>AccountId from JobTracker database of the created Account</returns>
    ''' <remarks></remarks>
    Public Function CreateAccount(ByVal account_ As Account, Optional ByVal contacts_ As IEnumerable(Of AccountContact) = Nothing, Optional ByVal allowDuplicates_ As Boolean = False) As Integer
        ' Unlike UpdateAccount, the fields go directly under the command element, with no account
        ' wrapper. The result's accountCreate/account element supplies both the new account id and
        ' the ids of any contacts created with it. Those ids are matched back to the contact
        ' objects by position.
        ValidateConnected()
        Dim accountElement As XmlElement

        Dim Doc As XmlElement = CreateCommandDocument("accountCreate", "4")
        If allowDuplicates_ Then
            modXMLHelperFunctions.AppendElement(Doc, "allowDuplicateAccount")
        End If

        ' Passing Doc itself makes name, notes, address, isInactive and the accountContacts
        ' element children or attributes of the accountCreate command element.
        Me.UpdateElementForAccountUpdateOrCreate(Doc, account_, contacts_, True)

        Dim resultDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Account Create", Doc.OwnerDocument)

        ' If the response lacks accountCreate/account, accountElement is Nothing and the next line
        ' throws. In that case no id is set and the flags are not cleared.
        accountElement = DirectCast(resultDoc.DocumentElement.SelectSingleNode("accountCreate/account"), XmlElement)
        account_.SetAccountId(CInt(accountElement.GetAttribute("id")))

        account_.ClearUpdateFlags()

        ' Enumerates contacts_ a second time and restarts the counter at 0, mirroring the
        ' requestId numbering in UpdateElementForAccountUpdateOrCreate. The enumerable must yield
        ' the same contacts in the same order both times. For example, the third contact gets
        ' requestId 2 in the request and is matched here by accountContact[@requestId='2'].
        If contacts_ IsNot Nothing Then
            Dim requestId As Integer = 0
            For Each contact As AccountContact In contacts_
                'find the associated accountContact using the requestId
                Dim accountContactElement As XmlElement
                ' The XPath is relative to accountElement, so it searches
                ' accountCreate/account/accountContacts in the response, not the request.
                accountContactElement = DirectCast(accountElement.SelectSingleNode("accountContacts/accountContact[@requestId='" & requestId & "']"), XmlElement)

                ' When the response has no element for this requestId, the contact is left without
                ' an account id or contact id. No error is raised.
                If accountContactElement IsNot Nothing Then
                    contact.SetAccountId(account_.AccountId)
                    contact.SetContactId(CInt(accountContactElement.GetAttribute("id")))
                End If
                ' The counter advances even when no element was found, which keeps later contacts
                ' aligned with their request ids.
                requestId += 1
            Next
        End If

        Return account_.AccountId
    End Function

    ''' <summary>
    ''' Shared builder for account create and update. Each field is appended only when its Modified
    ''' flag is set. create_ is inverted into the last argument for accountingId, notes and the
    ''' address, so update passes True and create passes False, while name and salesperson always
    ''' pass True. Contacts are written only when a collection is given, which only CreateAccount
    ''' does.
    ''' </summary>
    Private Sub UpdateElementForAccountUpdateOrCreate(ByVal parentElement_ As XmlElement, _
                                                      ByVal account_ As Account, _
                                                      ByVal contacts_ As IEnumerable(Of AccountContact), _
                                                      ByVal create_ As Boolean)
        If account_.ModifiedAccountName Then
            'just set the name of the account and save the data
            modXMLHelperFunctions.AppendObjectAsTextElement(parentElement_, "name", account_.AccountName, True)
        End If

        If account_.ModifiedAccountingId Then
            'create the accounting id element
            modXMLHelperFunctions.AppendObjectAsTextElement(parentElement_, "accountingId", account_.AccountingId, Not create_)
        End If

        If account_.ModifiedNotes Then
            'set the account notes
            modXMLHelperFunctions.AppendObjectAsTextElement(parentElement_, "notes", account_.Notes, Not create_)
        End If

        ' isInactive is an attribute of parentElement_ with the value "1" or "0". On create that
        ' is the command element, and on update it is the account element.
        If account_.ModifiedIsInactive Then
            parentElement_.SetAttribute("isInactive", IIf(account_.IsInactive, "1", "0").ToString)
        End If

        If account_.ModifiedAddress Then
            'add the account address information
            AppendAddressNodeIfNecessary(parentElement_, account_.Address, "address", Not create_)
        End If

        ' The accountContacts element is appended whenever a collection is passed, even an empty
        ' one.
        If contacts_ IsNot Nothing Then
            'handle adding all of the account contacts
            Dim requestId As Integer = 0
            'put contacts in a contacts node
            Dim accountContactsElement As XmlElement = modXMLHelperFunctions.AppendElement(parentElement_, "accountContacts")
            For Each contact As AccountContact In contacts_

                'get the contact's address
                Dim address As Address = contact.Address
                ' A contact without an address still gets an Address object, so the call below
                ' never receives Nothing for the address. The element is forced, so a contact
                ' whose address is unchanged is still created.
                If address Is Nothing Then
                    address = New Address
                End If

                ' The last argument is True, so the helper builds an element for any non-Nothing
                ' address even if nothing in it changed. The Nothing check above guarantees that,
                ' which means accountContactElement is never Nothing here.
                Dim accountContactElement As XmlElement = Me.AppendAddressNodeIfNecessary(accountContactsElement, address, "accountContact", True)
                'set a request id so that that we can look up the contact's id after the account create has occured
                accountContactElement.SetAttribute("requestId", "" & requestId)
                requestId += 1
            Next
        End If

        If account_.ModifiedSalesperson Then
            'set the salesperson
            Dim salesPersonElement As XmlElement
            ' The salesperson name goes in as element text. The id is added as an attribute only
            ' when SalespersonId is set, so a name can be sent without an id.
            salesPersonElement = modXMLHelperFunctions.AppendObjectAsTextElement(parentElement_, "salesperson", account_.SalespersonName, True)
            If account_.SalespersonId IsNot Nothing Then
                salesPersonElement.SetAttribute("id", account_.SalespersonId.ToString)
            End If
        End If

        ' Default job templates are passed with create_ unchanged. The helper uses it to decide
        ' whether entries without a template are sent.
        Me.AppendDefaultJobTemplatesForCreateOrUpdate(parentElement_, account_.DefaultJobTemplates, create_)

        ' The prefix "account" yields accountCustomFields/accountCustomField element names.
        Me.AddCustomFieldsUpdateOrCreationElement(parentElement_, account_.CustomFieldValues, "account")

    End Sub

    ''' <summary>
    ''' Convert a Quote Type Job into an Order Job (with a new Process)
    ''' </summary>
    ''' <param name="jobId_">Id of the job</param>
    ''' <param name="processId_">Id of the new Process that the job will be moved into</param>
    ''' <remarks></remarks>
    Public Sub ConvertJob(ByVal jobId_ As Integer, ByVal processId_ As Integer)
        ' Sends a single job/process pair, with the target process id nested under the job id. No
        ' object is updated locally and nothing is read from the result.
        ValidateConnected()
        Dim Doc As XmlElement = CreateCommandDocument("jobConvert", "4")
        Dim jobElement As XmlElement = modXMLHelperFunctions.AppendElement(Doc, "job")
        jobElement.SetAttribute("id", jobId_.ToString)
        Dim processElement As XmlElement = modXMLHelperFunctions.AppendElement(jobElement, "process")
        processElement.SetAttribute("id", processId_.ToString)

        ExecuteAndIfNecessaryTraceCommand("Convert Job", Doc.OwnerDocument)

    End Sub

    ''' <summary>
    ''' The shorter overloads forward to the four-argument version. They pass Nothing for the
    ''' template, which adds no jobTemplate element, and False for duplicates and for the creation
    ''' date.
    ''' </summary>
    Public Function CreateJob(ByVal job_ As Job) As Integer
        Return CreateJob(job_, False, Nothing, False)
    End Function

    Public Function CreateJob(ByVal job_ As Job, ByVal allowDuplicates_ As Boolean) As Integer
        Return CreateJob(job_, allowDuplicates_, Nothing, False)
    End Function

    Public Function CreateJob(ByVal job_ As Job, ByVal allowDuplicates_ As Boolean, ByVal jobTemplateId_ As Integer?) As Integer
        Return CreateJob(job_, allowDuplicates_, jobTemplateId_, False)
    End Function

    ''' <summary>
    ''' Create a Job
    ''' </summary>
    ''' <param name="job_">The Job to create</param>
    ''' <param name="allowDuplicates_">Specifies whether to allow a job to be created when one exists with the same Account/Name. Default is False</param>
    ''' <returns>The Id of the ceated job</returns>
    ''' <remarks></remarks>
    Public Function CreateJob(ByVal job_ As Job, ByVal allowDuplicates_ As Boolean, ByVal jobTemplateId_ As Integer?, ByVal useSpecifiedCreationDate_ As Boolean) As Integer
        ' Writes the job fields directly under the jobCreate command element, in a fixed order:
        ' process, optional duplicate marker, account, name, salesperson, optional date, notes,
        ' template, address, contacts and custom fields. The new id is read from jobCreate/job,
        ' stored on the Job and returned after the flags are cleared.
        Dim Doc = CreateCommandDocument("jobCreate", "4")
        Dim processElement As XmlElement = modXMLHelperFunctions.AppendElement(Doc, "process")
        processElement.SetAttribute("id", job_.ProcessId.ToString)

        If allowDuplicates_ Then
            modXMLHelperFunctions.AppendElement(Doc, "allowDuplicateJob")
        End If

        Dim accountElement As XmlElement = modXMLHelperFunctions.AppendElement(Doc, "account")
        accountElement.SetAttribute("id", job_.AccountId.ToString)

        ' A Nothing return from AppendTextElementIfIsValue means no name element was added. The
        ' method throws before anything is sent to the server.
        If modXMLHelperFunctions.AppendTextElementIfIsValue(Doc, "name", job_.JobName) Is Nothing Then
            Throw New APIException(Nothing, "Missing Job Name when creating a job.", APIException.APIErrorCodes_Enum.GeneralException)
        End If

        'set the salesperson
        Dim salesPersonElement As XmlElement
        ' Salesperson is always appended on create, whether or not it was modified. Its id
        ' attribute is added only when SalespersonId is set.
        salesPersonElement = modXMLHelperFunctions.AppendObjectAsTextElement(Doc, "salesperson", job_.SalespersonName, True)
        If job_.SalespersonId IsNot Nothing Then
            salesPersonElement.SetAttribute("id", job_.SalespersonId.ToString)
        End If

        'Force the creation date to make things like imports easier
        If useSpecifiedCreationDate_ Then
            ' The creation date is written as a four-digit year, two-digit month and two-digit day
            ' joined by hyphens. It is sent only when the caller asks for it, and otherwise is
            ' left out.
            modXMLHelperFunctions.AppendTextElementIfIsValue(Doc, "creationDate", Format(job_.CreationDate, "yyyy-MM-dd"))
        End If

        modXMLHelperFunctions.AppendTextElementIfIsValue(Doc, "notes", job_.Notes)

        ' jobTemplateId_ is nullable. Nothing compared with -1 gives Nothing, which If treats as
        ' False. So Nothing and -1 skip the element, while 0 or any larger value sends jobTemplate
        ' with that id.
        If jobTemplateId_ > -1 Then
            'Default the job template
            modXMLHelperFunctions.AppendElement(Doc, "jobTemplate").SetAttribute("id", jobTemplateId_.ToString)
        End If

        'the address
        AppendAddressNodeIfNecessary(Doc, job_.Address, "address", False)

        'the job contacts
        If job_.Contacts IsNot Nothing Then
            ' Contacts are sent only when the collection exists. Each contact contributes only its
            ' ContactId.
            Me.AddJobContactsForCreateOrUpdate(Doc, job_.Contacts)
        End If

        'the custom fields
        AddCustomFieldsUpdateOrCreationElement(Doc, job_.CustomFieldValues, "job")

        Dim resultDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Job Create", Doc.OwnerDocument)

        ' If the response lacks jobCreate/job, the lookup returns Nothing and the next line
        ' throws. In that case the job keeps its old id and its flags.
        Dim jobElement As XmlElement = DirectCast(resultDoc.DocumentElement.SelectSingleNode("jobCreate/job"), XmlElement)
        job_.SetJobId(CInt(jobElement.GetAttribute("id")))
        job_.ClearUpdateFlags()
        Return job_.JobId
    End Function

    ''' <summary>
    ''' Returns the new element, or Nothing when address_ is Nothing or it is unmodified and not
    ''' forced. Any field whose own Modified flag is clear is skipped even when the element is
    ''' forced. So a forced, unchanged address yields an empty element. includeEmptyAddressFields_
    ''' is also passed through as the last argument of each field append.
    ''' </summary>
    Private Function AppendAddressNodeIfNecessary(ByVal parentElement_ As XmlElement, _
                                                  ByVal address_ As Address, _
                                                  ByVal addressElementName_ As String, _
                                                  ByVal includeEmptyAddressFields_ As Boolean) As XmlElement
        If address_ IsNot Nothing Then
            With address_
                ' Or evaluates both sides. The element is built when any address field changed, or
                ' when the caller forces it, as account contacts always do.
                If (.Modified Or includeEmptyAddressFields_) Then
                    AppendAddressNodeIfNecessary = modXMLHelperFunctions.AppendElement(parentElement_, addressElementName_)

                    If .ModifiedContactName Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "contactName", .ContactName, includeEmptyAddressFields_)
                    End If
                    If .ModifiedAddressLine1 Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "addressLine1", .AddressLine1, includeEmptyAddressFields_)
                    End If
                    If .ModifiedAddressLine2 Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "addressLine2", .AddressLine2, includeEmptyAddressFields_)
                    End If
                    If .ModifiedCity Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "city", .City, includeEmptyAddressFields_)
                    End If
                    If .ModifiedState Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "state", .State, includeEmptyAddressFields_)
                    End If
                    If .ModifiedZip Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "zip", .Zip, includeEmptyAddressFields_)
                    End If
                    If .ModifiedCountry Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "country", .Country, includeEmptyAddressFields_)
                    End If
                    If .ModifiedPhone Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "phone", .Phone, includeEmptyAddressFields_)
                    End If
                    If .ModifiedPhone2 Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "phone2", .Phone2, includeEmptyAddressFields_)
                    End If
                    If .ModifiedFax Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "fax", .Fax, includeEmptyAddressFields_)
                    End If
                    If .ModifiedNotes Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "notes", .Notes, includeEmptyAddressFields_)
                    End If
                    If .ModifiedCell Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "cell", .Cell, includeEmptyAddressFields_)
                    End If
                    If .ModifiedEmail Then
                        modXMLHelperFunctions.AppendObjectAsTextElement(AppendAddressNodeIfNecessary, "email", .Email, includeEmptyAddressFields_)
                    End If
                Else
                    ' Assigning the function name sets the return value. Callers that read
                    ' attributes on the result must pass True or a modified address.
                    AppendAddressNodeIfNecessary = Nothing
                End If
            End With
        Else
            AppendAddressNodeIfNecessary = Nothing
        End If
    End Function

    ''' <summary>
    ''' Update a Job in JobTracker
    ''' </summary>
    ''' <param name="job_">The job to update.  Only Modified properties will be updated to JobTracker (see Modified___ properties)</param>
    ''' <remarks></remarks>
    Public Sub UpdateJob(ByVal job_ As Job)
        ' Targets the job by id and adds only the flagged fields. The child order in the request
        ' follows the call order: custom fields first, then date, name, notes, salesperson,
        ' address and contacts.
        Dim Doc = CreateCommandDocument("jobUpdate", "4")
        Dim jobElement As XmlElement = modXMLHelperFunctions.AppendElement(Doc, "job")
        jobElement.SetAttribute("id", job_.JobId.ToString)

        'custom fields
        AddCustomFieldsUpdateOrCreationElement(jobElement, job_.CustomFieldValues, "job")

        If job_.ModifiedCreationDate Then
            ' The date is formatted as a four-digit year, two-digit month and two-digit day, the
            ' same as in CreateJob. Here it is sent only when ModifiedCreationDate is set.
            modXMLHelperFunctions.AppendObjectAsTextElement(jobElement, "creationDate", Format(job_.CreationDate, "yyyy-MM-dd"), True)
        End If

        If job_.ModifiedJobName Then
            modXMLHelperFunctions.AppendObjectAsTextElement(jobElement, "name", job_.JobName, True)
        End If

        If job_.ModifiedNotes Then
            modXMLHelperFunctions.AppendObjectAsTextElement(jobElement, "notes", job_.Notes, True)
        End If

        If job_.ModifiedSalesperson Then
            'set the salesperson
            Dim salesPersonElement As XmlElement
            salesPersonElement = modXMLHelperFunctions.AppendObjectAsTextElement(jobElement, "salesperson", job_.SalespersonName, True)
            If job_.SalespersonId IsNot Nothing Then
                salesPersonElement.SetAttribute("id", job_.SalespersonId.ToString)
            End If
        End If

        ' The address is forced on update, so when ModifiedAddress is set an address element is
        ' sent even if none of its own fields is flagged.
        If job_.ModifiedAddress Then
            'the address information
            AppendAddressNodeIfNecessary(jobElement, job_.Address, "address", True)
        End If

        ' Contacts.Modified is read directly, so Contacts must be non-Nothing here. When it is
        ' modified, every contact in the collection is sent, not only the changed ones.
        If job_.Contacts.Modified Then
            'the job contacts
            Me.AddJobContactsForCreateOrUpdate(jobElement, job_.Contacts)
        End If

        ExecuteAndIfNecessaryTraceCommand("Job update", Doc.OwnerDocument)

        job_.ClearUpdateFlags()

    End Sub

    ''' <summary>
    ''' Emits one defaultJobTemplate element per modified entry. Unmodified entries are always
    ''' skipped. On create, entries without a JobTemplate are also skipped. On update, a modified
    ''' entry without a template produces a defaultJobTemplate element with no attributes.
    ''' </summary>
    Private Sub AppendDefaultJobTemplatesForCreateOrUpdate(ByVal parentElement_ As XmlElement, _
                                                          ByVal defaultJobTemplates_ As DefaultJobTemplateContainer, _
                                                          ByVal create_ As Boolean)
        If defaultJobTemplates_ IsNot Nothing Then
            'handle adding all of the account's default job templates
            For Each defaultJobTemplate As DefaultJobTemplate In defaultJobTemplates_
                Dim jobTemplate As JobTemplate = defaultJobTemplate.JobTemplate
                ' A worked case: create_ True with no template gives Not(True) = False, so the
                ' entry is skipped. create_ False with no template gives Not(False) = True, so it
                ' is sent if modified. And evaluates both sides, so defaultJobTemplate.Modified is
                ' read in every case.
                If (Not (create_ And (jobTemplate Is Nothing))) And defaultJobTemplate.Modified Then
                    Dim defaultJobTemplateElement As XmlElement = modXMLHelperFunctions.AppendElement(parentElement_, "defaultJobTemplate")
                    If jobTemplate IsNot Nothing Then
                        ' Both the template id and the process id are taken from the entry, so
                        ' each default is tied to a specific process.
                        defaultJobTemplateElement.SetAttribute("id", jobTemplate.JobTemplateId.ToString)
                        defaultJobTemplateElement.SetAttribute("processId", defaultJobTemplate.ProcessId.ToString)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The jobContacts element is appended before the Nothing check, so a Nothing collection still
    ''' produces an empty jobContacts element.
    ''' </summary>
    Private Sub AddJobContactsForCreateOrUpdate(ByVal parentElement_ As XmlElement, ByVal contacts_ As IEnumerable(Of JobContact))
        '----------------add the contacts in--------------

        'put contacts in a contacts node
        Dim contactsElement As XmlElement = modXMLHelperFunctions.AppendElement(parentElement_, "jobContacts")

        If contacts_ IsNot Nothing Then
            'there are contacts to add so make a job contact node for each one
            For Each contact As JobContact In contacts_
                'add contact element
                modXMLHelperFunctions.AppendElement(contactsElement, "jobContact").SetAttribute("id", contact.ContactId.ToString)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Two gates apply: the container's Modified flag, then each value's ModifiedFieldValue flag.
    ''' The wrapper is created lazily on the first modified value, so a container flagged Modified
    ''' with no flagged values adds nothing. The prefix sets the names, for example "job" gives
    ''' jobCustomFields/jobCustomField.
    ''' </summary>
    Private Sub AddCustomFieldsUpdateOrCreationElement(ByVal parentElement_ As XmlElement, _
                                                       ByVal customFieldValues_ As CustomFieldValueContainer, _
                                                       ByVal prefix_ As String)
        Dim customFieldsElement As XmlElement
        If customFieldValues_ IsNot Nothing AndAlso customFieldValues_.Modified Then
            'only create the customFields element when we're sure there are custom fields to modify.
            customFieldsElement = Nothing

            For Each customFieldValue As CustomFieldValue In customFieldValues_
                If customFieldValue.ModifiedFieldValue Then
                    'Create the customFields node if it doesn't exist yet
                    If customFieldsElement Is Nothing Then
                        customFieldsElement = modXMLHelperFunctions.AppendElement(parentElement_, prefix_ + "CustomFields")
                    End If

                    'create the custom field element
                    Dim customFieldElement As XmlElement = modXMLHelperFunctions.AppendElement(customFieldsElement, prefix_ + "CustomField")
                    ' The element id is the custom field type id. The optional id on the value
                    ' element carries FieldValueId when one is set.
                    customFieldElement.SetAttribute("id", customFieldValue.CustomFieldTypeId.ToString)
                    Dim valueElement As XmlElement = modXMLHelperFunctions.AppendObjectAsTextElement(customFieldElement, "value", customFieldValue.FieldValue, True)
                    If customFieldValue.FieldValueId IsNot Nothing Then
                        valueElement.SetAttribute("id", customFieldValue.FieldValueId.ToString)
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub AddFormFieldsForUpdateOrCreate(ByVal parentElement_ As XmlElement, _
                                               ByVal formTemplateId_ As Integer, _
                                               ByVal formFieldValues_ As JobFormFieldValueContainer)
        If formFieldValues_ IsNot Nothing AndAlso formFieldValues_.Modified Then
            ' Unlike the custom field helper, the wrapper is created as soon as the container is
            ' Modified. A modified container with no flagged values therefore yields an empty
            ' formFieldValues element.
            Dim formFieldsElement As XmlElement = modXMLHelperFunctions.AppendElement(parentElement_, "formFieldValues")

            For Each formFieldValue As JobFormFieldValue In formFieldValues_
                If formFieldValue.ModifiedValue Then
                    Dim formFieldValueElement As XmlElement = modXMLHelperFunctions.AppendElement(formFieldsElement, "formFieldValue")
                    ' Each field is identified by JobFormFieldId. The value text goes in a child
                    ' value element, which carries FieldValueId as its id when one is set.
                    formFieldValueElement.SetAttribute("id", formFieldValue.JobFormFieldId.ToString)
                    Dim valueElement As XmlElement = modXMLHelperFunctions.AppendObjectAsTextElement(formFieldValueElement, "value", formFieldValue.FieldValue, True)
                    If formFieldValue.FieldValueId IsNot Nothing Then
                        valueElement.SetAttribute("id", formFieldValue.FieldValueId.ToString)
                    End If
                End If
            Next
        End If
    End Sub

#Region "Delete"

    ''' <summary>
    ''' Delete a quote from JobTracker
    ''' </summary>
    ''' <param name="quoteId_">Id of the quote to delete</param>
    ''' <remarks></remarks>
    Public Sub DeleteQuote(ByVal quoteId_ As Integer)
        ' Each delete method sends one element carrying the id attribute under its delete command
        ' and reads nothing from the result. In the delete methods, the command document is built
        ' before ValidateConnected runs.
        Dim Doc = CreateCommandDocument("quoteDelete", "4")
        ValidateConnected()

        modXMLHelperFunctions.AppendElement(Doc, "quote").SetAttribute("id", quoteId_.ToString)

        ExecuteAndIfNecessaryTraceCommand("Quote delete", Doc.OwnerDocument)
    End Sub

    ''' <summary>
    ''' Deletes a Job from Jobtracker
    ''' </summary>
    ''' <param name="jobId_">jobID to delete</param>
    ''' <remarks></remarks>
    Public Sub DeleteJob(ByVal jobId_ As Integer)
        ' Same pattern as the quote delete, with a job element under jobDelete.
        Dim Doc = CreateCommandDocument("jobDelete", "4")
        ValidateConnected()

        modXMLHelperFunctions.AppendElement(Doc, "job").SetAttribute("id", jobId_.ToString)

        ExecuteAndIfNecessaryTraceCommand("Job delete", Doc.OwnerDocument)
    End Sub

    ''' <summary>
    ''' Delete a JobForm from a Job
    ''' </summary>
    ''' <param name="jobFormId_">The Id of the JobForm to delete</param>
    ''' <remarks></remarks>
    Public Sub DeleteJobForm(ByVal jobFormId_ As Integer)
        ' Deletes by jobForm id alone. No job id is included.
        Dim Doc = CreateCommandDocument("jobFormDelete", "4")
        ValidateConnected()

        modXMLHelperFunctions.AppendElement(Doc, "jobForm").SetAttribute("id", jobFormId_.ToString)

        ExecuteAndIfNecessaryTraceCommand("Job Form delete", Doc.OwnerDocument)
    End Sub

    ''' <summary>
    ''' Deletes a JobActivity from JobTracker
    ''' </summary>
    ''' <param name="jobActivityId_">The JobActivityId to delete</param>
    ''' <remarks></remarks>
    Public Sub DeleteJobActivity(ByVal jobActivityId_ As Integer)
        ' Same single-element pattern, using a jobActivity element.
        Dim Doc = CreateCommandDocument("jobActivityDelete", "4")
        ValidateConnected()

        modXMLHelperFunctions.AppendElement(Doc, "jobActivity").SetAttribute("id", jobActivityId_.ToString)

        ExecuteAndIfNecessaryTraceCommand("Job Activity delete", Doc.OwnerDocument)
    End Sub

    ''' <summary>
    ''' Delete a given account
    ''' </summary>
    ''' <param name="accountId_">AccountId to delete</param>
    ''' <remarks></remarks>
    Public Sub DeleteAccount(ByVal accountId_ As Integer)
        ' Same single-element pattern, using an account element under accountDelete.
        Dim Doc = CreateCommandDocument("accountDelete", "4")
        ValidateConnected()

        modXMLHelperFunctions.AppendElement(Doc, "account").SetAttribute("id", accountId_.ToString)

        ExecuteAndIfNecessaryTraceCommand("Account delete", Doc.OwnerDocument)

    End Sub
#End Region

    ''' <summary>
    ''' Asks for the name, isInactive and defaultTaxPercent fields through an include element. It
    ''' then builds one PriceList for each priceListQuery/priceList element in the response. An
    ''' empty response gives an empty list, never Nothing.
    ''' </summary>
    Public Function GetPriceLists() As List(Of PriceList)
        Dim priceLists As New List(Of PriceList)

        Dim doc As XmlElement
        ValidateConnected()
        doc = CreateCommandDocument("priceListQuery", "4")

        'include elements for each of the returned fields
        modXMLHelperFunctions.AppendElements(modXMLHelperFunctions.AppendElement(doc, "include"), New String() {"name", "isInactive", "defaultTaxPercent"})
        Dim resultDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Price List query", doc.OwnerDocument)

        For Each priceListElement As XmlElement In resultDoc.DocumentElement.SelectNodes("priceListQuery/priceList")
            ' Only the exact text "1" means inactive. A missing attribute makes GetAttribute
            ' return an empty string, which reads as active.
            Dim isInactive As Boolean = (priceListElement.GetAttribute("isInactive") = "1")
            ' A missing defaultTaxPercent becomes an empty string. That empty string is handed to
            ' ParseDecimalIfThere rather than converted here.
            Dim defaultTaxPercent As String = modXMLHelperFunctions.GetTextOfChildIfThere(priceListElement, "defaultTaxPercent", "")
            ' The id is converted with CInt, so a missing or non-numeric id attribute throws and
            ' stops the whole query.
            priceLists.Add(New PriceList(CInt(priceListElement.GetAttribute("id")), modXMLHelperFunctions.GetTextOfChildIfThere(priceListElement, "name", ""), ParseDecimalIfThere(defaultTaxPercent), isInactive))
        Next

        Return priceLists
    End Function

    ''' <summary>
    ''' Forces the accountContact element, so it exists whenever Address is non-Nothing. Only the
    ''' address fields flagged as modified are sent, along with the contact id and account id
    ''' attributes. If Address is Nothing, the helper returns Nothing and the SetAttribute call
    ''' throws.
    ''' </summary>
    Public Sub UpdateAccountContact(ByVal accountContact_ As AccountContact)
        ValidateConnected()
        Dim Doc As XmlElement = CreateCommandDocument("accountContactUpdate", "4")

        'the address
        Dim accountContactElement As XmlElement = AppendAddressNodeIfNecessary(Doc, accountContact_.Address, "accountContact", True)
        accountContactElement.SetAttribute("id", accountContact_.ContactId.ToString)
        accountContactElement.SetAttribute("accountId", accountContact_.AccountId.ToString)

        ExecuteAndIfNecessaryTraceCommand("Account Contact update", Doc.OwnerDocument)

        accountContact_.ClearUpdateFlags()

    End Sub

    ''' <summary>
    ''' An AccountId of 0 is rejected before any document is built, so a contact cannot be created
    ''' without a parent account.
    ''' </summary>
    Public Function CreateAccountContact(ByVal accountContact_ As AccountContact) As Integer
        ValidateConnected()

        If accountContact_.AccountId = 0 Then
            Throw New Exception("Trying to create an account contact without specifying the parent account!  (AccountId=0)")
        End If

        Dim Doc As XmlElement = CreateCommandDocument("accountContactCreate", "4")

        'the address
        Dim accountContactElement As XmlElement = AppendAddressNodeIfNecessary(Doc, accountContact_.Address, "accountContact", True)
        accountContactElement.SetAttribute("accountId", accountContact_.AccountId.ToString)

        Dim resultDoc As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Account Contact update", Doc.OwnerDocument)

        'get the contact's id and add it to the account
        Dim createdAccountContactElement As XmlElement = modXMLHelperFunctions.GetChildElementIfThere(resultDoc.DocumentElement, "accountContactCreate/accountContact")
        ' If the response lacks accountContactCreate/accountContact, the element is Nothing and
        ' this line throws before the flags are cleared.
        accountContact_.SetContactId(CInt(createdAccountContactElement.GetAttribute("id")))

        accountContact_.ClearUpdateFlags()
        Return accountContact_.ContactId
    End Function

    ''' <summary>
    ''' Updates the Account-PriceList link in JobTracker
    ''' </summary>
    ''' <param name="accountPriceList_">The AccountPriceList to update</param>
    ''' <remarks></remarks>
    Public Sub UpdateAccountPriceList(ByVal accountPriceList_ As AccountPriceList)
        ' Update and create share one builder and differ only in the command name and trace label.
        Me.CreateOrUpdateAccountPriceList(accountPriceList_, False)
    End Sub

    ''' <summary>
    ''' Created an Account-PriceList link
    ''' </summary>
    ''' <param name="accountPriceList_">The Account PriceList link to create</param>
    ''' <remarks></remarks>
    Public Sub CreateAccountPriceList(ByVal accountPriceList_ As AccountPriceList)
        ' Calls the same builder with create_ set to True.
        Me.CreateOrUpdateAccountPriceList(accountPriceList_, True)
    End Sub

    ''' <summary>
    ''' Create or update a AccountPriceList link 
    ''' </summary>
    ''' <param name="accountPriceList_">The AccountPriceList to Update/Create</param>
    ''' <param name="create_">Specify whether to create the link</param>
    ''' <remarks></remarks>
    Private Sub CreateOrUpdateAccountPriceList(ByVal accountPriceList_ As AccountPriceList, ByVal create_ As Boolean)
        ' Builds accountPriceListCreate or accountPriceListUpdate, keyed by account id and price
        ' list id, and adds only the flagged discount, tax and isInactive values. PriceList must
        ' be non-Nothing, because its PriceListId is always read.
        ValidateConnected()
        ' IIf returns Object, so ToString is needed to get "Create" or "Update". The same string
        ' is lowercased for the trace label, for example "Account Price List create".
        Dim strCreateOrUpdate As String = IIf(create_, "Create", "Update").ToString
        Dim Doc As XmlElement = CreateCommandDocument("accountPriceList" + strCreateOrUpdate, "4")
        Dim accountPriceListElement As XmlElement = modXMLHelperFunctions.AppendElement(Doc, "accountPriceList")
        accountPriceListElement.SetAttribute("accountId", accountPriceList_.AccountId.ToString)
        accountPriceListElement.SetAttribute("priceListId", accountPriceList_.PriceList.PriceListId.ToString)

        If accountPriceList_.ModifiedDiscountPercent Then
            modXMLHelperFunctions.AppendObjectAsTextElement(accountPriceListElement, "discountPercent", accountPriceList_.DiscountPercent, True)
        End If

        If accountPriceList_.ModifiedTaxPercent Then
            modXMLHelperFunctions.AppendObjectAsTextElement(accountPriceListElement, "taxPercent", accountPriceList_.TaxPercent, True)
        End If

        If accountPriceList_.ModifiedIsInactive Then
            ' isInactive is sent as the attribute value "1" or "0", matching the encoding
            ' GetPriceLists reads back.
            accountPriceListElement.SetAttribute("isInactive", IIf(accountPriceList_.IsInactive, "1", "0").ToString)
        End If

        ExecuteAndIfNecessaryTraceCommand("Account Price List " + strCreateOrUpdate.ToLower, Doc.OwnerDocument)

        accountPriceList_.ClearUpdateFlags()
    End Sub

    ''' <summary>
    ''' Delete a given account-pricelist link
    ''' </summary>
    ''' <param name="accountId_">AccountId of the link to delete</param>
    ''' <param name="priceListId_">PriceListId of the link to delete</param>
    ''' <remarks></remarks>
    Public Sub DeleteAccountPriceList(ByVal accountId_ As Integer, ByVal priceListId_ As Integer)
        Dim tmpAccountPriceList As AccountPriceList
        ' Builds a placeholder link that carries only the two ids. The delete path reads only
        ' AccountId and PriceList.PriceListId, so the other constructor arguments are left as
        ' Nothing or False.
        tmpAccountPriceList = New AccountPriceList(accountId_, Nothing, _
                                                   New PriceList(priceListId_, _
                                                                 Nothing, _
                                                                 Nothing, _
                                                                 False))
        Me.DeleteAccountPriceList(tmpAccountPriceList)

    End Sub

    ''' <summary>
    ''' Delete a given AccountPriceList link
    ''' </summary>
    ''' <param name="accountPriceList_">The AccountPriceList to delete</param>
    ''' <remarks></remarks>
    Public Sub DeleteAccountPriceList(ByVal accountPriceList_ As AccountPriceList)
        ' Wraps the single link in a one-item array so every delete goes through
        ' DeleteAccountPriceLists.
        Me.DeleteAccountPriceLists(New AccountPriceList() {accountPriceList_})
    End Sub

    ''' <summary>
    ''' Delete one or many AccountPriceList links from JobTracker
    ''' </summary>
    ''' <param name="accountPriceLists_">The collection of AccountPriceLists to delete</param>
    ''' <remarks></remarks>
    Public Sub DeleteAccountPriceLists(ByVal accountPriceLists_ As IEnumerable(Of AccountPriceList))
        ' Puts one accountPriceList element per link into a single command. Links whose PriceList
        ' is Nothing are skipped without any error. If every link is skipped, or the input is
        ' empty, the command is still sent with no children.
        ValidateConnected()
        Dim Doc As XmlElement = CreateCommandDocument("accountPriceListDelete", "4")

        For Each accountPriceList As AccountPriceList In accountPriceLists_
            If accountPriceList.PriceList Is Nothing Then
                Continue For
            End If

            Dim accountPriceListElement As XmlElement = modXMLHelperFunctions.AppendElement(Doc, "accountPriceList")
            accountPriceListElement.SetAttribute("accountId", accountPriceList.AccountId.ToString)
            accountPriceListElement.SetAttribute("priceListId", accountPriceList.PriceList.PriceListId.ToString)
        Next

        ExecuteAndIfNecessaryTraceCommand("Account Price List delete", Doc.OwnerDocument)

    End Sub

    ''' <summary>
    ''' Get a given AccountPriceList by id.  Returns null if it doesn't exist
    ''' </summary>
    ''' <param name="accountId_">AccountId of the Account-PriceList link</param>
    ''' <param name="priceListId_">PriceList of the Account-PriceList link</param>
    ''' <returns>The corresponding AccountPriceList object.  Null if doesn't exist</returns>
    ''' <remarks></remarks>
    Public Function GetAccountPriceList(ByVal accountId_ As Integer, _
                                        ByVal priceListId_ As Integer) As AccountPriceList
        'should only ever return one
        Dim accountPriceLists As List(Of AccountPriceList) = Me.GetAccountPriceLists(accountId_, priceListId_)
        ' Takes the first match. An empty result returns Nothing rather than throwing.
        If accountPriceLists.Count = 0 Then
            Return Nothing
        Else
            Return accountPriceLists.Item(0)
        End If
    End Function

    ''' <summary>
    ''' Get a given AccountPriceLists by id.  Returns null if it doesn't exist
    ''' </summary>
    ''' <param name="accountId_">AccountId of the Account-PriceList link</param>
    ''' <returns>The corresponding AccountPriceList object.  Null if doesn't exist</returns>
    ''' <remarks></remarks>
    Public Function GetAccountPriceLists(ByVal accountId_ As Integer) As List(Of AccountPriceList)
        ' Delegates to the two-argument overload, passing Nothing as its second argument.
        Return Me.GetAccountPriceLists(accountId_, Nothing)
    End Function

End Class
