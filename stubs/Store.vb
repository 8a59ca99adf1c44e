' Stand-in of the job-tracking server: a small replacement for the real server, for running the
' library's example and tests on this machine. It is not the real server.
Imports System.Globalization

''' <summary>
''' The generic store: per noun an ordered list of stored elements, with one id counter. The
''' seed file fills it with the reference data that the library only reads.
''' </summary>
Partial Public Class StandIn

    Private ReadOnly m_data As New XmlDocument()
    Private ReadOnly m_store As New Dictionary(Of String, List(Of XmlElement))
    Private m_lastId As Integer

    ''' <summary>
    ''' Each child of the seed's root is stored under its own name.
    ''' </summary>
    Public Sub LoadSeed(ByVal path_ As String)
        Dim seed As New XmlDocument()
        seed.Load(path_)
        For Each element As XmlElement In Children(seed.DocumentElement)
            Items(element.Name).Add(CType(m_data.ImportNode(element, True), XmlElement))
            Dim id As Integer
            If Integer.TryParse(element.GetAttribute("id"), id) Then m_lastId = Math.Max(m_lastId, id)
        Next
    End Sub

    Friend Function Items(ByVal noun_ As String) As List(Of XmlElement)
        If Not m_store.ContainsKey(noun_) Then m_store(noun_) = New List(Of XmlElement)
        Return m_store(noun_)
    End Function

    Friend Function NewId() As String
        m_lastId += 1
        Return m_lastId.ToString()
    End Function

    ''' <summary>
    ''' The stored noun_ with this id, or Nothing.
    ''' </summary>
    Friend Function Find(ByVal noun_ As String, ByVal id_ As String) As XmlElement
        If Not m_store.ContainsKey(noun_) Then Return Nothing
        Return m_store(noun_).Find(Function(e) e.GetAttribute("id") = id_)
    End Function

    Friend Function FindOrFail(ByVal noun_ As String, ByVal id_ As String) As XmlElement
        Dim result As XmlElement = Find(noun_, id_)
        If result Is Nothing Then Throw New StandInException(ErrorCode_Enum.NonExistentObject, "No " & noun_ & " with id " & id_ & ".")
        Return result
    End Function

