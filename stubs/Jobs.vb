' Stand-in of the job-tracking server: a small replacement for the real server, for running the
' library's example and tests on this machine. It is not the real server.

''' <summary>
''' Jobs and what hangs on them: phases, activities and their series, forms and the form
''' templates they are made from, and the materials of activities. Everything else about these
''' nouns is the generic store's.
''' </summary>
Partial Public Class StandIn

#Region "Jobs"

    ''' <summary>
    ''' Without allowDuplicateJob, a second job of the same name in one account is refused.
    ''' </summary>
    Private Sub Cmd_jobCreate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        Dim accountId As String = TextOf(command_, "account/@id")
        Dim name As String = TextOf(command_, "name")
        If Child(command_, "allowDuplicateJob") Is Nothing AndAlso Items("job").Exists(Function(j) Refers(j, "account", accountId) AndAlso TextOf(j, "name") = name) Then
            Throw New StandInException(ErrorCode_Enum.GeneralException, "The account already has a job named " & name & ".")
        End If
        CreateObjects("job", command_, reply_)
    End Sub

    ''' <summary>
    ''' Moves each job to the process it names, which must exist.
    ''' </summary>
    Private Sub Cmd_jobConvert(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each body As XmlElement In Children(command_, "job")
            FindOrFail("process", TextOf(body, "process/@id"))
        Next
        UpdateObjects("job", command_)
    End Sub

    ''' <summary>
    ''' A job gets today as its creation date when it brings none. Its salesperson is kept as a
    ''' reference: by id, else by the name written as its text, else dropped.
    ''' </summary>
    Private Sub OnStore_job(ByVal stored_ As XmlElement)
        If Child(stored_, "creationDate") Is Nothing Then AppendText(stored_, "creationDate", Date.Today.ToString("yyyy-MM-dd"))
        Dim salesperson As XmlElement = Child(stored_, "salesperson")
        If salesperson Is Nothing Then Return
        If Not salesperson.HasAttribute("id") Then
            Dim named As XmlElement = Items("salesperson").Find(Function(s) salesperson.InnerText.Length > 0 AndAlso TextOf(s, "name") = salesperson.InnerText)
            If named Is Nothing Then
                stored_.RemoveChild(salesperson)
                Return
            End If
            salesperson.SetAttribute("id", named.GetAttribute("id"))
        End If
        salesperson.InnerText = ""
    End Sub

    ''' <summary>
    ''' Contacts are account contacts, flat; the job's phases are listed in their order.
    ''' </summary>
    Private Sub Render_job(ByVal copy_ As XmlElement)
        For Each contact As XmlElement In Children(Child(copy_, "jobContacts"), "jobContact")
            FillReference(contact, "accountContact")
        Next
        Dim phases As XmlElement = AppendElement(copy_, "jobPhases")
        For Each phase As XmlElement In Items("jobPhase").FindAll(Function(p) p.GetAttribute("jobId") = copy_.GetAttribute("id")).OrderBy(Function(p) CInt(Val(p.GetAttribute("seqNum"))))
            phases.AppendChild(Render("jobPhase", phase, copy_.OwnerDocument))
        Next
    End Sub

#End Region

