' Stand-in of the job-tracking server: a small replacement for the real server, for running the
' library's example and tests on this machine. It is not the real server.

''' <summary>
''' Accounts with their contacts and price lists, list-of-values choices and page views: where
''' the generic store needs a special case.
''' </summary>
Partial Public Class StandIn

#Region "Accounts"

    ''' <summary>
    ''' The account's fields come under the command; its contacts are stored as contacts of the
    ''' new account and answered, with their requestIds, inside the answered account.
    ''' </summary>
    Private Sub Cmd_accountCreate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        Dim contacts As XmlElement = Child(command_, "accountContacts")
        If contacts IsNot Nothing Then command_.RemoveChild(contacts)
        PrepareAccount(command_, command_, Nothing)
        CreateObjects("account", command_, reply_)
        Dim answer As XmlElement = Child(reply_, "account")
        Dim bodies As List(Of XmlElement) = Children(contacts, "accountContact")
        For Each body As XmlElement In bodies
            body.SetAttribute("accountId", answer.GetAttribute("id"))
        Next
        If bodies.Count > 0 Then CreateObjects("accountContact", contacts, AppendElement(answer, "accountContacts"))
    End Sub

    Private Sub Cmd_accountUpdate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each body As XmlElement In Children(command_, "account")
            PrepareAccount(body, command_, FindOrFail("account", body.GetAttribute("id")))
        Next
        UpdateObjects("account", command_)
    End Sub

    ''' <summary>
    ''' Before an account body is stored: a name that another account has is refused unless the
    ''' command allows duplicates; a salesperson given by name gets the id of the one of that name;
    ''' on update, the stored default job templates of processes the body does not name are kept.
    ''' </summary>
    Private Sub PrepareAccount(ByVal body_ As XmlElement, ByVal command_ As XmlElement, ByVal stored_ As XmlElement)
        Dim name As XmlElement = Child(body_, "name")
        If name IsNot Nothing AndAlso Child(command_, "allowDuplicateAccount") Is Nothing AndAlso
           Items("account").Exists(Function(a) a IsNot stored_ AndAlso String.Equals(TextOf(a, "name"), name.InnerText, StringComparison.OrdinalIgnoreCase)) Then
            Throw New StandInException(ErrorCode_Enum.GeneralException, "An account named " & name.InnerText & " already exists.")
        End If
        Dim salesperson As XmlElement = Child(body_, "salesperson")
        If salesperson IsNot Nothing AndAlso Not salesperson.HasAttribute("id") AndAlso salesperson.InnerText.Length > 0 Then
            Dim named As XmlElement = Items("salesperson").Find(Function(s) TextOf(s, "name") = salesperson.InnerText)
            If named Is Nothing Then Throw New StandInException(ErrorCode_Enum.NonExistentObject, "No salesperson named " & salesperson.InnerText & ".")
            salesperson.SetAttribute("id", named.GetAttribute("id"))
        End If
        If salesperson IsNot Nothing Then salesperson.InnerText = ""
        If stored_ Is Nothing OrElse Child(body_, "defaultJobTemplate") Is Nothing Then Return
        For Each kept As XmlElement In Children(stored_, "defaultJobTemplate")
            If Child(body_, "defaultJobTemplate[@processId='" & kept.GetAttribute("processId") & "']") Is Nothing Then
                body_.AppendChild(body_.OwnerDocument.ImportNode(kept, True))
            End If
        Next
    End Sub

    ''' <summary>
    ''' A salesperson or default job template written without an id takes the old one away.
    ''' </summary>
    Private Sub OnStore_account(ByVal stored_ As XmlElement)
        For Each unset As XmlNode In stored_.SelectNodes("salesperson[not(@id)]|defaultJobTemplate[not(@id)]").Cast(Of XmlNode)().ToList()
            stored_.RemoveChild(unset)
        Next
    End Sub

    Private Sub Render_account(ByVal copy_ As XmlElement)
        For Each template As XmlElement In Children(copy_, "defaultJobTemplate")
            FillReference(template, "jobTemplate")
        Next
    End Sub

    Private Function StatusOf_account(ByVal item_ As XmlElement) As Object
        Return If(item_.GetAttribute("isInactive") = "1", "Inactive", "Active")
    End Function

#End Region