#Region "Create, update, delete, reorder"

    ''' <summary>
    ''' Stores a copy of body_ under a new id (its requestId left out) and its written custom
    ''' fields in their read form. Without a seqNum it gets one past the highest of the noun's
    ''' objects of the same jobId (so phases count per job). Nothing stays stored when the noun's
    ''' OnStore_ hook fails.
    ''' </summary>
    Friend Function StoreNew(ByVal noun_ As String, ByVal body_ As XmlElement) As XmlElement
        Dim stored As XmlElement = m_data.CreateElement(noun_)
        stored.SetAttribute("id", NewId())
        For Each attribute As XmlAttribute In body_.Attributes
            If attribute.Name <> "requestId" AndAlso attribute.Name <> "id" Then stored.SetAttribute(attribute.Name, attribute.Value)
        Next
        If Not stored.HasAttribute("seqNum") Then stored.SetAttribute("seqNum", (Items(noun_).Where(Function(e) e.GetAttribute("jobId") = stored.GetAttribute("jobId")).Select(Function(e) CInt(Val(e.GetAttribute("seqNum")))).DefaultIfEmpty(0).Max() + 1).ToString())
        For Each node As XmlNode In body_.ChildNodes
            stored.AppendChild(m_data.ImportNode(node, True))
        Next
        ConvertCustomFields(stored)
        Items(noun_).Add(stored)
        Try
            Hook("OnStore_" & noun_, stored)
        Catch
            Items(noun_).Remove(stored)
            Throw
        End Try
        Return stored
    End Function

    ''' <summary>
    ''' The bodies are the command's children named noun_; else its grandchildren of that name,
    ''' each given its parent as a reference and answered inside it; else the command itself,
    ''' less its allowDuplicate flags.
    ''' </summary>
    Private Sub CreateObjects(ByVal noun_ As String, ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        Dim bodies As List(Of XmlElement) = Children(command_, noun_)
        Dim wrapped As Boolean = False
        If bodies.Count = 0 Then
            For Each nested As XmlNode In command_.SelectNodes("*/" & noun_)
                bodies.Add(CType(nested, XmlElement))
            Next
            wrapped = bodies.Count > 0
        End If
        If bodies.Count = 0 Then
            Dim body As XmlElement = CType(command_.CloneNode(True), XmlElement)
            For Each flag As XmlElement In Children(body)
                If flag.Name.StartsWith("allowDuplicate") Then body.RemoveChild(flag)
            Next
            bodies.Add(body)
        End If
        For Each body As XmlElement In bodies
            Dim answerParent As XmlElement = reply_
            If wrapped Then
                Dim wrapper As XmlElement = CType(body.ParentNode, XmlElement)
                Dim reference As XmlElement = CType(body.OwnerDocument.ImportNode(wrapper.CloneNode(False), True), XmlElement)
                body = CType(body.CloneNode(True), XmlElement)
                body.AppendChild(reference)
                answerParent = AppendElement(reply_, wrapper.Name)
                answerParent.SetAttribute("id", wrapper.GetAttribute("id"))
            End If
            Dim stored As XmlElement = StoreNew(noun_, body)
            Dim answer As XmlElement = AppendElement(answerParent, noun_)
            answer.SetAttribute("id", stored.GetAttribute("id"))
            If body.HasAttribute("requestId") Then answer.SetAttribute("requestId", body.GetAttribute("requestId"))
        Next
    End Sub

    Private Sub UpdateObjects(ByVal noun_ As String, ByVal command_ As XmlElement)
        For Each body As XmlElement In Children(command_, noun_)
            Dim stored As XmlElement = FindOrFail(noun_, body.GetAttribute("id"))
            Merge(stored, body)
            Hook("OnStore_" & noun_, stored)
        Next
    End Sub

    ''' <summary>
    ''' Attributes overwrite; an address merges field by field; custom fields merge by id; any
    ''' other child replaces the stored children of its name.
    ''' </summary>
    Friend Sub Merge(ByVal stored_ As XmlElement, ByVal body_ As XmlElement)
        For Each attribute As XmlAttribute In body_.Attributes
            If attribute.Name <> "requestId" AndAlso attribute.Name <> "id" Then stored_.SetAttribute(attribute.Name, attribute.Value)
        Next
        Dim replaced As New HashSet(Of String)
        For Each element As XmlElement In Children(body_)
            Dim storedAddress As XmlElement = Child(stored_, "address")
            If element.Name = "address" AndAlso storedAddress IsNot Nothing Then
                Merge(storedAddress, element)
                Continue For
            End If
            If replaced.Add(element.Name) Then
                For Each old As XmlElement In Children(stored_, element.Name)
                    stored_.RemoveChild(old)
                Next
            End If
            stored_.AppendChild(m_data.ImportNode(element, True))
        Next
        ConvertCustomFields(stored_)
    End Sub

    ''' <summary>
    ''' Turns each written &lt;xCustomFields&gt;&lt;xCustomField id&gt;&lt;value/&gt; into a read-form
    ''' &lt;customField id dataType&gt;&lt;name/&gt;&lt;value/&gt;, replacing a stored one of the same id.
    ''' The name and data type come from the stored xCustomFieldType; a list value given by id
    ''' alone gets the text of that customLOVFieldValue.
    ''' </summary>
    Private Sub ConvertCustomFields(ByVal stored_ As XmlElement)
        For Each written As XmlElement In Children(stored_)
            If Not written.Name.EndsWith("CustomFields") Then Continue For
            Dim prefix As String = written.Name.Substring(0, written.Name.Length - "CustomFields".Length)
            For Each field As XmlElement In Children(written, prefix & "CustomField")
                Dim typeId As String = field.GetAttribute("id")
                Dim old As XmlElement = Child(stored_, "customField[@id='" & typeId & "']")
                If old IsNot Nothing Then stored_.RemoveChild(old)
                Dim readForm As XmlElement = AppendElement(stored_, "customField")
                readForm.SetAttribute("id", typeId)
                Dim fieldType As XmlElement = Find(prefix & "CustomFieldType", typeId)
                If fieldType IsNot Nothing Then
                    readForm.SetAttribute("dataType", fieldType.GetAttribute("dataType"))
                    AppendText(readForm, "name", TextOf(fieldType, "name"))
                End If
                For Each value As XmlElement In Children(field, "value")
                    Dim copied As XmlNode = readForm.AppendChild(value.CloneNode(True))
                    If value.HasAttribute("id") AndAlso value.InnerText.Length = 0 Then copied.InnerText = TextOf(Find("customLOVFieldValue", value.GetAttribute("id")), "value")
                Next
            Next
            stored_.RemoveChild(written)
        Next
    End Sub

    Private Sub DeleteObjects(ByVal noun_ As String, ByVal command_ As XmlElement)
        For Each body As XmlElement In Children(command_, noun_)
            Dim stored As XmlElement = FindOrFail(noun_, body.GetAttribute("id"))
            Items(noun_).Remove(stored)
            Hook("OnDelete_" & noun_, stored)
        Next
    End Sub

    ''' <summary>
    ''' The listed objects get seqNum 1..n in the order given, and the list is kept in seqNum
    ''' order.
    ''' </summary>
    Private Sub ReorderObjects(ByVal noun_ As String, ByVal command_ As XmlElement)
        Dim seqNum As Integer = 0
        For Each body As XmlElement In Children(command_, noun_)
            seqNum += 1
            FindOrFail(noun_, body.GetAttribute("id")).SetAttribute("seqNum", seqNum.ToString())
        Next
        Dim ordered As List(Of XmlElement) = Items(noun_).OrderBy(Function(e) CInt(Val(e.GetAttribute("seqNum")))).ToList()
        Items(noun_).Clear()
        Items(noun_).AddRange(ordered)
    End Sub

#End Region

#Region "Query"

    ''' <summary>
    ''' Answers the stored objects that pass the filter, paged by pagingSpec, with totalRecords.
    ''' </summary>
    Private Sub QueryObjects(ByVal noun_ As String, ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        Dim found As List(Of XmlElement) = Items(noun_).FindAll(Function(item) Matches(noun_, item, Child(command_, "filter")))
        For Each item As XmlElement In Page(found, command_, reply_)
            reply_.AppendChild(Render(noun_, item, reply_.OwnerDocument))
        Next
    End Sub

    Friend Shared Function Page(ByVal found_ As List(Of XmlElement), ByVal command_ As XmlElement, ByVal reply_ As XmlElement) As List(Of XmlElement)
        reply_.SetAttribute("totalRecords", found_.Count.ToString())
        Dim paging As XmlElement = Child(command_, "pagingSpec")
        If paging Is Nothing Then Return found_
        Dim first As Integer = CInt(Val(paging.GetAttribute("firstRecord")))
        Dim size As Integer = CInt(Val(paging.GetAttribute("pageSize")))
        Return found_.Skip(first).Take(If(size > 0, size, found_.Count)).ToList()
    End Function

    ''' <summary>
    ''' A copy of the stored object for a reply, each reference in it (a descendant with an id
    ''' naming a stored object) filled in one level with what the referred object holds, then
    ''' given to the noun's Render_ hook.
    ''' </summary>
    Friend Function Render(ByVal noun_ As String, ByVal item_ As XmlElement, ByVal doc_ As XmlDocument) As XmlElement
        Dim copy As XmlElement = CType(doc_.ImportNode(item_, True), XmlElement)
        For Each reference As XmlNode In copy.SelectNodes(".//*[@id]").Cast(Of XmlNode)().ToList()
            FillReference(CType(reference, XmlElement), reference.Name)
        Next
        Hook("Render_" & noun_, copy)
        Return copy
    End Function

    ''' <summary>
    ''' Adds to reference_ the attributes and children of the stored noun_ of its id that it lacks.
    ''' </summary>
    Friend Sub FillReference(ByVal reference_ As XmlElement, ByVal noun_ As String)
        Dim referred As XmlElement = Find(noun_, reference_.GetAttribute("id"))
        If referred Is Nothing Then Return
        For Each attribute As XmlAttribute In referred.Attributes
            If Not reference_.HasAttribute(attribute.Name) Then reference_.SetAttribute(attribute.Name, attribute.Value)
        Next
        For Each element As XmlElement In Children(referred).FindAll(Function(e) Child(reference_, e.Name) Is Nothing)
            reference_.AppendChild(reference_.OwnerDocument.ImportNode(element, True))
        Next
    End Sub

    ''' <summary>
    ''' Filter children of different names must all pass; of the same name, one of them, except
    ''' custom-field filters, which must each pass. An empty or missing filter passes everything;
    ''' filter elements of no known form are ignored.
    ''' </summary>
    Friend Function Matches(ByVal noun_ As String, ByVal item_ As XmlElement, ByVal filter_ As XmlElement) As Boolean
        For Each group As IGrouping(Of String, XmlElement) In Children(filter_).GroupBy(Function(f) If(f.Name.EndsWith("CustomFieldFilter"), f.OuterXml, f.Name))
            If Not group.Any(Function(f) FilterPasses(noun_, item_, f)) Then Return False
        Next
        Return True
    End Function

    Private Function FilterPasses(ByVal noun_ As String, ByVal item_ As XmlElement, ByVal filter_ As XmlElement) As Boolean
        Dim name As String = filter_.Name
        If name = noun_ AndAlso filter_.HasAttribute("id") Then Return item_.GetAttribute("id") = filter_.GetAttribute("id")
        If name.EndsWith("CustomFieldFilter") Then Return CustomFieldPasses(item_, filter_)
        If Child(filter_, "atLeast|atMost") IsNot Nothing Then Return DatePasses(TextOf(item_, name), filter_)
        If Child(filter_, "searchText|empty") IsNot Nothing Then Return TextPasses(TextOf(item_, name), filter_)
        If Child(filter_, "fieldValues") IsNot Nothing Then Return ListPasses(item_.SelectSingleNode(name & "/@id"), filter_)
        If Child(filter_, "fieldValue") IsNot Nothing Then
            Dim status As Object = TextOf(item_, "status")
            HookResult("StatusOf_" & noun_, status, item_)
            Dim found As Boolean = Children(filter_, "fieldValue").Exists(Function(v) v.InnerText = CStr(status))
            Return found Xor filter_.GetAttribute("invert") = "1"
        End If
        If filter_.HasAttribute("id") Then Return Refers(item_, name, filter_.GetAttribute("id"))
        Dim references As List(Of XmlElement) = Children(filter_)
        If references.Count > 0 AndAlso references.TrueForAll(Function(r) r.HasAttribute("id")) Then
            Return references.Exists(Function(r) Refers(item_, r.Name, r.GetAttribute("id")) OrElse Child(item_, name & "/" & r.Name & "[@id='" & r.GetAttribute("id") & "']") IsNot Nothing)
        End If
        Return True
    End Function

    ''' <summary>
    ''' True when item_ holds a child name_ with this id, an attribute name_Id of this value, or
    ''' such a child in a container named name_ plus "s".
    ''' </summary>
    Friend Shared Function Refers(ByVal item_ As XmlElement, ByVal name_ As String, ByVal id_ As String) As Boolean
        If id_.Length > 0 AndAlso item_.GetAttribute(name_ & "Id") = id_ Then Return True
        Return item_.SelectSingleNode(name_ & "[@id='" & id_ & "']|" & name_ & "s/" & name_ & "[@id='" & id_ & "']") IsNot Nothing
    End Function

    ''' <summary>
    ''' &lt;empty/&gt;, or &lt;searchText&gt;: exact with exact or exactMatch, else contained; both
    ''' ignore case.
    ''' </summary>
    Friend Shared Function TextPasses(ByVal text_ As String, ByVal filter_ As XmlElement) As Boolean
        If Child(filter_, "empty") IsNot Nothing Then Return text_.Length = 0
        Dim search As XmlElement = Child(filter_, "searchText")
        If search.GetAttribute("exact") = "1" OrElse search.GetAttribute("exactMatch") = "1" Then
            Return String.Equals(text_, search.InnerText, StringComparison.OrdinalIgnoreCase)
        End If
        Return text_.IndexOf(search.InnerText, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' &lt;empty/&gt;, or bounds &lt;atLeast&gt; and &lt;atMost&gt;, each a date, daysAgo or
    ''' daysFromToday.
    ''' </summary>
    Friend Shared Function DatePasses(ByVal text_ As String, ByVal filter_ As XmlElement) As Boolean
        If Child(filter_, "empty") IsNot Nothing Then Return text_.Length = 0
        If text_.Length = 0 Then Return False
        Dim value As Date = Date.Parse(text_, CultureInfo.InvariantCulture).Date
        For Each bound As XmlElement In Children(filter_)
            Dim limit As Date
            If Child(bound, "date") IsNot Nothing Then
                limit = Date.Parse(TextOf(bound, "date"), CultureInfo.InvariantCulture)
            ElseIf Child(bound, "daysAgo") IsNot Nothing Then
                limit = Date.Today.AddDays(-CInt(TextOf(bound, "daysAgo")))
            ElseIf Child(bound, "daysFromToday") IsNot Nothing Then
                limit = Date.Today.AddDays(CInt(TextOf(bound, "daysFromToday")))
            Else
                Continue For
            End If
            If bound.Name = "atLeast" AndAlso value < limit Then Return False
            If bound.Name = "atMost" AndAlso value > limit Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' &lt;fieldValues [includeNone]&gt;&lt;fieldValue id/&gt;*, turned round by invert="1".
    ''' </summary>
    Friend Shared Function ListPasses(ByVal id_ As XmlNode, ByVal filter_ As XmlElement) As Boolean
        Dim values As XmlElement = Child(filter_, "fieldValues")
        Dim found As Boolean
        If id_ Is Nothing OrElse id_.Value.Length = 0 Then
            found = values.GetAttribute("includeNone") = "1"
        Else
            found = Children(values, "fieldValue").Exists(Function(v) v.GetAttribute("id") = id_.Value)
        End If
        Return found Xor filter_.GetAttribute("invert") = "1"
    End Function

    ''' <summary>
    ''' &lt;xCustomFieldFilter&gt;&lt;xCustomField id/&gt; and a text, number, date or list-of-values
    ''' filter on the object's customField of that id.
    ''' </summary>
    Private Function CustomFieldPasses(ByVal item_ As XmlElement, ByVal filter_ As XmlElement) As Boolean
        Dim typeId As String = Child(filter_, "*[@id]").GetAttribute("id")
        Dim field As XmlElement = Child(item_, "customField[@id='" & typeId & "']")
        Dim value As String = TextOf(field, "value")
        Dim kind As XmlElement = Child(filter_, "textFilter|numberFilter|dateFilter|listOfValuesFilter")
        Select Case kind.Name
            Case "textFilter" : Return TextPasses(value, kind)
            Case "dateFilter" : Return DatePasses(value, kind)
            Case "listOfValuesFilter" : Return ListPasses(If(field Is Nothing, Nothing, field.SelectSingleNode("value/@id")), kind)
        End Select
        If Child(kind, "empty") IsNot Nothing Then Return value.Length = 0
        Dim number As Decimal
        If Not Decimal.TryParse(value, NumberStyles.Number, CultureInfo.CurrentCulture, number) Then Return False
        If Child(kind, "minValue") IsNot Nothing AndAlso number < CDec(TextOf(kind, "minValue")) Then Return False
        If Child(kind, "maxValue") IsNot Nothing AndAlso number > CDec(TextOf(kind, "maxValue")) Then Return False
        Return True
    End Function

#End Region

End Class
