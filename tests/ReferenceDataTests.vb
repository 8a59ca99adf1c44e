''' <summary>
''' Reference data the library only reads: custom field types and their choices, page views,
''' processes and job templates, from the stand-in's seed.
''' </summary>
Public Class ReferenceDataTests

    ''' <summary>
    ''' Projects types to their ids so that Contains checks can work across the different custom
    ''' field type classes.
    ''' </summary>
    Private Shared Function Ids(ByVal types_ As IEnumerable(Of CustomFieldType)) As List(Of Integer)
        Return types_.Select(Function(t) t.CustomFieldTypeId).ToList()
    End Function

    <Fact>
    Public Sub ReadsCustomFieldTypesOfEveryObject()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' Passing False leaves inactive types out: type 100 is missing here but appears, marked
        ' inactive, when True is passed.
        Dim accountTypes As List(Of AccountCustomFieldType) = connection.GetCustomAccountFieldTypes(False)
        Dim tier As AccountCustomFieldType = accountTypes.Single(Function(t) t.CustomFieldTypeId = 36)
        Assert.Equal("Tier", tier.CustomFieldTypeName)
        Assert.Equal(CustomFieldType.CustomFieldDataType_Enum.ListOfValues, tier.CustomFieldDataType)
        Assert.True(tier.IsCustomSort)
        Assert.Contains(35, Ids(accountTypes))
        Assert.DoesNotContain(100, Ids(accountTypes))
        Assert.True(connection.GetCustomAccountFieldTypes(True).Single(Function(t) t.CustomFieldTypeId = 100).IsInactive)

        Dim permit As JobCustomFieldType = connection.GetCustomJobFieldTypes(False).Single(Function(t) t.CustomFieldTypeId = 37)
        ' Type 37 is tied to process 1 alone, so filtering by process 1 includes it and filtering
        ' by process 2 excludes it.
        Assert.Equal(New Integer() {1}, permit.Processes.ToArray())
        Assert.Contains(37, Ids(connection.GetCustomJobFieldTypes(False, 1)))
        Assert.DoesNotContain(37, Ids(connection.GetCustomJobFieldTypes(False, 2)))

        Assert.Equal("Crew notes", connection.GetCustomJobActivityFieldTypes(False).Single(Function(t) t.CustomFieldTypeId = 39).CustomFieldTypeName)
        Assert.Equal("Approved by", connection.GetCustomPurchaseOrderFieldTypes(False).Single(Function(t) t.CustomFieldTypeId = ApprovedByFieldId).CustomFieldTypeName)
        Assert.Equal("Category", connection.GetCustomFileFieldTypes(False).Single(Function(t) t.CustomFieldTypeId = 41).CustomFieldTypeName)
        Assert.Equal("Lot", connection.GetCustomSerialNumberFieldTypes(False).Single(Function(t) t.CustomFieldTypeId = 42).CustomFieldTypeName)
        Assert.Equal(CustomFieldType.CustomFieldDataType_Enum.Number, connection.GetCustomSupplierFieldTypes(False).Single(Function(t) t.CustomFieldTypeId = 43).CustomFieldDataType)
    End Sub

    <Fact>
    Public Sub ReordersListOfValuesChoices()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim choices As List(Of CustomLOVFieldValue) = connection.GetCustomLOVFieldValues(36)
        ' The expected Gold, Silver order is shared seed data that other runs also read.
        Assert.Equal(New String() {"Gold", "Silver"}, choices.Select(Function(c) c.Value).ToArray())
        Assert.Equal("#FFD700", choices(0).DisplayColor)
        ' Finally puts the seed order back even if an assert fails, so later tests still see Gold
        ' then Silver.
        Try
            connection.ReorderCustomLOVFieldValues(36, New Integer() {45, 44})
            choices = connection.GetCustomLOVFieldValues(36)
            Assert.Equal(New String() {"Silver", "Gold"}, choices.Select(Function(c) c.Value).ToArray())
            ' Reordering renumbers SeqNum from 1 in the new order.
            Assert.Equal(New Integer?() {1, 2}, choices.Select(Function(c) c.SeqNum).ToArray())
        Finally
            connection.ReorderCustomLOVFieldValues(36, New Integer() {44, 45})
        End Try
        Assert.Empty(connection.GetCustomLOVFieldValues(35))
        ' An id that is not a choice of type 36 makes the reorder fail.
        Assert.Throws(Of APIException)(Sub() connection.ReorderCustomLOVFieldValues(36, New Integer() {987654}))
    End Sub

    <Fact>
    Public Sub SelectsPageViewsByIdPageAndType()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim accounts As PageView = connection.GetPageView(7)
        Assert.Equal("My accounts", accounts.PageViewName)
        Assert.Equal(PageView.Page_Enum.Accounts, accounts.Page)
        Assert.Equal(PageView.PageViewType_Enum.MyViews, accounts.PageViewType)
        Assert.Null(connection.GetPageView(987654))

        ' The intersect with the known ids ignores views added elsewhere and keeps the order of
        ' the returned list, so each assert also checks the order in which views come back.
        Dim viewIds = Function(views_ As List(Of PageView)) views_.Select(Function(v) v.PageViewId).Intersect({7, 8, 101}).ToArray()
        Assert.Equal(New Integer() {7, 8, 101}, viewIds(connection.GetPageViews()))
        ' Views come back as 8 then 101, whatever order the ids were requested in.
        Assert.Equal(New Integer() {8, 101}, viewIds(connection.GetPageViews(New Integer() {101, 8})))
        Assert.Empty(connection.GetPageViews(New Integer() {}))
        Dim orders As PageView = Assert.Single(connection.GetPageViewsOfPage(PageView.Page_Enum.PurchaseOrder), Function(v) v.PageViewId = 101)
        Assert.Equal(PageView.PageViewType_Enum.ExternalViews, orders.PageViewType)
        Assert.Equal(New Integer() {7, 8}, viewIds(connection.GetPageViewsOfPages({PageView.Page_Enum.Accounts, PageView.Page_Enum.Jobs})))
        ' Filters on pages and view types together: of views 7 and 8, only 8 is a shared view.
        Dim sharedOnly As New PageViewFilter({PageView.Page_Enum.Accounts, PageView.Page_Enum.Jobs}, {PageView.PageViewType_Enum.SharedViews})
        Assert.Equal(New Integer() {8}, viewIds(connection.GetPageViews(sharedOnly)))
    End Sub

    <Fact>
    Public Sub ReadsProcessesAndJobTemplates()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim job As JTProcess = connection.GetProcess(Connection.JobProcessId)
        Assert.Equal("Job", job.ProcessName)
        Assert.Equal("Jobs", job.ProcessPluralName)
        Assert.Equal(1, job.SeqNum)
        Assert.Null(connection.GetProcess(987654))
        Assert.Equal(New Integer() {1, 2}, connection.GetProcesses().Select(Function(p) p.ProcessId).Intersect({1, 2}).ToArray())

        ' As with views, the intersect ignores other templates while keeping the returned order.
        Dim templateIds = Function(templates_ As List(Of JobTemplate)) templates_.Select(Function(t) t.JobTemplateId).Intersect({3, 4}).ToArray()
        Assert.Equal("Standard job", connection.GetJobTemplates().Single(Function(t) t.JobTemplateId = 3).JobTemplateName)
        Assert.Equal(New Integer() {3}, templateIds(connection.GetJobTemplates()))
        ' With argument 2 only template 4 is returned, while the call without an argument returns
        ' template 3 and not 4.
        Assert.Equal(New Integer() {4}, templateIds(connection.GetJobTemplates(2)))
    End Sub

End Class