#Region "Account price lists"

    ''' <summary>
    ''' An account price list is known by its accountId and priceListId: each accountPriceList
    ''' child of parent_ gets the id of the stored one, or an id that no object has.
    ''' </summary>
    Private Sub KeyAccountPriceLists(ByVal parent_ As XmlElement)
        For Each named As XmlElement In Children(parent_, "accountPriceList")
            Dim stored As XmlElement = Items("accountPriceList").Find(Function(l) l.GetAttribute("accountId") = named.GetAttribute("accountId") AndAlso l.GetAttribute("priceListId") = named.GetAttribute("priceListId"))
            named.SetAttribute("id", If(stored Is Nothing, "none", stored.GetAttribute("id")))
        Next
    End Sub

    Private Sub Cmd_accountPriceListQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        KeyAccountPriceLists(Child(command_, "filter"))
        QueryObjects("accountPriceList", command_, reply_)
    End Sub

    Private Sub Cmd_accountPriceListUpdate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        KeyAccountPriceLists(command_)
        UpdateObjects("accountPriceList", command_)
    End Sub

    Private Sub Cmd_accountPriceListDelete(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        KeyAccountPriceLists(command_)
        DeleteObjects("accountPriceList", command_)
    End Sub

    ''' <summary>
    ''' The price list and the account, given as attributes, become references that a reply fills.
    ''' </summary>
    Private Sub OnStore_accountPriceList(ByVal stored_ As XmlElement)
        For Each noun As String In {"priceList", "account"}
            If Child(stored_, noun) Is Nothing Then AppendElement(stored_, noun).SetAttribute("id", stored_.GetAttribute(noun & "Id"))
        Next
    End Sub

#End Region

#Region "List-of-values choices and page views"

    Private Sub Cmd_customLOVFieldValueQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        NestedQuery("customLOVFieldValue", "customFieldType", "customFieldValue", command_, reply_)
    End Sub

    Private Sub Cmd_customLOVFieldValueReorder(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        NestedReorder("customLOVFieldValue", command_)
    End Sub

    ''' <summary>
    ''' For each &lt;parent_ id/&gt; of the filter, a parent_ element holding, as childName_ and in
    ''' seqNum order, the stored noun_ objects that refer to that parent.
    ''' </summary>
    Friend Sub NestedQuery(ByVal noun_ As String, ByVal parent_ As String, ByVal childName_ As String, ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each named As XmlElement In Children(Child(command_, "filter"), parent_)
            Dim parent As XmlElement = AppendElement(reply_, parent_)
            parent.SetAttribute("id", named.GetAttribute("id"))
            For Each item As XmlElement In Items(noun_).FindAll(Function(v) Refers(v, parent_, named.GetAttribute("id"))).OrderBy(Function(v) CInt(Val(v.GetAttribute("seqNum"))))
                Dim answer As XmlElement = AppendElement(parent, childName_)
                For Each attribute As XmlAttribute In item.Attributes
                    answer.SetAttribute(attribute.Name, attribute.Value)
                Next
                answer.InnerXml = item.InnerXml
            Next
        Next
    End Sub

    ''' <summary>
    ''' The stored noun_ objects named by the grandchildren of the command get seqNum 1..n in the
    ''' order given.
    ''' </summary>
    Friend Sub NestedReorder(ByVal noun_ As String, ByVal command_ As XmlElement)
        Dim seqNum As Integer = 0
        For Each named As XmlElement In command_.SelectNodes("*/*[@id]")
            seqNum += 1
            FindOrFail(noun_, named.GetAttribute("id")).SetAttribute("seqNum", seqNum.ToString())
        Next
    End Sub

    ''' <summary>
    ''' Page views by id, and by the page and view type texts that includedPages and
    ''' includedPageViewTypes list.
    ''' </summary>
    Private Sub Cmd_pageViewQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        Dim filter As XmlElement = Child(command_, "filter")
        For Each view As XmlElement In Items("pageView")
            If Matches("pageView", view, filter) AndAlso Listed(filter, "includedPages", TextOf(view, "page")) AndAlso
               Listed(filter, "includedPageViewTypes", TextOf(view, "pageViewType")) Then
                reply_.AppendChild(Render("pageView", view, reply_.OwnerDocument))
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when filter_ has no list_ element, or one of its children has text_.
    ''' </summary>
    Private Shared Function Listed(ByVal filter_ As XmlElement, ByVal list_ As String, ByVal text_ As String) As Boolean
        Dim list As XmlElement = Child(filter_, list_)
        Return list Is Nothing OrElse Children(list).Exists(Function(e) e.InnerText = text_)
    End Function

#End Region

End Class
