''' <summary>
''' Accounts, their search, contacts and price lists, and salespeople.
''' </summary>
Public Class AccountTests

    ''' <summary>
    ''' Appends a GUID in "N" format (32 hex digits, no hyphens) after a space. Each name made here
    ''' then differs from any name other tests or runs left on the shared StandInProcess, and the
    ''' duplicate-name and name-search checks below depend on that.
    ''' </summary>
    Private Shared Function Unique(ByVal prefix_ As String) As String
        Return prefix_ & " " & Guid.NewGuid().ToString("N")
    End Function

    <Fact>
    Public Sub AccountsSurviveTheRoundTrip()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' The salesperson must exist before the accounts. first refers to it by SalespersonId, and
        ' second refers to it only by SalespersonName, which the server turns into the id, as the
        ' readSecond check shows.
        Dim rep As New Salesperson(Unique("Rep"))
        connection.CreateSalesperson(rep)

        Dim first As New Account(Unique("Stoneworks"))
        first.AccountingId = "ACC-1"
        ' Notes are sent with a bare line feed, but the read-back assertion expects CR LF, so a
        ' comparison against the value as written would fail.
        first.Notes = "Line one" & vbLf & "Line two"
        first.Address = New Address() With {.City = "Denver", .Email = "office@example.com"}
        first.SalespersonId = rep.SalespersonId
        ' The indexer takes a slot number. Slot 1 gets job template 3 with an empty name, and on
        ' read the name "Standard job" comes back filled in, while slot 2, never set, reads as
        ' Nothing.
        first(1) = New JobTemplate(3, "")
        ' Field 35 takes free text and field 36 takes a value id (44). On read, field 35 is also
        ' found by its name "Region".
        first.CustomFieldValues.SetFieldValue(35, "North")
        first.CustomFieldValues.SetFieldValueId(36, 44)
        ' Only two of the three contacts get a name. The third is still stored and reads back with
        ' an empty ContactName, so the expected array ends with "".
        Dim contacts As New List(Of AccountContact) From {New AccountContact(), New AccountContact(), New AccountContact()}
        contacts(0).Address.ContactName = "Ann"
        contacts(1).Address.ContactName = "Bob"
        ' CreateAccount writes the new AccountId into first and into each contact it is given,
        ' which the Assert.All below checks before any contact is read from the server.
        connection.CreateAccount(first, contacts)
        Dim second As New Account(Unique("Kitchens"))
        second.IsInactive = True
        second.SalespersonName = rep.SalespersonName
        connection.CreateAccount(second)

        Assert.All(contacts, Sub(c) Assert.Equal(first.AccountId, c.AccountId))
        Assert.Equal(New String() {"Ann", "Bob", ""}, connection.GetAccountContacts(first.AccountId).OrderBy(Function(c) c.ContactId).Select(Function(c) c.Address.ContactName).ToArray())
        Assert.Equal("Bob", connection.GetAccountContact(contacts(1).ContactId).Address.ContactName)

        ' A lookup by id array returns only ids that exist, so the same call yields one account
        ' once second is deleted.
        Dim read As List(Of Account) = connection.GetAccounts(New Integer() {first.AccountId, second.AccountId})
        Assert.Equal(2, read.Count)
        Dim readFirst As Account = read.Single(Function(a) a.AccountId = first.AccountId)
        Assert.Equal(first.AccountName, readFirst.AccountName)
        Assert.Equal("ACC-1", readFirst.AccountingId)
        Assert.Equal("Line one" & vbCrLf & "Line two", readFirst.Notes)
        Assert.Equal("Denver", readFirst.Address.City)
        Assert.Equal("office@example.com", readFirst.Address.Email)
        Assert.Equal(rep.SalespersonId, readFirst.SalespersonId)
        Assert.Equal(rep.SalespersonName, readFirst.SalespersonName)
        Assert.Equal("Standard job", readFirst(1).JobTemplateName)
        Assert.Null(readFirst(2))
        Assert.False(readFirst.IsInactive)
        Assert.Equal("North", readFirst.CustomFieldValues.GetFieldValue("Region"))
        Assert.Equal(44, readFirst.CustomFieldValues.Item(36).FieldValueId)
        ' Assert.Single holds because the unique suffix keeps this name from matching any other
        ' account.
        Dim readSecond As Account = Assert.Single(connection.GetAccounts(second.AccountName))
        Assert.True(readSecond.IsInactive)
        Assert.Equal(rep.SalespersonId, readSecond.SalespersonId)

        ' Only notes, status, city, slot 2 and field 35 change on the object read back. The checks
        ' after the update confirm that email, slot 1 and field 36, carried over from the read,
        ' keep their values.
        readFirst.Notes = "Changed"
        readFirst.IsInactive = True
        readFirst.Address.City = "Boulder"
        readFirst(2) = New JobTemplate(4, "")
        readFirst.CustomFieldValues.SetFieldValue(35, "South")
        connection.UpdateAccount(readFirst)
        Dim updated As Account = connection.GetAccount(first.AccountId)
        Assert.Equal("Changed", updated.Notes)
        Assert.True(updated.IsInactive)
        Assert.Equal("Boulder", updated.Address.City)
        Assert.Equal("office@example.com", updated.Address.Email)
        Assert.Equal(3, updated(1).JobTemplateId)
        Assert.Equal("Rush quote", updated(2).JobTemplateName)
        Assert.Equal("South", updated.CustomFieldValues.GetFieldValue(35))
        Assert.Equal(44, updated.CustomFieldValues.Item(36).FieldValueId)

        connection.DeleteAccount(second.AccountId)
        Assert.Null(connection.GetAccount(second.AccountId))
        Assert.Equal(first.AccountId, Assert.Single(connection.GetAccounts(New Integer() {first.AccountId, second.AccountId})).AccountId)
    End Sub

    <Fact>
    Public Sub AccountCallsRefuseDuplicatesUnknownObjectsAndNoConnection()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim name As String = Unique("Twin")
        connection.CreateAccount(New Account(name))
        ' A second account with an identical name is refused with GeneralException rather than a
        ' code of its own.
        Dim duplicate As APIException = Assert.Throws(Of APIException)(Function() connection.CreateAccount(New Account(name)))
        Assert.Equal(APIException.APIErrorCodes_Enum.GeneralException, duplicate.APIErrorCode)
        Dim other As New Account(Unique("Other"))
        connection.CreateAccount(other)
        other.AccountName = name
        ' Renaming into a taken name fails by default. Passing True as UpdateAccount's second
        ' argument, or as CreateAccount's third, lets the duplicate through.
        Assert.Throws(Of APIException)(Sub() connection.UpdateAccount(other))
        connection.UpdateAccount(other, True)
        connection.CreateAccount(New Account(name), Nothing, True)
        connection.CreateAccount(New Account(name & " annex"))
        ' The count of 3 is the original, the renamed account and the one created with True. The
        ' "annex" account, whose name only begins with name, is not returned, so this lookup does
        ' not match on a prefix.
        Assert.Equal(3, connection.GetAccounts(name).Count)

        ' No test creates id 987654, so updating it fails with NonExistentObject and GetAccount
        ' returns Nothing for it.
        Dim missing As APIException = Assert.Throws(Of APIException)(Sub() connection.UpdateAccount(New Account(987654) With {.Notes = "x"}))
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, missing.APIErrorCode)
        Assert.Null(connection.GetAccount(987654))
        ' An unknown SalespersonName makes CreateAccount fail with NonExistentObject, and the
        ' search after it shows no account was left behind.
        Dim noRep As New Account(Unique("No rep")) With {.SalespersonName = Unique("Nobody")}
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Function() connection.CreateAccount(noRep)).APIErrorCode)
        Assert.Empty(connection.GetAccounts(noRep.AccountName))
        ' xUnit's Assert.Throws matches the exact type, so this expects a plain Exception, not an
        ' APIException, for a contact built without an account id.
        Assert.Throws(Of Exception)(Function() connection.CreateAccountContact(New AccountContact()))

        ' Constructed but never connected, this connection throws a plain Exception whose message
        ' is exactly "Not Connected!" for both single reads and filtered searches.
        Dim offline As New Connection(StandInProcess.Shared.Url, StandInProcess.UserName, StandInProcess.Password)
        Assert.Equal("Not Connected!", Assert.Throws(Of Exception)(Function() offline.GetAccount(1)).Message)
        Assert.Equal("Not Connected!", Assert.Throws(Of Exception)(Function() offline.GetAccounts(New AccountFilter(), New PagingOptions())).Message)
    End Sub

    <Fact>
    Public Sub SearchesAccountsByStatusTextSalespersonAndCustomFieldsInPages()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' All three names share one tag, so each search below can be narrowed to this test's
        ' accounts with the same name filter.
        Dim tag As String = Guid.NewGuid().ToString("N")
        Dim rep As New Salesperson(Unique("Rep"))
        connection.CreateSalesperson(rep)
        Dim gold As New Account("Gold " & tag) With {.Notes = "Granite fan", .SalespersonId = rep.SalespersonId}
        gold.CustomFieldValues.SetFieldValue(35, "West coast")
        gold.CustomFieldValues.SetFieldValueId(36, 44)
        Dim silver As New Account("Silver " & tag) With {.SalespersonId = rep.SalespersonId}
        silver.CustomFieldValues.SetFieldValueId(36, 45)
        Dim old As New Account("Old " & tag) With {.IsInactive = True}
        For Each account As Account In {gold, silver, old}
            connection.CreateAccount(account)
        Next

        ' Runs a search with default paging and reduces each name to its first word, then sorts
        ' and comma-joins them. For example, "Gold <tag>", "Silver <tag>" and "Old <tag>" give
        ' "Gold,Old,Silver".
        Dim found = Function(filter_ As AccountFilter) String.Join(",", connection.GetAccounts(filter_, New PagingOptions()).Select(Function(a) a.AccountName.Split(" "c)(0)).OrderBy(Function(n) n))
        ' Builds a fresh filter on each call because the Add methods change the filter they are
        ' called on, so reusing one would stack earlier conditions.
        Dim tagged = Function()
                         Dim filter As New AccountFilter()
                         filter.AddTextFilter(AccountFilter.AccountTextFilterFields_Enum.Name, New TextFilter(tag, False))
                         Return filter
                     End Function
        Assert.Equal("Gold,Old,Silver", found(tagged()))
        Dim active As AccountFilter = tagged()
        active.AddAccountStatusFilter(Account.AccountStatusType_Enum.Active)
        Assert.Equal("Gold,Silver", found(active))
        Dim notActive As AccountFilter = tagged()
        ' With True as the first argument the status filter is inverted: Active becomes every
        ' account that is not active, which here is only Old.
        notActive.AddAccountStatusFilter(New AccountStatusFilter(True, Account.AccountStatusType_Enum.Active))
        Assert.Equal("Old", found(notActive))
        Dim noNotes As AccountFilter = tagged()
        ' TextFilter(True) matches an empty field. Silver and Old were created without notes,
        ' while Gold has "Granite fan".
        noNotes.AddTextFilter(AccountFilter.AccountTextFilterFields_Enum.Notes, New TextFilter(True))
        Assert.Equal("Old,Silver", found(noNotes))
        Dim otherRep As AccountFilter = tagged()
        ' With True first, the list filter excludes the listed salesperson, leaving Old, the one
        ' account with none.
        otherRep.AddListOfValuesFilter(AccountFilter.AccountListOfValuesFilterFields_Enum.Salesperson, New ListOfValuesFilter(True, New Integer() {rep.SalespersonId}, False))
        Assert.Equal("Old", found(otherRep))
        Dim custom As AccountFilter = tagged()
        ' Both conditions must hold. Field 36 in {44, 45} keeps Gold and Silver, then "west" keeps
        ' only Gold, whose field 35 is "West coast", so this text match ignores case.
        custom.AddAccountCustomFieldFilter(36, New ListOfValuesFilter(False, New Integer() {44, 45}, False))
        custom.AddAccountCustomFieldFilter(35, New TextFilter("west", False))
        Assert.Equal("Gold", found(custom))

        ' PagingOptions(1, 1, True) returns a single row yet sets TotalRecords to 3, the count of
        ' all matches. Default PagingOptions leaves TotalRecords as Nothing.
        Dim paging As New PagingOptions(1, 1, True)
        Assert.Single(connection.GetAccounts(tagged(), paging))
        Assert.Equal(3, paging.TotalRecords)
        Dim noTotal As New PagingOptions()
        connection.GetAccounts(tagged(), noTotal)
        Assert.Null(noTotal.TotalRecords)

        ' Reads up to 100000 accounts for a status and intersects them with Gold and Old, since
        ' the shared process holds other tests' accounts. Intersect keeps the server's order, so
        ' the expected arrays assume Gold is listed before Old.
        Dim mine = Function(status_ As FilterGetAccounts.GetAccountNamesStatusFilter_Enum) connection.GetAccounts(New FilterGetAccounts(status_), New PagingOptions(0, 100000)).Select(Function(a) a.AccountId).Intersect({gold.AccountId, old.AccountId}).ToArray()
        Assert.Equal(New Integer() {gold.AccountId, old.AccountId}, mine(FilterGetAccounts.GetAccountNamesStatusFilter_Enum.All))
        Assert.Equal(New Integer() {gold.AccountId}, mine(FilterGetAccounts.GetAccountNamesStatusFilter_Enum.ActiveOnly))
        Assert.Equal(New Integer() {old.AccountId}, mine(FilterGetAccounts.GetAccountNamesStatusFilter_Enum.InactiveOnly))
    End Sub

    <Fact>
    Public Sub ManagesAccountContacts()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim account As New Account(Unique("Contacts"))
        connection.CreateAccount(account)
        ' This constructor sets AccountId up front, unlike the parameterless one, which the
        ' previous test shows CreateAccountContact refusing.
        Dim ann As New AccountContact(account.AccountId)
        ann.Address.ContactName = "Ann"
        ann.Address.Phone = "555-0100"
        Dim bob As New AccountContact(account.AccountId)
        bob.Address.ContactName = "Bob"
        connection.CreateAccountContact(ann)
        connection.CreateAccountContact(bob)

        Assert.Equal(New String() {"Ann", "Bob"}, connection.GetAccountContacts(account.AccountId).Select(Function(c) c.Address.ContactName).ToArray())
        Dim readAnn As AccountContact = connection.GetAccountContact(ann.ContactId)
        Assert.Equal(account.AccountId, readAnn.AccountId)
        Assert.Equal("555-0100", readAnn.Address.Phone)

        readAnn.Address.Email = "ann@example.com"
        ' Only Email is changed. The phone read after the update shows that the rest of the
        ' address is kept.
        connection.UpdateAccountContact(readAnn)
        Dim updated As AccountContact = connection.GetAccountContact(ann.ContactId)
        Assert.Equal("ann@example.com", updated.Address.Email)
        Assert.Equal("555-0100", updated.Address.Phone)

        ' Contacts can be deleted as an id array or one by one. Deleting an id that is already
        ' gone fails with NonExistentObject rather than being ignored.
        connection.DeleteAccountContacts(New Integer() {ann.ContactId})
        Assert.Null(connection.GetAccountContact(ann.ContactId))
        connection.DeleteAccountContact(bob.ContactId)
        Assert.Empty(connection.GetAccountContacts(account.AccountId))
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.DeleteAccountContact(bob.ContactId)).APIErrorCode)
    End Sub

    <Fact>
    Public Sub LinksPriceListsToAccounts()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' Price lists 46 and 47 are read, never created, by this test, which relies on them
        ' existing in the shared process's data.
        Dim retail As PriceList = WithCommaDecimals(Function() connection.GetPriceLists()).Single(Function(p) p.PriceListId = 46)
        Assert.Equal("Retail", retail.PriceListName)
        Assert.Equal(8.25D, retail.DefaultTaxPercent)

        Dim account As New Account(Unique("Priced"))
        connection.CreateAccount(account)
        ' Each link is keyed by account id and price list id. Retail carries a 5 percent discount,
        ' and wholesale carries a 1.5 tax percent and the inactive flag.
        Dim retailLink As New AccountPriceList(account.AccountId, 46) With {.DiscountPercent = 5D}
        Dim wholesaleLink As New AccountPriceList(account.AccountId, 47) With {.TaxPercent = 1.5D, .IsInactive = True}
        connection.CreateAccountPriceList(retailLink)
        WithCommaDecimals(Sub() connection.CreateAccountPriceList(wholesaleLink))

        Dim links As List(Of AccountPriceList) = connection.GetAccountPriceLists(account.AccountId)
        ' Links come back ordered by price list id, and each carries its account's name and the
        ' full price list.
        Assert.Equal(New Integer() {46, 47}, links.Select(Function(l) l.PriceList.PriceListId).ToArray())
        Assert.Equal(account.AccountName, links(0).AccountName)
        Assert.Equal(5D, links(0).DiscountPercent)
        Dim wholesale As AccountPriceList = connection.GetAccountPriceList(account.AccountId, 47)
        Assert.Equal("Wholesale", wholesale.PriceList.PriceListName)
        Assert.Equal(1.5D, wholesale.TaxPercent)
        Assert.True(wholesale.IsInactive)

        wholesale.IsInactive = False
        wholesale.DiscountPercent = 10D
        ' Only IsInactive and DiscountPercent change. TaxPercent still reads 1.5 afterwards, so
        ' untouched values survive the update.
        connection.UpdateAccountPriceList(wholesale)
        Dim updated As AccountPriceList = connection.GetAccountPriceList(account.AccountId, 47)
        Assert.False(updated.IsInactive)
        Assert.Equal(10D, updated.DiscountPercent)
        Assert.Equal(1.5D, updated.TaxPercent)

        ' Links are removed either by account and price list id or by passing link objects.
        ' Updating retailLink after its removal fails with NonExistentObject.
        connection.DeleteAccountPriceList(account.AccountId, 46)
        Assert.Null(connection.GetAccountPriceList(account.AccountId, 46))
        connection.DeleteAccountPriceLists(New AccountPriceList() {updated})
        Assert.Empty(connection.GetAccountPriceLists(account.AccountId))
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.UpdateAccountPriceList(retailLink)).APIErrorCode)
    End Sub

    <Fact>
    Public Sub ManagesSalespeople()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim ann As New Salesperson(Unique("Ann")) With {.AccountingId = "S-1"}
        Dim bob As New Salesperson(Unique("Bob")) With {.IsInactive = True}
        connection.CreateSalesperson(ann)
        connection.CreateSalesperson(bob)

        Dim all As List(Of Salesperson) = connection.GetSalespeople()
        Assert.Equal("S-1", all.Single(Function(s) s.SalespersonId = ann.SalespersonId).AccountingId)
        Dim readBob As Salesperson = connection.GetSalesperson(bob.SalespersonId)
        Assert.Equal(bob.SalespersonName, readBob.SalespersonName)
        Assert.True(readBob.IsInactive)

        readBob.SalespersonName = Unique("Robert")
        readBob.IsInactive = False
        connection.UpdateSalesperson(readBob)
        Dim updated As Salesperson = connection.GetSalesperson(bob.SalespersonId)
        Assert.Equal(readBob.SalespersonName, updated.SalespersonName)
        Assert.False(updated.IsInactive)

        connection.DeleteSalesperson(ann.SalespersonId)
        Assert.Null(connection.GetSalesperson(ann.SalespersonId))
        ' ann still holds its old id, so updating it after the delete fails with
        ' NonExistentObject.
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.UpdateSalesperson(ann)).APIErrorCode)
    End Sub

End Class
