''' <summary>
''' Checks the text each filter type builds to describe itself for a given field name, and that
''' Clone gives a filter whose value list is separate from the source. Text filters read as an exact
''' match, a like match or empty. An open upper bound on a number reads as "any number". An unset
''' date filter reads as "any date", while set bounds are written with the format passed in. List
''' filters quote names found in the passed map, write [id=N] for ids not in it, and put [None]
''' first when IncludeNone is set. Edits made through a clone here, including on the status filters,
''' leave the original unchanged.
''' </summary>
Public Class FilterDescriptionTests

    <Fact>
    Public Sub FiltersDescribeThemselves()
        Assert.Equal("Name exactly matches ""Acme""", New TextFilter("Acme", True).BuildDescription("Name"))
        Assert.Equal("Notes is like ""ac""", New TextFilter("ac", False).BuildDescription("Notes"))
        Assert.Equal("Notes is empty", New TextFilter(True).BuildDescription("Notes"))

        Assert.Equal("Price is between 5 and any number.", New NumberFilter(5D, Nothing).BuildDescription("Price"))

        Dim dateFilter As New DateFilter()
        Assert.Equal("Due is any date", dateFilter.BuildDescription("Due", "yyyy-MM-dd"))
        dateFilter.AtLeastDaysAgo = 7
        dateFilter.AtMostDate = New Date(2026, 3, 2)
        Assert.Equal("Due occurs no earlier than 7 days ago and no later than 2026-03-02", dateFilter.BuildDescription("Due", "yyyy-MM-dd"))

        Dim lovFilter As New ListOfValuesFilter(True, New Integer() {3, 9}, True)
        Dim copy As ListOfValuesFilter = CType(lovFilter.Clone(), ListOfValuesFilter)
        copy.Values.Values.Add(4)
        copy.Values.IncludeNone = False
        Assert.Equal("Status is not one of {[None],""Open"",""[id=9]""}", lovFilter.BuildDescription("Status", New Dictionary(Of Integer, String) From {{3, "Open"}}))
        Assert.Equal("Status is not one of {""[id=3]"",""[id=9]"",""[id=4]""}", copy.BuildDescription("Status", New Dictionary(Of Integer, String)))

        Dim accountStatus As New AccountStatusFilter(Account.AccountStatusType_Enum.Inactive)
        CType(accountStatus.Clone(), AccountStatusFilter).Values.Values.Add(Account.AccountStatusType_Enum.Active)
        Assert.Equal("Account is one of {""Inactive""}", accountStatus.BuildDescription("Account"))
        Dim orderStatus As New PurchaseOrderStatusFilter(PurchaseOrder.PurchaseOrderStatusType_Enum.Ordered)
        CType(orderStatus.Clone(), PurchaseOrderStatusFilter).Values.Values.Add(PurchaseOrder.PurchaseOrderStatusType_Enum.Received)
        Assert.Equal({PurchaseOrder.PurchaseOrderStatusType_Enum.Ordered}, orderStatus.Values)
    End Sub

End Class
