' Reads reference data (account contacts, custom field types, product attributes and their values,
' assignees, processes, units of measure and page views) from the server, and writes purchase
' product variant and serial number allocations, using XML command documents. Each query builds a
' command with CreateCommandDocument at version "4", adds optional filter and include elements,
' runs it through ExecuteAndIfNecessaryTraceCommand, and turns each matching response element into
' an object through a small per-element helper. The id-list queries share one rule: Nothing means
' no filter, and an empty collection means no request at all. In those queries the connection is
' checked only when a request will really go out. Both update methods batch every item into one
' command and send it only when at least one item was appended.
Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Globalization.CultureInfo

Partial Public Class Connection

    ''' <summary>
    ''' Sends one accountContactQuery and returns every contact element in the response as an
    ''' AccountContact. Each one carries its account id, its own id and the address parsed from the
    ''' same element, so one call returns either a single contact or all contacts of an account.
    ''' </summary>
    Friend Function GetAccountContactOrContacts(ByVal accountContactId_ As Integer?, ByVal accountId_ As Integer?) As List(Of AccountContact)

        Dim contacts_ = New List(Of AccountContact)()

        ' Checked before the command is built, so a disconnected call throws "Not Connected!" and
        ' no request is created.
        ValidateConnected()

        Dim responseElement_ As XmlElement

        Dim command_ = CreateCommandDocument("accountContactQuery", "4")
        Dim filterElement_ = AppendElement(command_, "filter")
        ' The account id takes precedence: when both ids are supplied, the contact id is ignored
        ' and the query returns all contacts of that account.
        If accountId_.HasValue Then
            AppendElement(filterElement_, "account").SetAttribute("id", accountId_.ToString())
        Else
            AppendElement(filterElement_, "accountContact").SetAttribute("id", accountContactId_.ToString())
        End If

        ' The address include fields are requested so that GetAddressFromAddressElement finds the
        ' data it reads from each contact element.
        AppendElements(AppendElement(command_, "include"), AddressIncludeFields())

        Dim response_ = ExecuteAndIfNecessaryTraceCommand("Account (contact) query", command_.OwnerDocument)

        For Each responseElement_ In response_.DocumentElement.SelectNodes("accountContactQuery/accountContact")

            Dim address_ = GetAddressFromAddressElement(responseElement_)

            ' CType from the attribute text to Integer throws an InvalidCastException if the
            ' server returns a non-numeric id.
            contacts_.Add(New AccountContact(CType(responseElement_.GetAttribute("accountId"), Integer), CType(responseElement_.GetAttribute("id"), Integer), address_))

        Next responseElement_

        Return contacts_

    End Function

    ''' <summary>
    ''' All ids are passed together to DeleteByIds, with "accountContact" as the element name and
    ''' "Account Contact" as the label.
    ''' </summary>
    Public Sub DeleteAccountContacts(ByVal contactIds_ As IEnumerable(Of Integer))
        DeleteByIds(contactIds_, "accountContact", "Account Contact", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Wraps the id in a one-element array so single and batch deletes share one path.
    ''' </summary>
    Public Sub DeleteAccountContact(ByVal contactId_ As Integer)
        DeleteAccountContacts(New Integer() {contactId_})
    End Sub

    ''' <summary>
    ''' Asks GetAccountsByIdOrName for a single id and returns the first result, or Nothing when the
    ''' server returns no account.
    ''' </summary>
    Public Function GetAccount(ByVal accountId_ As Integer) As Account
        Dim accounts_ = GetAccountsByIdOrName(New Integer() {accountId_}, Nothing, True)
        If accounts_.Count > 0 Then
            Return accounts_.Item(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Guard that the query and update methods here call before sending a request; it throws a
    ''' plain Exception, not a specific exception type.
    ''' </summary>
    Private Sub ValidateConnected()
        If Connected = False Then
            Throw New Exception("Not Connected!")
        End If
    End Sub

    ''' <summary>
    ''' Generic query for the custom field types of one object type. The caller's creator turns each
    ''' response element's id, name, inactive flag, custom-sort flag, data type and processes
    ''' element into a T, so one method serves every custom field type class.
    ''' </summary>
    Private Function GetCustomFieldTypes(Of T As CustomFieldType)(ByVal objectType_ As String, _
                                                                   ByVal includeInactive_ As Boolean, _
                                                                   ByVal customFieldTypeCreator_ As ICustomFieldTypeCreator(Of T), _
                                                                   ByVal processIds_ As IEnumerable(Of Integer)) As List(Of T)

        Dim customFieldTypes_ = New List(Of T)()

        ValidateConnected()

        Dim responseElement_ As XmlElement


        ' The object type prefixes both the command name and the response path. For example, "job"
        ' gives the command "jobCustomFieldTypeQuery" and reads
        ' "jobCustomFieldTypeQuery/jobCustomFieldType" elements.
        Dim commandName_ = objectType_ + "CustomFieldTypeQuery"
        Dim command_ = CreateCommandDocument(commandName_, "4")
        ' With Nothing there is no filter element at all, so types for every process are returned.
        If processIds_ IsNot Nothing Then
            AppendProcessesToFilter(AppendElement(command_, "filter"), processIds_)
        End If

        Dim includeElement_ = AppendElement(command_, "include")
        ' Only job custom field types ask for their processes; for other object types the creator
        ' receives whatever GetChildElementIfThere returns for a missing child.
        If (objectType_ = "job") Then
            AppendElement(includeElement_, "processes")
        End If
        AppendElements(includeElement_, "name", "description", "isInactive", "isCustomSort", "dataType")

        Dim response_ = ExecuteAndIfNecessaryTraceCommand("Custom " + objectType_ + " Field Type query", command_.OwnerDocument)

        For Each responseElement_ In response_.DocumentElement.SelectNodes(commandName_ + "/" + objectType_ + "CustomFieldType")
            ' Only the exact text "1" counts as inactive; any other value, or no attribute, is
            ' treated as active.
            Dim inactive_ = (("1" = responseElement_.GetAttribute("isInactive")))
            ' Inactive types are filtered out here on the client, not by the server: with
            ' includeInactive_ False, a row with isInactive "1" is skipped.
            If includeInactive_ = True Or inactive_ = False Then
                Dim isCustomSort_ = (("1" = responseElement_.GetAttribute("isCustomSort")))
                Dim id_ = CInt(responseElement_.GetAttribute("id"))
                Dim name_ = GetTextOfChildIfThere(responseElement_, "name", "")
                Dim dataType_ = responseElement_.GetAttribute("dataType")

                customFieldTypes_.Add(customFieldTypeCreator_.CreateCustomField(id_, name_, inactive_, isCustomSort_, dataType_, GetChildElementIfThere(responseElement_, "processes")))
            End If
        Next responseElement_

        Return customFieldTypes_

    End Function

    ''' <summary>
    ''' Returns every product attribute type, because the command has no filter element.
    ''' </summary>
    Public Function GetProductAttributeTypes() As List(Of ProductAttributeType)

        Dim types_ = New List(Of ProductAttributeType)()

        ValidateConnected()

        Dim responseElement_ As XmlElement

        Dim command_ = CreateCommandDocument("productAttributeTypeQuery", "4")
        Dim includeElement_ = AppendElement(command_, "include")
        ' isInactive is not in the include list, so the server may not send that attribute on
        ' these elements.
        AppendElements(includeElement_, "name", "description", "isCustomSort")

        Dim response_ = ExecuteAndIfNecessaryTraceCommand("Product Attribute Type query", command_.OwnerDocument)
        For Each responseElement_ In response_.DocumentElement.SelectNodes("productAttributeTypeQuery/productAttributeType")
            Dim inactive_ = ("1" = responseElement_.GetAttribute("isInactive"))
            Dim isCustomSort_ = ("1" = responseElement_.GetAttribute("isCustomSort"))

            ' Name and description fall back to an empty string when their child elements are
            ' missing.
            types_.Add(New ProductAttributeType(CInt(responseElement_.GetAttribute("id")), _
                GetTextOfChildIfThere(responseElement_, "name", ""), _
                GetTextOfChildIfThere(responseElement_, "description", ""), _
                isCustomSort_))

        Next responseElement_

        Return types_

    End Function

    ''' <summary>
    ''' Returns the values of one product attribute type, with the type's id and name copied into
    ''' each value.
    ''' </summary>
    Public Function GetProductAttributeValues(ByVal productAttributeTypeId_ As Integer) As List(Of ProductAttributeValue)

        ValidateConnected()

        Dim values_ = New List(Of ProductAttributeValue)()

        Dim responseElement_ As XmlElement

        Dim command_ = CreateCommandDocument("productAttributeValueQuery", "4")
        Dim filterElement_ = AppendElement(command_, "filter")
        AppendElement(filterElement_, "productAttributeType").SetAttribute("id", productAttributeTypeId_.ToString)

        Dim includeElement_ = AppendElement(command_, "include")
        AppendElements(includeElement_, "value", "description", "seqNum", "productAttributeTypeName", "isInactive")

        Dim response_ = ExecuteAndIfNecessaryTraceCommand("Product Attribute Values query", command_.OwnerDocument)
        ' The response nests values inside their productAttributeType element, which is why the
        ' type details are read from each value's parent node.
        For Each responseElement_ In response_.DocumentElement.SelectNodes("productAttributeValueQuery/productAttributeType/productAttributeValue")

            Dim id_ = CInt(responseElement_.GetAttribute("id"))
            Dim value = GetTextOfChildIfThere(responseElement_, "value", "")

            ' Descriptions can span several lines and are passed through
            ' CanonicalizeMultiLineTextFromResponse before being stored.
            Dim description_ = CanonicalizeMultiLineTextFromResponse(GetTextOfChildIfThere(responseElement_, "description", ""))

            ' The type name and id are read from the parent element, not the value element,
            ' because the server returns them once per type.
            Dim productAttributeTypeElement_ = CType(responseElement_.ParentNode, XmlElement)
            Dim productAttributeTypeName_ = GetTextOfChildIfThere(productAttributeTypeElement_, "productAttributeTypeName", "")
            Dim productAttributeTypeId2_ = CInt(productAttributeTypeElement_.GetAttribute("id"))


            ' A missing isInactive attribute means the value is active (default False).
            Dim inactive_ = GetBooleanFromAttribute(responseElement_, "isInactive", False)

            ' seqNum stays Nothing when the attribute is absent instead of defaulting to 0, so
            ' callers can tell "no sequence" from sequence zero.
            Dim seqNum_ As Integer? = Nothing
            If responseElement_.HasAttribute("seqNum") Then
                seqNum_ = CInt(responseElement_.GetAttribute("seqNum"))
            End If

            values_.Add(New ProductAttributeValue(id_, value, description_, seqNum_, productAttributeTypeId2_, productAttributeTypeName_, inactive_))

        Next responseElement_

        Return values_
    End Function

    ''' <summary>
    ''' Returns Nothing when the server returns no assignee for the id; otherwise it returns the
    ''' first match.
    ''' </summary>
    Public Function GetAssignee(ByVal assigneeId_ As Integer) As Assignee
        Dim assignees_ = GetAssignees(New Integer() {assigneeId_})
        If assignees_.Count = 0 Then
            Return Nothing
        Else
            Return assignees_.Item(0)
        End If
    End Function

    ''' <summary>
    ''' Passing Nothing removes the filter, so every assignee is returned.
    ''' </summary>
    Public Function GetAssignees() As List(Of Assignee)
        Return GetAssignees(Nothing)
    End Function

    Private Function GetAssignees(ByVal assigneeIds_ As IEnumerable(Of Integer)) As List(Of Assignee)
        Dim assignees_ = New List(Of Assignee)

        Dim command_ = CreateCommandDocument("assigneeQuery", "4")
        Dim nothingToSend_ = False
        Dim responseElement_ As XmlElement
        ' Nothing means no filter, so every assignee is returned. An empty collection leaves
        ' nothingToSend_ True, so no request is sent and an empty list comes back.
        If assigneeIds_ IsNot Nothing Then
            nothingToSend_ = True
            Dim filterElement_ = AppendElement(command_, "filter")
            For Each id_ In assigneeIds_
                nothingToSend_ = False
                AppendElement(filterElement_, "assignee").SetAttribute("id", id_.ToString)
            Next id_
        End If

        If nothingToSend_ = False Then
            ' The connection is checked only when a request will be sent, so an empty id
            ' collection returns an empty list even while disconnected.
            ValidateConnected()
            AppendElements(AppendElement(command_, "include"), "name", "seqNum", "displayColor", "isInactive", "description")
            Dim response_ = ExecuteAndIfNecessaryTraceCommand("Assignee query", command_.OwnerDocument)

            For Each responseElement_ In response_.DocumentElement.SelectNodes("assigneeQuery/assignee")
                assignees_.Add(GetAssigneeFromAssigneeElement(responseElement_))
            Next
        End If

        Return assignees_

    End Function

    ''' <summary>
    ''' Builds an Assignee from one response element; inactive is true only for the text "1".
    ''' </summary>
    Private Function GetAssigneeFromAssigneeElement(ByVal assigneeElement_ As XmlElement) As Assignee
        Dim id_ = CInt(assigneeElement_.GetAttribute("id"))
        Dim assignee_ = New Assignee(id_)
        assignee_.AssigneeName = GetTextOfChildIfThere(assigneeElement_, "name", "")
        assignee_.Description = GetTextOfChildIfThere(assigneeElement_, "description", "")
        assignee_.IsInactive = (assigneeElement_.GetAttribute("isInactive") = "1")
        assignee_.DisplayColor = GetTextOfChildIfThere(assigneeElement_, "displayColor", "")
        ' CInt needs a numeric seqNum attribute, so an element without one makes this conversion
        ' throw.
        assignee_.SetSeqNum(CInt(assigneeElement_.GetAttribute("seqNum")))
        ' Called after all the setters so that the values loaded from the response are not left
        ' flagged as updates.
        assignee_.ClearUpdateFlags()
        Return assignee_
    End Function


    ''' <summary>
    ''' Returns Nothing when no process matches the id; otherwise it returns the first match.
    ''' </summary>
    Public Function GetProcess(ByVal processId_ As Integer) As JTProcess
        Dim processes_ = GetProcesses(New Integer() {processId_})
        If processes_.Count = 0 Then
            Return Nothing
        Else
            Return processes_.Item(0)
        End If
    End Function

    Public Function GetProcesses() As List(Of JTProcess)
        Return GetProcesses(Nothing)
    End Function

    ''' <summary>
    ''' Same filter rules as GetAssignees: Nothing returns every process, and an empty collection
    ''' sends nothing and returns an empty list.
    ''' </summary>
    Private Function GetProcesses(ByVal processIds_ As IEnumerable(Of Integer)) As List(Of JTProcess)
        Dim processes_ = New List(Of JTProcess)

        Dim command_ = CreateCommandDocument("processQuery", "4")
        Dim nothingToSend_ = False
        Dim responseElement_ As XmlElement
        If processIds_ IsNot Nothing Then
            nothingToSend_ = True
            Dim filterElement_ = AppendElement(command_, "filter")
            For Each id_ In processIds_
                nothingToSend_ = False
                AppendElement(filterElement_, "process").SetAttribute("id", id_.ToString)
            Next id_
        End If

        If nothingToSend_ = False Then
            ValidateConnected()
            AppendElements(AppendElement(command_, "include"), "name", "seqNum", "pluralName", "isInactive")
            Dim response_ = ExecuteAndIfNecessaryTraceCommand("Process query", command_.OwnerDocument)

            For Each responseElement_ In response_.DocumentElement.SelectNodes("processQuery/process")
                processes_.Add(GetProcessFromProcessElement(responseElement_))
            Next
        End If

        Return processes_

    End Function

    ''' <summary>
    ''' Both id and seqNum are converted with CInt and must be numeric; isInactive is true only for
    ''' "1".
    ''' </summary>
    Private Function GetProcessFromProcessElement(ByVal processElement_ As XmlElement) As JTProcess
        Dim id_ As Integer = CInt(processElement_.GetAttribute("id"))
        Return New JTProcess(id_, _
        GetTextOfChildIfThere(processElement_, "name", ""), _
        GetTextOfChildIfThere(processElement_, "pluralName", ""), _
        processElement_.GetAttribute("isInactive") = "1", _
        CInt(processElement_.GetAttribute("seqNum")))
    End Function

    ''' <summary>
    ''' Returns Nothing when no unit of measure matches the id; otherwise it returns the first
    ''' match.
    ''' </summary>
    Public Function GetUnitOfMeasure(ByVal unitOfMeasureId_ As Integer) As UnitOfMeasure
        Dim unitOfMeasures_ = GetUnitOfMeasures(New Integer() {unitOfMeasureId_})
        If unitOfMeasures_.Count = 0 Then
            Return Nothing
        Else
            Return unitOfMeasures_.Item(0)
        End If
    End Function

    Public Function GetUnitOfMeasures() As List(Of UnitOfMeasure)
        Return GetUnitOfMeasures(Nothing)
    End Function

    ''' <summary>
    ''' Same filter rules as GetAssignees: Nothing returns every unit, and an empty collection sends
    ''' nothing and returns an empty list.
    ''' </summary>
    Private Function GetUnitOfMeasures(ByVal unitOfMeasureIds_ As IEnumerable(Of Integer)) As List(Of UnitOfMeasure)
        Dim unitOfMeasures_ = New List(Of UnitOfMeasure)

        Dim command_ = CreateCommandDocument("unitOfMeasureQuery", "4")
        Dim nothingToSend_ = False
        Dim responseElement_ As XmlElement
        If unitOfMeasureIds_ IsNot Nothing Then
            nothingToSend_ = True
            Dim filterElement_ = AppendElement(command_, "filter")
            For Each id_ In unitOfMeasureIds_
                nothingToSend_ = False
                AppendElement(filterElement_, "unitOfMeasure").SetAttribute("id", id_.ToString)
            Next id_
        End If

        If nothingToSend_ = False Then
            ValidateConnected()
            ' All six fields are requested because GetUnitOfMeasureFromUnitOfMeasureElement parses
            ' every one of them and would fail on a missing numeric attribute.
            AppendElements(AppendElement(command_, "include"), "name", "seqNum", "multiplier", "divisor", "measurementLabel", "measurementQty")
            Dim response_ = ExecuteAndIfNecessaryTraceCommand("UnitOfMeasure query", command_.OwnerDocument)

            For Each responseElement_ In response_.DocumentElement.SelectNodes("unitOfMeasureQuery/unitOfMeasure")
                unitOfMeasures_.Add(GetUnitOfMeasureFromUnitOfMeasureElement(responseElement_))
            Next
        End If

        Return unitOfMeasures_

    End Function

    ''' <summary>
    ''' Fills a new UnitOfMeasure field by field through its setters, then clears the update flags
    ''' so the loaded values are not taken as changes.
    ''' </summary>
    Private Function GetUnitOfMeasureFromUnitOfMeasureElement(ByVal unitOfMeasureElement_ As XmlElement) As UnitOfMeasure
        Dim id_ As Integer = CInt(unitOfMeasureElement_.GetAttribute("id"))
        Dim uofm_ = New UnitOfMeasure(id_)
        uofm_.SetUnitOfMeasureName(GetTextOfChildIfThere(unitOfMeasureElement_, "name", ""))
        uofm_.SetMeasurementLabel(GetTextOfChildIfThere(unitOfMeasureElement_, "measurementLabel", ""))
        ' Integer.Parse uses the current culture, while the decimal fields below use
        ' InvariantCulture, so a divisor of "0.5" reads as one half on any machine.
        uofm_.SetMeasurementQuantity(Integer.Parse(unitOfMeasureElement_.GetAttribute("measurementQty")))
        uofm_.SetDivisor(Decimal.Parse(unitOfMeasureElement_.GetAttribute("divisor"), CultureInfo.InvariantCulture))
        uofm_.SetMultiplier(Decimal.Parse(unitOfMeasureElement_.GetAttribute("multiplier"), CultureInfo.InvariantCulture))
        uofm_.SetSeqNum(Integer.Parse(unitOfMeasureElement_.GetAttribute("seqNum")))
        uofm_.ClearUpdateFlags()
        Return uofm_
    End Function

    ''' <summary>
    ''' Returns the first page view for the id, or Nothing when none comes back.
    ''' </summary>
    Public Function GetPageView(ByVal pageViewId_ As Integer) As PageView
        Dim pageViews_ = GetPageViews(New Integer() {pageViewId_})
        If pageViews_.Count > 0 Then
            Return pageViews_.Item(0)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Gets all page views 
    ''' </summary>
    ''' <remarks>
    ''' Gets all page views with no filter.
    ''' </remarks>
    Public Function GetPageViews() As List(Of PageView)
        ' The default PageViewFilter is passed through to GetPageViews(filter), whose
        ' nothingToSend_ rules decide what is queried.
        Return GetPageViews(New PageViewFilter())
    End Function

    ''' <summary>
    ''' Gets all page views by Id(s). 
    ''' </summary>
    ''' <param name="pageViewIds_">Ids of page views to get</param>
    Public Function GetPageViews(ByVal pageViewIds_ As IEnumerable(Of Integer)) As List(Of PageView)
        ' Nothing is replaced by an empty array, so the filter always receives an id collection,
        ' never Nothing.
        If pageViewIds_ Is Nothing Then
            pageViewIds_ = New Integer(-1) {}
        End If
        Return GetPageViews(New PageViewFilter(pageViewIds_, Nothing, Nothing))
    End Function

    ''' <summary>
    ''' Gets all page views of a page 
    ''' </summary>
    ''' <param name="page_">page to get page views of</param>
    Public Function GetPageViewsOfPage(ByVal page_ As PageView.Page_Enum) As List(Of PageView)
        ' Wraps the single page in a one-element array and reuses the multi-page query.
        Return GetPageViewsOfPages(New PageView.Page_Enum() {page_})
    End Function

    ''' <summary>
    ''' Gets all page views of given page(s)
    ''' </summary>
    ''' <param name="pages_">pages to get page view of.</param>
    Public Function GetPageViewsOfPages(ByVal pages_ As IEnumerable(Of PageView.Page_Enum)) As List(Of PageView)
        ' Nothing is replaced by an empty array before the PageViewFilter is built, just as it is
        ' for ids.
        If pages_ Is Nothing Then
            pages_ = New PageView.Page_Enum(-1) {}
        End If
        Return GetPageViews(New PageViewFilter(pages_, Nothing))
    End Function

    ''' <summary>
    ''' Translates a PageViewFilter into one pageViewQuery. Ids become pageView elements, and view
    ''' types and pages become text elements inside includedPageViewTypes and includedPages, named
    ''' through PageView.GetViewTypeName and PageView.GetPageName.
    ''' </summary>
    Public Function GetPageViews(ByVal pageViewFilter_ As PageViewFilter) As List(Of PageView)
        Dim pageViews_ = New List(Of PageView)

        Dim command_ = CreateCommandDocument("pageViewQuery", "4")
        Dim nothingToSend_ = False
        ' The filter element is appended unconditionally, so a filter whose collections are all
        ' Nothing sends an empty filter and the query still runs.
        Dim filterElement_ = AppendElement(command_, "filter")
        Dim responseElement_ As XmlElement

        If pageViewFilter_.PageViewIds IsNot Nothing Then
            nothingToSend_ = True
            For Each id_ In pageViewFilter_.PageViewIds
                nothingToSend_ = False
                AppendElement(filterElement_, "pageView").SetAttribute("id", id_.ToString)
            Next id_
        End If

        ' Each non-Nothing filter collection first sets nothingToSend_ to True, and any item in it
        ' clears the flag again, so the last non-Nothing collection decides whether a query runs.
        ' Ids {5} with an empty Pages collection send nothing and return an empty list, while
        ' empty ids with Pages {Jobs} run the query.
        If pageViewFilter_.PageViewTypes IsNot Nothing Then
            nothingToSend_ = True
            Dim includedPageViewTypesElement_ = AppendElement(filterElement_, "includedPageViewTypes")
            For Each pageViewType_ In pageViewFilter_.PageViewTypes
                nothingToSend_ = False
                AppendTextElementIfIsValue(includedPageViewTypesElement_, "pageViewType", PageView.GetViewTypeName(pageViewType_))
            Next pageViewType_
        End If

        If pageViewFilter_.Pages IsNot Nothing Then
            nothingToSend_ = True
            Dim includedPagesElement_ = AppendElement(filterElement_, "includedPages")
            For Each page_ In pageViewFilter_.Pages
                nothingToSend_ = False
                AppendTextElementIfIsValue(includedPagesElement_, "page", PageView.GetPageName(page_))
            Next page_
        End If


        If nothingToSend_ = False Then
            ValidateConnected()
            ' Requests every field with a single "all" include instead of naming fields.
            AppendElement(AppendElement(command_, "include"), "all")
            Dim response_ = ExecuteAndIfNecessaryTraceCommand("PageView query", command_.OwnerDocument)

            For Each responseElement_ In response_.DocumentElement.SelectNodes("pageViewQuery/pageView")
                pageViews_.Add(GetPageViewFromPageViewElement(responseElement_))
            Next
        End If

        Return pageViews_

    End Function

    ''' <summary>
    ''' Maps the server's display text for page and view type onto the enums. For example "Purchase
    ''' Orders" becomes Page_Enum.PurchaseOrder and "Shared Views" becomes
    ''' PageViewType_Enum.SharedViews.
    ''' </summary>
    Private Function GetPageViewFromPageViewElement(ByVal pageViewElement_ As XmlElement) As PageView
        Dim id_ As Integer = CInt(pageViewElement_.GetAttribute("id"))
        Dim name_ = GetTextOfChildIfThere(pageViewElement_, "name", "")

        Dim page_ As PageView.Page_Enum
        Dim pageText_ = GetTextOfChildIfThere(pageViewElement_, "page", "")
        ' Matching is on exact text; a missing page child yields an empty string, which falls to
        ' Case Else and throws with the quoted text.
        Select Case pageText_
            Case "Jobs"
                page_ = PageView.Page_Enum.Jobs
            Case "Purchase Orders"
                page_ = PageView.Page_Enum.PurchaseOrder
            Case "Calendar"
                page_ = PageView.Page_Enum.Calendar
            Case "Accounts"
                page_ = PageView.Page_Enum.Accounts
            Case Else
                Throw New Exception("Unknown page view page:  """ + pageText_ + """.")
        End Select

        Dim pageViewTypeText_ = GetTextOfChildIfThere(pageViewElement_, "pageViewType", "")
        Dim pageViewType_ As PageView.PageViewType_Enum
        ' Any view type text other than the three known names, including an empty one, throws
        ' instead of picking a default.
        Select Case pageViewTypeText_
            Case "My Views"
                pageViewType_ = PageView.PageViewType_Enum.MyViews
            Case "Shared Views"
                pageViewType_ = PageView.PageViewType_Enum.SharedViews
            Case "External Views"
                pageViewType_ = PageView.PageViewType_Enum.ExternalViews
            Case Else
                Throw New Exception("Unknown page view page type:  " + pageViewTypeText_)
        End Select

        Dim view_ = New PageView(id_, name_, page_, pageViewType_)

        ' Flags are cleared after construction so the loaded view starts with no pending updates.
        view_.ClearUpdateFlags()
        Return view_
    End Function

    ''' <summary>
    ''' Wraps one allocation in an array so single and batch updates share one command path.
    ''' </summary>
    Public Sub UpdatePurchaseProductVariantAllocation(ByVal purchaseProductVariantAllocation_ As PurchaseProductVariantAllocation)
        UpdatePurchaseProductVariantAllocations(New PurchaseProductVariantAllocation() {purchaseProductVariantAllocation_})
    End Sub

    ''' <summary>
    ''' Appends one purchaseProductVariantAllocation element per input to a single update command.
    ''' Each element carries the job activity id, the product or variant details and the quantity,
    ''' and the whole batch goes out in one request.
    ''' </summary>
    Public Sub UpdatePurchaseProductVariantAllocations(ByVal purchaseProductVariantAllocations_ As IEnumerable(Of PurchaseProductVariantAllocation))
        ' Unlike the id-list queries, the connection is checked first, so even an empty collection
        ' throws when disconnected.
        ValidateConnected()

        Dim command_ = CreateCommandDocument("purchaseProductVariantAllocationUpdate", "4")
        ' Starts True and is cleared by the first item, so an empty collection sends no request.
        Dim nothingToSend_ = True

        For Each purchaseProductVariantAllocation_ In purchaseProductVariantAllocations_
            nothingToSend_ = False
            Dim purchaseProductVariantAllocationElement_ = AppendElement(command_, "purchaseProductVariantAllocation")
            AppendElement(purchaseProductVariantAllocationElement_, "jobActivity").SetAttribute("id", purchaseProductVariantAllocation_.JobActivityId.ToString)

            Dim productAttributeValueContainer_ As ProductAttributeValueContainer = Nothing

            Dim productVariantId_ = purchaseProductVariantAllocation_.PurchaseProductVariantId

            Dim productId_ As Integer
            Dim setProductOrVariant_ As Boolean = False

            ' With no variant-for-create, the existing PurchaseProductVariantId is used and
            ' setProductOrVariant_ is True.
            If purchaseProductVariantAllocation_.PurchaseProductVariantForCreate Is Nothing Then
                setProductOrVariant_ = True
            Else
                productId_ = purchaseProductVariantAllocation_.PurchaseProductVariantForCreate.ProductId
                productAttributeValueContainer_ = purchaseProductVariantAllocation_.PurchaseProductVariantForCreate.ProductAttributeValues

                ' Integer compared with Nothing means compared with 0. A nonzero ProductVariantId,
                ' or a ProductId of 0, switches to the create object's variant id with
                ' setProductOrVariant_ True. Otherwise productId_ and the attribute values
                ' describe the product and the flag stays False.
                If purchaseProductVariantAllocation_.PurchaseProductVariantForCreate.ProductVariantId <> Nothing Or _
                    purchaseProductVariantAllocation_.PurchaseProductVariantForCreate.ProductId = Nothing Then
                    setProductOrVariant_ = True
                    productVariantId_ = purchaseProductVariantAllocation_.PurchaseProductVariantForCreate.ProductVariantId
                End If

            End If

            ' productId_ keeps its default of 0 when no create object exists; the flag passed
            ' alongside tells AppendPPVCommandElements which form the element takes.
            AppendPPVCommandElements(purchaseProductVariantAllocationElement_, productVariantId_, productId_, productAttributeValueContainer_, setProductOrVariant_)
            ' "###0.#####" writes at most five decimals and drops trailing zeros, with a dot from
            ' InvariantCulture. For example 3 gives "3", 12.5 gives "12.5" and 0.123456 gives
            ' "0.12346".
            AppendObjectAsTextElement(purchaseProductVariantAllocationElement_, "quantity", purchaseProductVariantAllocation_.Quantity.ToString("###0.#####", CultureInfo.InvariantCulture), True)
        Next purchaseProductVariantAllocation_

        If nothingToSend_ = False Then
            ExecuteAndIfNecessaryTraceCommand("PurchaseProductVariantAllocation update", command_.OwnerDocument)
        End If

    End Sub

    ''' <summary>
    ''' Wraps one allocation in an array so single and batch updates share one command path.
    ''' </summary>
    Public Sub UpdateSerialNumberAllocation(ByVal serialNumberAllocation_ As SerialNumberAllocation)
        UpdateSerialNumberAllocations(New SerialNumberAllocation() {serialNumberAllocation_})
    End Sub

    ''' <summary>
    ''' Batches every allocation into one serialNumberAllocationUpdate command. The connection is
    ''' checked first, so an empty collection still throws when disconnected but sends nothing when
    ''' connected.
    ''' </summary>
    Public Sub UpdateSerialNumberAllocations(ByVal serialNumberAllocations_ As IEnumerable(Of SerialNumberAllocation))
        ValidateConnected()

        Dim command_ = CreateCommandDocument("serialNumberAllocationUpdate", "4")
        Dim nothingToSend_ = True
        For Each serialNumberAllocation_ In serialNumberAllocations_
            nothingToSend_ = False
            Dim serialNumberAllocationElement_ = AppendElement(command_, "serialNumberAllocation")
            AppendElement(serialNumberAllocationElement_, "jobActivity").SetAttribute("id", serialNumberAllocation_.JobActivityId.ToString)
            ' The serial number details are written by AppendSerialNumberSpecification between the
            ' job activity and the quantity, keeping the same element order as the product variant
            ' update.
            AppendSerialNumberSpecification(serialNumberAllocationElement_, serialNumberAllocation_)
            AppendObjectAsTextElement(serialNumberAllocationElement_, "quantity", serialNumberAllocation_.Quantity.ToString("###0.#####", CultureInfo.InvariantCulture), True)
        Next serialNumberAllocation_
        ' The request is sent only when at least one allocation element was appended.
        If nothingToSend_ = False Then
            ExecuteAndIfNecessaryTraceCommand("SerialNumberAllocation update", command_.OwnerDocument)
        End If

    End Sub


End Class 'Connection