#Region "Activities and series"

    ''' <summary>
    ''' The written jobActivitySeries (existing, new, extension or none) is kept as the attributes
    ''' jobActivitySeriesId and seriesSeqNum, so a later update still knows the series. A new
    ''' series takes its length from dayCount, its job and activity type from the activity, and
    ''' works Monday to Friday (workDays 31).
    ''' </summary>
    Private Sub OnStore_jobActivity(ByVal stored_ As XmlElement)
        Dim written As XmlElement = Child(stored_, "jobActivitySeries")
        If written Is Nothing Then Return
        stored_.RemoveChild(written)
        Dim change As XmlElement = Child(written, "*")
        Dim series As XmlElement
        Select Case change.Name
            Case "existing"
                series = FindOrFail("jobActivitySeries", change.GetAttribute("id"))
            Case "new"
                Dim body As XmlElement = m_data.CreateElement("jobActivitySeries")
                body.SetAttribute("length", change.GetAttribute("dayCount"))
                body.SetAttribute("workDays", "31")
                AppendText(body, "name", TextOf(change, "name"))
                body.AppendChild(Child(stored_, "job").CloneNode(False))
                body.AppendChild(Child(stored_, "activityType").CloneNode(False))
                series = StoreNew("jobActivitySeries", body)
            Case "extension"
                series = FindOrFail("jobActivitySeries", stored_.GetAttribute("jobActivitySeriesId"))
                series.SetAttribute("length", (CInt(series.GetAttribute("length")) + CInt(change.GetAttribute("additionalDayCount"))).ToString())
                Return
            Case Else
                stored_.RemoveAttribute("jobActivitySeriesId")
                stored_.RemoveAttribute("seriesSeqNum")
                Return
        End Select
        Dim members As Integer = SeriesMembers(series.GetAttribute("id")).Count
        If stored_.GetAttribute("jobActivitySeriesId") <> series.GetAttribute("id") Then members += 1
        stored_.SetAttribute("jobActivitySeriesId", series.GetAttribute("id"))
        stored_.SetAttribute("seriesSeqNum", members.ToString())
    End Sub

    Private Function SeriesMembers(ByVal seriesId_ As String) As List(Of XmlElement)
        Return Items("jobActivity").FindAll(Function(a) a.GetAttribute("jobActivitySeriesId") = seriesId_)
    End Function

    ''' <summary>
    ''' status is a jobActivityStatus; series membership is answered as a jobActivitySeries
    ''' with the activity's place in it.
    ''' </summary>
    Private Sub Render_jobActivity(ByVal copy_ As XmlElement)
        FillReference(Child(copy_, "status"), "jobActivityStatus")
        If Not copy_.HasAttribute("jobActivitySeriesId") Then Return
        Dim member As XmlElement = AppendElement(copy_, "jobActivitySeries")
        member.SetAttribute("id", copy_.GetAttribute("jobActivitySeriesId"))
        member.SetAttribute("seqNum", copy_.GetAttribute("seriesSeqNum"))
        FillReference(member, "jobActivitySeries")
    End Sub

    ''' <summary>
    ''' orderedJobActivities numbers the listed activities 1..n in the series.
    ''' </summary>
    Private Sub OnStore_jobActivitySeries(ByVal stored_ As XmlElement)
        Dim ordered As XmlElement = Child(stored_, "orderedJobActivities")
        If ordered Is Nothing Then Return
        stored_.RemoveChild(ordered)
        Dim seqNum As Integer = 0
        For Each listed As XmlElement In Children(ordered, "jobActivity")
            seqNum += 1
            FindOrFail("jobActivity", listed.GetAttribute("id")).SetAttribute("seriesSeqNum", seqNum.ToString())
        Next
    End Sub

    ''' <summary>
    ''' The activities of a deleted series stay, out of any series.
    ''' </summary>
    Private Sub OnDelete_jobActivitySeries(ByVal stored_ As XmlElement)
        For Each activity As XmlElement In SeriesMembers(stored_.GetAttribute("id"))
            activity.RemoveAttribute("jobActivitySeriesId")
            activity.RemoveAttribute("seriesSeqNum")
        Next
    End Sub

#End Region

