''' <summary>
''' Job forms with their field values, and the form templates they are made from.
''' </summary>
Public Class JobFormTests

    ''' <summary>
    ''' Template 30 and its fields 31 and 32 are seed data that every test in this class reads. The
    ''' assertions expect the template to be named "Site survey", with "Cabinet color" as a text
    ''' field and "Sink type" as a select-from-list field.
    ''' </summary>
    Private Const SurveyTemplateId As Integer = 30
    Private Const CabinetColorFieldId As Integer = 31
    Private Const SinkTypeFieldId As Integer = 32

    <Fact>
    Public Sub FormsRoundTripWithFieldValuesAndPhases()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' NewJob creates a fresh account and job, so the forms listed for this job below are only
        ' the two that this test creates.
        Dim jobId As Integer = NewJob(connection)
        Dim phase As New JobPhase(jobId, "Measure")
        connection.CreateJobPhase(phase)

        Dim filled As New JobForm(jobId, SurveyTemplateId)
        filled.JobFormName = "Kitchen survey"
        filled.FieldValues.SetFieldValue(CabinetColorFieldId, "Blue")
        ' SetFieldValueId picks a list value by its id instead of by its text. The read-back
        ' expects value 33 to resolve to the text "Undermount".
        filled.FieldValues.SetFieldValueId(SinkTypeFieldId, 33)
        ' The phase is referenced by its id alone. Reading the form back is expected to fill in
        ' the phase name "Measure".
        filled.JobPhases.Add(New JobPhase(phase.JobPhaseId))
        Dim filledId As Integer = connection.CreateJobForm(filled)
        ' No field values are set on the second form, so it shows how each field inclusion option
        ' treats fields that were never filled in.
        Dim blank As New JobForm(jobId, SurveyTemplateId)
        blank.JobFormName = "Bath survey"
        Dim blankId As Integer = connection.CreateJobForm(blank)

        ' Here GetFieldValue looks the field up by name. After the update it is looked up by field
        ' id instead.
        Dim read As JobForm = connection.GetJobForm(filledId, True, Connection.GetJobForm_FieldInclusionType_Enum.AllFields)
        Assert.Equal("Kitchen survey", read.JobFormName)
        Assert.Equal(jobId, read.JobId)
        Assert.Equal(SurveyTemplateId, read.FormTemplateId)
        Assert.Equal("Site survey", read.FormTemplateName)
        Assert.Equal("Blue", read.FieldValues.GetFieldValue("Cabinet color"))
        Dim sink As JobFormFieldValue = read.FieldValues.Item(SinkTypeFieldId)
        Assert.Equal(33, sink.FieldValueId)
        Assert.Equal("Undermount", sink.FieldValue)
        Assert.Equal(FormTemplateField.FormFieldDataType_Enum.SelectFromList, sink.FormFieldDataType)
        Assert.Equal("Measure", Assert.Single(read.JobPhases).JobPhaseName)

        ' With ExcludeEmptyFields the filled form returns its two set fields and the blank form
        ' returns none. The forms come back in creation order.
        Dim forms As List(Of JobForm) = connection.GetJobForms(jobId, False, Connection.GetJobForm_FieldInclusionType_Enum.ExcludeEmptyFields)
        Assert.Equal({filledId, blankId}, forms.Select(Function(f) f.JobFormId))
        Assert.Equal(2, forms(0).FieldValues.Count())
        Assert.Equal(0, forms(1).FieldValues.Count())
        ' AllFields lists every template field even when nothing was set, so the blank form
        ' reports 2 fields instead of 0.
        Assert.Equal(2, connection.GetJobForm(blankId, False, Connection.GetJobForm_FieldInclusionType_Enum.AllFields).FieldValues.Count())
        ' Without an inclusion argument no field values come back at all, not even the filled
        ' form's, so the sum over both forms is 0.
        Assert.Equal(0, connection.GetJobForms(jobId, False).Sum(Function(f) f.FieldValues.Count()))

        read.JobFormName = "Kitchen survey, revised"
        ' Only the colour changes. The sink field is left alone and is expected to keep
        ' "Undermount" after the update.
        read.FieldValues.SetFieldValue(CabinetColorFieldId, "Green")
        connection.UpdateJobForm(read)
        Dim updated As JobForm = connection.GetJobForm(filledId, False, Connection.GetJobForm_FieldInclusionType_Enum.AllFields)
        Assert.Equal("Kitchen survey, revised", updated.JobFormName)
        Assert.Equal("Green", updated.FieldValues.GetFieldValue(CabinetColorFieldId))
        Assert.Equal("Undermount", updated.FieldValues.GetFieldValue(SinkTypeFieldId))

        connection.DeleteJobForm(blankId)
        ' A deleted form reads back as Nothing rather than throwing. Deleting it again, or
        ' updating it through the object it was created from, fails with NonExistentObject.
        Assert.Null(connection.GetJobForm(blankId, False))
        Assert.Equal({filledId}, connection.GetJobForms(jobId, False).Select(Function(f) f.JobFormId))
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.DeleteJobForm(blankId)).APIErrorCode)
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.UpdateJobForm(blank)).APIErrorCode)
        ' Assert.Throws(Of Exception) demands exactly System.Exception. So a connection built from
        ' the URL alone, without calling Connect, must fail with that base type and not a
        ' subclass.
        Assert.Throws(Of Exception)(Function() New Connection(StandInProcess.Shared.Url).GetJobForms(jobId, False))
    End Sub

    <Fact>
    Public Sub TemplatesByIdAndProcessWithTheirFieldsAndListValues()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' Passing True loads the template's fields. With False, FormFields stays Nothing.
        Dim template As FormTemplate = connection.GetFormTemplate(SurveyTemplateId, True)
        Assert.Equal("Site survey", template.FormTemplateName)
        ' Processes holds the ids of the processes the template belongs to, and GetFormTemplates
        ' filters on it. Process 1 includes template 30; process 2 leaves it out.
        Assert.Equal({1}, template.Processes)
        Assert.Equal({"Cabinet color", "Sink type"}, template.FormFields.Select(Function(f) f.FormTemplateFieldName))
        Assert.Equal(FormTemplateField.FormFieldDataType_Enum.Text, template.FormFields(0).FormFieldDataType)
        Assert.True(template.FormFields(1).IsCustomSort)
        Assert.Null(connection.GetFormTemplate(SurveyTemplateId, False).FormFields)
        Assert.Null(connection.GetFormTemplate(999999, True))
        Assert.Contains(SurveyTemplateId, connection.GetFormTemplates(False).Select(Function(t) t.FormTemplateId))
        Assert.Contains(SurveyTemplateId, connection.GetFormTemplates(False, 1).Select(Function(t) t.FormTemplateId))
        Assert.DoesNotContain(SurveyTemplateId, connection.GetFormTemplates(False, 2).Select(Function(t) t.FormTemplateId))
        Assert.Equal({SurveyTemplateId}, connection.GetFormTemplates({SurveyTemplateId}, True).Select(Function(t) t.FormTemplateId))
        ' An empty id array yields an empty list, not an error.
        Assert.Empty(connection.GetFormTemplates(New Integer() {}, True))

        Dim values As List(Of FormTemplateLOVFieldValue) = connection.GetFormTemplateLOVFieldValues(SinkTypeFieldId)
        Assert.Equal({"Undermount", "Drop-in"}, values.Select(Function(v) v.Value))
        Assert.Equal({1, 2}, values.Select(Function(v) v.SeqNum.Value))
        ' The reorder call takes every value id in the wanted order, and reads then follow that
        ' order. The second call puts the seed order back, which the SeqNum check above relies on
        ' whenever the shared connection data is reused.
        connection.ReorderFormTemplateLOVFieldValues(SinkTypeFieldId, {34, 33})
        Assert.Equal({34, 33}, connection.GetFormTemplateLOVFieldValues(SinkTypeFieldId).Select(Function(v) v.Id))
        connection.ReorderFormTemplateLOVFieldValues(SinkTypeFieldId, {33, 34})
        Assert.Equal({33, 34}, connection.GetFormTemplateLOVFieldValues(SinkTypeFieldId).Select(Function(v) v.Id))
        ' A text field has no list values, so its list is empty rather than Nothing.
        Assert.Empty(connection.GetFormTemplateLOVFieldValues(CabinetColorFieldId))
    End Sub

End Class