#Region "Forms and form templates"

    ''' <summary>
    ''' Written formFieldValues/formFieldValue are kept as jobField children, merged by id. A list
    ''' value given by id alone gets the text of that value of the template field.
    ''' </summary>
    Private Sub OnStore_jobForm(ByVal stored_ As XmlElement)
        For Each written As XmlElement In Children(stored_, "formFieldValues")
            For Each value As XmlElement In Children(written, "formFieldValue")
                Dim old As XmlElement = Child(stored_, "jobField[@id='" & value.GetAttribute("id") & "']")
                If old IsNot Nothing Then stored_.RemoveChild(old)
                Dim field As XmlElement = CType(stored_.AppendChild(Renamed(value, "jobField")), XmlElement)
                Dim listValue As XmlElement = Child(field, "value[@id]")
                If listValue IsNot Nothing AndAlso listValue.InnerText.Length = 0 Then
                    listValue.InnerText = TextOf(Find("formTemplateLOVFieldValue", listValue.GetAttribute("id")), "value")
                End If
            Next
            stored_.RemoveChild(written)
        Next
    End Sub

    ''' <summary>
    ''' formFields holds every field of the form's template, with its name, data type and the
    ''' stored value if any.
    ''' </summary>
    Private Sub Render_jobForm(ByVal copy_ As XmlElement)
        Dim fields As XmlElement = AppendElement(copy_, "formFields")
        Dim template As XmlElement = Find("formTemplate", TextOf(copy_, "formTemplate/@id"))
        For Each templateField As XmlElement In Children(Child(template, "formTemplateFields"), "formTemplateField")
            Dim field As XmlElement = AppendElement(fields, "formField")
            field.SetAttribute("id", templateField.GetAttribute("id"))
            field.SetAttribute("dataType", templateField.GetAttribute("dataType"))
            AppendText(field, "name", TextOf(templateField, "name"))
            Dim value As XmlElement = Child(copy_, "jobField[@id='" & field.GetAttribute("id") & "']/value")
            If value IsNot Nothing Then field.AppendChild(value)
        Next
        For Each stored As XmlElement In Children(copy_, "jobField")
            copy_.RemoveChild(stored)
        Next
    End Sub

    ''' <summary>
    ''' Forms asked for by job come inside job/jobForms; with excludeEmptyFields, fields without
    ''' a value are left out.
    ''' </summary>
    Private Sub Cmd_jobFormQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        Dim filter As XmlElement = Child(command_, "filter")
        Dim parent As XmlElement = reply_
        Dim job As XmlElement = Child(filter, "job")
        If job IsNot Nothing Then
            parent = AppendElement(reply_, "job")
            parent.SetAttribute("id", job.GetAttribute("id"))
            parent = AppendElement(parent, "jobForms")
        End If
        For Each form As XmlElement In Items("jobForm").FindAll(Function(f) Matches("jobForm", f, filter))
            Dim copy As XmlElement = CType(parent.AppendChild(Render("jobForm", form, reply_.OwnerDocument)), XmlElement)
            If Child(filter, "excludeEmptyFields") Is Nothing Then Continue For
            For Each empty As XmlElement In copy.SelectNodes("formFields/formField[not(value) or value='']").Cast(Of XmlElement)().ToList()
                empty.ParentNode.RemoveChild(empty)
            Next
        Next
    End Sub

    Private Sub Cmd_jobFormTemplateQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        QueryObjects("formTemplate", command_, reply_)
    End Sub

    Private Sub Cmd_formTemplateLOVFieldValueQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        NestedQuery("formTemplateLOVFieldValue", "formTemplateFieldType", "formTemplateFieldValue", command_, reply_)
    End Sub

    Private Sub Cmd_formTemplateLOVFieldValueReorder(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        NestedReorder("formTemplateLOVFieldValue", command_)
    End Sub

    ''' <summary>
    ''' A copy of element_ under another name, with its attributes and children.
    ''' </summary>
    Private Shared Function Renamed(ByVal element_ As XmlElement, ByVal name_ As String) As XmlElement
        Dim result As XmlElement = element_.OwnerDocument.CreateElement(name_)
        For Each attribute As XmlAttribute In element_.Attributes
            result.SetAttribute(attribute.Name, attribute.Value)
        Next
        For Each node As XmlNode In element_.ChildNodes
            result.AppendChild(node.CloneNode(True))
        Next
        Return result
    End Function

#End Region

#Region "Materials"

    ''' <summary>
    ''' A material is known by its activity and variant. It is stored in its read form: the
    ''' activity with its type as jobActivityType, the job, and the variant allocation with the
    ''' quantity not on serial numbers.
    ''' </summary>
    Private Function FindMaterial(ByVal activityId_ As String, ByVal variantId_ As String) As XmlElement
        Return Items("jobActivityMaterial").Find(Function(m) Refers(m, "jobActivity", activityId_) AndAlso TextOf(m, "purchaseProductVariantAllocation/purchaseProductVariant/@id") = variantId_)
    End Function

    ''' <summary>
    ''' The activity's material of the variant, made with quantity 0 when there is none yet.
    ''' </summary>
    Private Function MaterialOf(ByVal activityId_ As String, ByVal variantId_ As String) As XmlElement
        Dim material As XmlElement = FindMaterial(activityId_, variantId_)
        If material IsNot Nothing Then Return material
        Dim activity As XmlElement = FindOrFail("jobActivity", activityId_)
        Dim body As XmlElement = m_data.CreateElement("jobActivityMaterial")
        Dim activityReference As XmlElement = AppendElement(body, "jobActivity")
        activityReference.SetAttribute("id", activityId_)
        AppendElement(activityReference, "jobActivityType").SetAttribute("id", TextOf(activity, "activityType/@id"))
        AppendElement(body, "job").SetAttribute("id", TextOf(activity, "job/@id"))
        Dim allocation As XmlElement = AppendElement(body, "purchaseProductVariantAllocation")
        AppendElement(allocation, "purchaseProductVariant").SetAttribute("id", variantId_)
        AppendText(allocation, "quantity", "0")
        Return StoreNew("jobActivityMaterial", body)
    End Function

    ''' <summary>
    ''' Gives the activity's material of the variant that allocation_ names the quantity in
    ''' allocation_.
    ''' </summary>
    Private Sub AllocateVariant(ByVal activityId_ As String, ByVal allocation_ As XmlElement)
        Dim material As XmlElement = MaterialOf(activityId_, ResolveVariant(allocation_).GetAttribute("id"))
        Child(material, "purchaseProductVariantAllocation/quantity").InnerText = TextOf(allocation_, "quantity")
    End Sub

    ''' <summary>
    ''' The stored serial number that a written allocation names, by id or by name.
    ''' </summary>
    Private Function AllocatedSerialNumber(ByVal allocation_ As XmlElement) As XmlElement
        Dim written As XmlElement = Child(allocation_, "serialNumber")
        If written.HasAttribute("id") Then Return FindOrFail("serialNumber", written.GetAttribute("id"))
        Dim named As XmlElement = Items("serialNumber").Find(Function(s) TextOf(s, "name") = TextOf(written, "name"))
        If named Is Nothing Then Throw New StandInException(ErrorCode_Enum.NonExistentObject, "No serial number named " & TextOf(written, "name") & ".")
        Return named
    End Function

    ''' <summary>
    ''' The allocation of serialNumber_ in material_, or Nothing.
    ''' </summary>
    Private Shared Function SerialNumberAllocationOf(ByVal material_ As XmlElement, ByVal serialNumber_ As XmlElement) As XmlElement
        Return Child(material_, "serialNumberAllocation[serialNumber/@id='" & serialNumber_.GetAttribute("id") & "']")
    End Function

    ''' <summary>
    ''' Gives the serial number that allocation_ names the quantity in allocation_, in the
    ''' activity's material of the serial number's variant.
    ''' </summary>
    Private Sub AllocateSerialNumber(ByVal activityId_ As String, ByVal allocation_ As XmlElement)
        Dim serialNumber As XmlElement = AllocatedSerialNumber(allocation_)
        Dim material As XmlElement = MaterialOf(activityId_, TextOf(serialNumber, "purchaseProductVariant/@id"))
        Dim allocation As XmlElement = SerialNumberAllocationOf(material, serialNumber)
        If allocation Is Nothing Then
            allocation = AppendElement(material, "serialNumberAllocation")
            AppendElement(allocation, "serialNumber").SetAttribute("id", serialNumber.GetAttribute("id"))
            AppendElement(allocation, "quantity")
        End If
        Child(allocation, "quantity").InnerText = TextOf(allocation_, "quantity")
    End Sub

    Private Sub Cmd_jobActivityMaterialUpdate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each written As XmlElement In Children(command_, "jobActivityMaterial")
            AllocateVariant(TextOf(written, "jobActivity/@id"), Child(written, "purchaseProductVariantAllocation"))
            For Each allocation As XmlElement In Children(written, "serialNumberAllocation")
                AllocateSerialNumber(TextOf(written, "jobActivity/@id"), allocation)
            Next
        Next
    End Sub

    Private Sub Cmd_serialNumberAllocationUpdate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each written As XmlElement In Children(command_, "serialNumberAllocation")
            AllocateSerialNumber(TextOf(written, "jobActivity/@id"), written)
        Next
    End Sub

    Private Sub Cmd_serialNumberAllocationDelete(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each written As XmlElement In Children(command_, "serialNumberAllocation")
            Dim serialNumber As XmlElement = AllocatedSerialNumber(written)
            Dim material As XmlElement = FindMaterial(TextOf(written, "jobActivity/@id"), TextOf(serialNumber, "purchaseProductVariant/@id"))
            Dim allocation As XmlElement = SerialNumberAllocationOf(material, serialNumber)
            If allocation Is Nothing Then Throw New StandInException(ErrorCode_Enum.NonExistentObject, "The activity has no allocation of serial number " & serialNumber.GetAttribute("id") & ".")
            material.RemoveChild(allocation)
        Next
    End Sub

    Private Sub Cmd_purchaseProductVariantAllocationUpdate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each written As XmlElement In Children(command_, "purchaseProductVariantAllocation")
            AllocateVariant(TextOf(written, "jobActivity/@id"), written)
        Next
    End Sub

    Private Sub Cmd_jobActivityMaterialDelete(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each written As XmlElement In Children(command_, "jobActivityMaterial")
            Dim material As XmlElement = FindMaterial(TextOf(written, "jobActivity/@id"), TextOf(written, "purchaseProductVariant/@id"))
            If material Is Nothing Then Throw New StandInException(ErrorCode_Enum.NonExistentObject, "The activity has no material of this variant.")
            Items("jobActivityMaterial").Remove(material)
        Next
    End Sub

    Private Sub Render_jobActivityMaterial(ByVal copy_ As XmlElement)
        FillReference(Child(copy_, "jobActivity/jobActivityType"), "activityType")
    End Sub

    ''' <summary>
    ''' An activity's materials go with it.
    ''' </summary>
    Private Sub OnDelete_jobActivity(ByVal stored_ As XmlElement)
        Items("jobActivityMaterial").RemoveAll(Function(m) Refers(m, "jobActivity", stored_.GetAttribute("id")))
    End Sub

    Private Sub OnDelete_jobPhase(ByVal stored_ As XmlElement)
        DropReferences(stored_)
    End Sub

    Private Sub OnDelete_assignee(ByVal stored_ As XmlElement)
        DropReferences(stored_)
    End Sub

    ''' <summary>
    ''' The activities, forms and files that name the deleted object no longer do.
    ''' </summary>
    Private Sub DropReferences(ByVal stored_ As XmlElement)
        For Each holder As XmlElement In Items("jobActivity").Concat(Items("jobForm")).Concat(Items("file"))
            For Each reference As XmlNode In holder.SelectNodes("*/" & stored_.Name & "[@id='" & stored_.GetAttribute("id") & "']")
                reference.ParentNode.RemoveChild(reference)
            Next
        Next
    End Sub

#End Region

End Class
