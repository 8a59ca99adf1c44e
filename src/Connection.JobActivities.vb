Option Explicit On
Option Strict On

Imports System.Xml

Partial Public Class Connection


    ''' <summary>
    ''' Get the Job Forms for a job.  Returns these by jobFormId
    ''' </summary>
    ''' <param name="jobId_">The job Id</param>
    ''' <param name="useJobId_">Specifies a search by job (True) or jobFormId.  If specifying a jobFormId, then this will be the parameter named jobFormId_.</param>
    ''' <param name="includeJobPhases_">Include Job Phases</param>
    ''' <param name="fieldIndicator_">What Job Form Fields to include</param>
    ''' <remarks>For jobFormId, we lump into tis function since the result set is the same</remarks>
    Private Function GetJobFormsOrJobForm(ByVal jobId_ As Integer, _
                                          ByVal jobFormId_ As Integer, _
                                          ByVal useJobId_ As Boolean, _
                                          ByVal includeJobPhases_ As Boolean, _
                                          Optional ByVal fieldIndicator_ As GetJobForm_FieldInclusionType_Enum = GetJobForm_FieldInclusionType_Enum.NoFields) _
    As List(Of JobForm)

        ' Builds one query whose reply has the same shape in both modes. Only the selected id is
        ' sent; the other id is ignored.
        Dim JobFormList_ = New List(Of JobForm)
        ValidateConnected()

        Dim queryElem As XmlElement = CreateCommandDocument("jobFormQuery", "4")
        Dim xmlDocument As XmlDocument

        Dim filterElem As XmlElement = AppendElement(queryElem, "filter")

        If useJobId_ Then
            Dim jobElem As XmlElement

            jobElem = AppendElement(filterElem, "job")
            jobElem.SetAttribute("id", jobId_.ToString())
        Else 'useJobId_ 
            Dim jobFormElem = AppendElement(filterElem, "jobForm")
            jobFormElem.SetAttribute("id", jobFormId_.ToString())
        End If ' useJobId_ 


        Dim includeElem As XmlElement
        Dim formTemplateElem As XmlElement

        includeElem = AppendElement(queryElem, "include")

        ' The job must be included, because every form's job id is read from it further down. A
        ' form without a job element fails there.
        AppendElements(includeElem, {"name", "job"})

        ' The template is included so its id and name can be read back. A missing id attribute
        ' makes CInt fail on an empty string.
        formTemplateElem = AppendElement(includeElem, "formTemplate")
        AppendElement(formTemplateElem, "name")

        If includeJobPhases_ Then
            Dim jobPhaseElem As XmlElement

            jobPhaseElem = AppendElement(includeElem, "jobPhase")

            AppendElement(jobPhaseElem, "all")
        End If

        ' ExcludeEmptyFields adds a marker to the filter, not to the include list.
        ' IncludeEmptyFields adds nothing to the filter. Any other value requests no fields at
        ' all, and field parsing is skipped below.
        Dim includeTheFields_ = True
        Select Case fieldIndicator_
            Case GetJobForm_FieldInclusionType_Enum.ExcludeEmptyFields
                ' This goes under filter, so it narrows which fields come back rather than adding
                ' data.
                AppendElement(filterElem, "excludeEmptyFields")

            Case GetJobForm_FieldInclusionType_Enum.AllFields
            ' Don't add exclude empty fields element here.
            Case Else
                fieldIndicator_ = GetJobForm_FieldInclusionType_Enum.NoFields
                includeTheFields_ = False

        End Select

        If includeTheFields_ Then
            Dim jobFormFieldElem As XmlElement

            jobFormFieldElem = AppendElement(includeElem, "formField")
            AppendElements(jobFormFieldElem, {"name", "value", "dataType"})
        End If

        xmlDocument = ExecuteAndIfNecessaryTraceCommand("Job Form query", queryElem.OwnerDocument)

        Dim jobFormElement As XmlElement

        Dim jobFormXPath As String

        ' Forms queried by job come nested under job/jobForms. A form queried by its own id sits
        ' directly under the query element. The path must match the filter chosen above.
        If useJobId_ Then
            jobFormXPath = "jobFormQuery/job/jobForms/jobForm"
        Else 'useJobId_ 
            jobFormXPath = "jobFormQuery/jobForm"
        End If 'useJobId_ 

        For Each jobFormElement In xmlDocument.DocumentElement.SelectNodes(jobFormXPath)


            Dim formTemplateId_ As Integer
            Dim jobFormId_from_jobFormElement_ As Integer


            Dim jobFormFieldElem As XmlElement
            Dim jobFormFieldId As Integer
            Dim formFieldName As String
            Dim formFieldValueElement As XmlElement
            Dim valueText As String = ""
            Dim fieldValueId As Nullable(Of Integer)
            Dim dataType As String
            Dim jobFormFieldValue As JobFormFieldValue
            Dim formTemplateName_ As String
            Dim jobId_in_form As Integer


            ' Any attribute read with CInt must be present. GetAttribute gives an empty string
            ' when the attribute is absent, and CInt of that throws.
            jobFormId_from_jobFormElement_ = CInt(jobFormElement.GetAttribute("id"))
            formTemplateElem = GetChildElementIfThere(jobFormElement, "formTemplate")
            formTemplateId_ = CInt(formTemplateElem.GetAttribute("id"))
            formTemplateName_ = GetTextOfChildIfThere(formTemplateElem, "name")
            jobId_in_form = CInt(GetChildElementIfThere(jobFormElement, "job").GetAttribute("id"))

            Dim jobForm As JobForm
            jobForm = New JobForm(jobFormId_from_jobFormElement_)

            ' Must mirror the include decision above; when fields were not requested, FieldValues
            ' stays empty.
            If includeTheFields_ Then

                For Each jobFormFieldElem In jobFormElement.SelectNodes("formFields/formField")
                    jobFormFieldId = CInt(jobFormFieldElem.GetAttribute("id"))
                    formFieldName = GetTextOfChildIfThere(jobFormFieldElem, "name")
                    formFieldValueElement = GetChildElementIfThere(jobFormFieldElem, "value")
                    ' VB locals declared in a loop body keep their value between passes. Without
                    ' this reset, a field with no value element would inherit the previous field's
                    ' text and id.
                    valueText = ""
                    fieldValueId = Nothing
                    If Not formFieldValueElement Is Nothing Then

                        ' Line breaks in multi-line text are normalised on the way in, so values
                        ' compare consistently with what the caller set.
                        valueText = CanonicalizeMultiLineTextFromResponse(formFieldValueElement.InnerText)
                        ' The value id is optional. A value without it, or a field without a value
                        ' element, yields a Nothing id and an empty string.
                        If formFieldValueElement.HasAttribute("id") Then fieldValueId = CInt(formFieldValueElement.GetAttribute("id"))
                    End If
                    dataType = jobFormFieldElem.GetAttribute("dataType")

                    jobFormFieldValue = jobForm.FieldValues.AddJobFormFieldValue(jobFormFieldId, formFieldName, dataType)
                    jobFormFieldValue.SetFieldIdAndValue(fieldValueId, valueText)

                Next jobFormFieldElem


            End If

            ' A False return means the reply had no jobPhases element. Setting Nothing lets
            ' callers tell "not returned" apart from an empty phase list.
            If Not GetJobPhasesIfThere(jobForm.JobPhases, jobFormElement, jobId_in_form) Then
                jobForm.SetJobPhases(Nothing)
            End If


            jobForm.JobFormName = GetTextOfChildIfThere(jobFormElement, "name")
            jobForm.SetJobId(jobId_in_form)
            jobForm.SetFormTemplateId(formTemplateId_)
            jobForm.SetFormTemplateName(formTemplateName_)
            ' Must stay after every setter above, so a freshly loaded form starts with no pending
            ' updates.
            jobForm.ClearUpdateFlags()

            ' Forms are returned in reply order. By form id the list has at most one entry, and it
            ' is empty when nothing matched.
            JobFormList_.Add(jobForm)
        Next ' jobFormElement

        Return JobFormList_
    End Function


    Private Shared Sub AppendProcessesToFilter(ByVal filterElement_ As XmlElement, _
                                              ByVal processIds_ As IEnumerable(Of Integer))

        ' An empty sequence still produces an empty processes element. Only a Nothing sequence,
        ' checked by the caller, omits the filter.
        Dim processesElem = AppendElement(filterElement_, "processes")

        For Each processId_ As Integer In processIds_


            Dim processElement As XmlElement
            processElement = AppendElement(processesElem, "process")
            ' Ids are written in enumeration order, and duplicates are written as given.
            processElement.SetAttribute("id", processId_.ToString())

        Next processId_
    End Sub

    ''' <summary>
    ''' Retrieve activityType elements
    ''' </summary>
    ''' <param name="processIds_">if specified, will return Job Activity Types for any of these processes.
    '''                           if missing or nothing, return all job activity types.
    ''' </param>
    ''' <returns>The list of activity types that are allowed for adding the specified processIds</returns>
    Private Function GetJobActivityTypes( _
                    ByVal processIds_ As IEnumerable(Of Integer) _
   ) As List(Of JobActivityType)

        Dim JobActivityTypes_ = New List(Of JobActivityType)
        ValidateConnected()

        Dim queryElem As XmlElement = CreateCommandDocument("activityTypeQuery", "4")

        ' Nothing means no filter element is sent at all. This differs from an empty sequence,
        ' which sends an empty processes filter.
        If Not processIds_ Is Nothing Then
            AppendProcessesToFilter(AppendElement(queryElem, "filter"), processIds_)
        End If


        Dim xmlDocument As XmlDocument

        Dim includeElem As XmlElement = AppendElement(queryElem, "include")

        AppendElements(includeElem, {"processes", "name", "description"})

        xmlDocument = ExecuteAndIfNecessaryTraceCommand("Job Activity Type query", queryElem.OwnerDocument)

        Dim activityType_Element As XmlElement

        For Each activityType_Element In xmlDocument.DocumentElement.SelectNodes("activityTypeQuery/activityType")

            ' Only the exact string "1" counts as inactive; a missing or other value reads as
            ' active.
            Dim newActivityType = New JobActivityType( _
                                       CInt(activityType_Element.GetAttribute("id")), _
                                       GetTextOfChildIfThere(activityType_Element, "name"), _
                                       GetTextOfChildIfThere(activityType_Element, "description"), _
                                       "1" = activityType_Element.GetAttribute("isInactive"), _
                                       BuildProcessIdList(GetChildElementIfThere(activityType_Element, "processes")))

            JobActivityTypes_.Add(newActivityType)
        Next
        Return JobActivityTypes_
    End Function

    ''' <summary>
    ''' Retrieve activityType elements that are allowed for some process
    ''' </summary>
    ''' <param name="processId_">the process that we want to coose an activity for</param>
    ''' <returns>The list of activity types that are allowed for adding the specified process</returns>
    Public Function GetJobActivityTypes( _
                ByVal processId_ As Integer _
) As List(Of JobActivityType)

        Return GetJobActivityTypes(New Integer() {processId_})

    End Function

    ''' <summary>
    ''' Retrieve activityType elements
    ''' </summary>
    ''' <returns>The list of all activity types.</returns>
    Public Function GetJobActivityTypes( _
) As List(Of JobActivityType)

        Return GetJobActivityTypes(CType(Nothing, IEnumerable(Of Integer)))

    End Function

    ''' <summary>
    ''' Build a list of process IDs from a "processes" XmlElement
    ''' </summary>
    ''' <param name="processesElement_">an XmlElement named 'processes'.  Can be Nothing; then, nothing is put into the result list.</param>
    ''' <returns>A list of processIds for all 'process' subelements of this processesElement_ element.</returns>
    Friend Shared Function BuildProcessIdList( _
        ByVal processesElement_ As XmlElement _
) As List(Of Integer)
        ' The function name serves as the result variable, so a Nothing element returns an empty
        ' list.
        BuildProcessIdList = New List(Of Integer)

        If Not processesElement_ Is Nothing Then

            Dim processElement As XmlElement
            Dim processId As Integer

            For Each processElement In processesElement_.SelectNodes("process")
                processId = CInt(processElement.GetAttribute("id"))
                BuildProcessIdList.Add(processId)
            Next processElement
        End If
    End Function

    ''' <summary>
    ''' Get a list of all JobActivityStatuses in the account.
    ''' </summary>
    ''' <returns>A List of all JobActivityStatuses in the account.</returns>
    ''' <remarks>Never call this twice.  This has already been cached upon connection.  Use GetJobActivityStatusIdMap or GetJobActivityStatusNameMapinstead
    '''       to access the object that is automtically cached.</remarks>
    Public Function GetJobActivityStatuses() _
    As List(Of JobActivityStatus)

        Dim activityStatusList = New List(Of JobActivityStatus)
        ' Each call sends a fresh query; nothing here stores the result.
        ValidateConnected()

        Dim queryElem As XmlElement = CreateCommandDocument("jobActivityStatusQuery", "4")
        Dim xmlDocument As XmlDocument

        Dim includeElem As XmlElement = AppendElement(queryElem, "include")

        ' Of these, name, abbreviation and displayColor are read back as child text. Type, seqNum
        ' and the flags are read as attributes.
        AppendElements(includeElem, {"name", "abbreviation", "seqNum", "type", "isInactive", "displayColor", "confirmTimeChange", "validForAppointments"})

        xmlDocument = ExecuteAndIfNecessaryTraceCommand("Job Activity Status query", queryElem.OwnerDocument)

        Dim activityStatus_Element As XmlElement
        Dim newActivityStatus As JobActivityStatus
        Dim statusTypeStr As String

        For Each activityStatus_Element In xmlDocument.DocumentElement.SelectNodes("jobActivityStatusQuery/jobActivityStatus")

            Dim statusType_Enum As JobActivityStatus.JobActivityStatusType_Enum

            statusTypeStr = activityStatus_Element.GetAttribute("type")

            ' The match is exact and case-sensitive. One unrecognised type aborts the whole call,
            ' and no partial list is returned.
            Select Case statusTypeStr
                Case "Auto-Schedule"
                    statusType_Enum = JobActivityStatus.JobActivityStatusType_Enum.AutoSchedule
                Case "Active"
                    statusType_Enum = JobActivityStatus.JobActivityStatusType_Enum.Active
                Case "Complete"
                    statusType_Enum = JobActivityStatus.JobActivityStatusType_Enum.Complete
                Case "Canceled"
                    statusType_Enum = JobActivityStatus.JobActivityStatusType_Enum.Canceled
                Case Else
                    Throw New Exception("Unknown job activity status type:  """ & statusTypeStr & """.")
            End Select


            newActivityStatus = New JobActivityStatus( _
                                       CInt(activityStatus_Element.GetAttribute("id")), _
                                       GetTextOfChildIfThere(activityStatus_Element, "name"), _
                                       GetTextOfChildIfThere(activityStatus_Element, "abbreviation"), _
                                       "1" = activityStatus_Element.GetAttribute("isInactive"), _
                                       CInt(activityStatus_Element.GetAttribute("seqNum")), _
                                       statusType_Enum, _
                                       GetTextOfChildIfThere(activityStatus_Element, "displayColor"), _
                                       "1" = activityStatus_Element.GetAttribute("confirmTimeChange"), _
                                       "1" = activityStatus_Element.GetAttribute("validForAppointments"))

            activityStatusList.Add(newActivityStatus)
        Next

        Return activityStatusList
    End Function


    ''' <summary>
    ''' Get a dictionary that maps from Job Activity Status ID to a JobActivityStatus
    ''' </summary>
    ''' <returns>
    ''' Dictionary that maps from ObjectId to a JobActivityStatus object.
    ''' </returns>
    ''' <remarks>This internally calls GetJobActivityStatuses, so don't call both GetJobActivityStatusIdMap and 
    ''' GetJobActivityStatusNameMap.  You really only need to call one of them, but you can call both.</remarks>
    Public Function GetJobActivityStatusIdMap() _
    As Dictionary(Of Integer, JobActivityStatus)

        Dim result = New Dictionary(Of Integer, JobActivityStatus)
        Dim JobActivityStatus As JobActivityStatus

        ' Dictionary.Add throws on a duplicate id, so the map relies on ids being unique in the
        ' reply.
        For Each JobActivityStatus In GetJobActivityStatuses()
            result.Add(JobActivityStatus.JobActivityStatusId, JobActivityStatus)
        Next
        Return result

    End Function


    ''' <summary>
    ''' Get a dictionary that maps from Job Activity Status name to a JobActivityStatus
    ''' </summary>
    ''' <returns>
    ''' Dictionary that maps from ObjectName to a JobActivityStatus object.
    ''' </returns>
    ''' <remarks>This internally calls GetJobActivityStatuses, so don't call both GetJobActivityStatusIdMap and 
    ''' GetJobActivityStatusNameMap.  You really only need to call one of them, but you can call both.</remarks>
    Public Function GetJobActivityStatusNameMap() _
    As Dictionary(Of String, JobActivityStatus)

        Dim result = New Dictionary(Of String, JobActivityStatus)
        Dim JobActivityStatus As JobActivityStatus

        ' Names are keys with the default case-sensitive comparer. Two statuses with the same name
        ' make Add throw.
        For Each JobActivityStatus In GetJobActivityStatuses()
            result.Add(JobActivityStatus.JobActivityStatusName, JobActivityStatus)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Get a given job activity
    ''' </summary>
    ''' <param name="jobActivityId_">The job activity to query for.</param>
    Public Function GetJobActivity( _
                    ByVal jobActivityId_ As Integer, _
                    ByVal includeJobPhases_ As Boolean, _
                    ByVal includeJobActivitySeriesMember_ As Boolean _
 ) As JobActivity
        Dim JobActivities As List(Of JobActivity)
        ' Zeros fill the ids that the flags below leave unused.
        JobActivities = GetJobActivitiesByJobOrActivityOrSeries(0, _
                                                                jobActivityId_, _
                                                                0, _
                                                                useJob_:=False, _
                                                                useJobActivitySeries_:=False, _
                                                                includeJobPhases_:=includeJobPhases_, _
                                                                includeJobActivitySeriesMember_:=includeJobActivitySeriesMember_ _
                                                                )
        ' No match gives Nothing rather than an exception.
        If JobActivities.Count = 0 Then
            Return Nothing
        End If
        Return JobActivities(0)

    End Function

    ''' <summary>
    ''' Get JobActivities for a job.
    ''' </summary>
    ''' <param name="jobId_">The job ID that we want to retrieve all Job Activities for.</param>
    ''' <returns>A list of all job activities for the given job.</returns>
    Public Function GetJobActivities( _
    ByVal jobId_ As Integer, _
    ByVal includeJobPhases_ As Boolean, _
    ByVal includeJobActivitySeriesMember_ As Boolean _
) As List(Of JobActivity)

        ' Activities come back in reply order, and the list is empty when the job has none.
        Return GetJobActivitiesByJobOrActivityOrSeries(jobId_, _
                                                       0, _
                                                       0, _
                                                       useJob_:=True, _
                                                       useJobActivitySeries_:=False, _
                                                       includeJobPhases_:=includeJobPhases_, _
                                                       includeJobActivitySeriesMember_:=includeJobActivitySeriesMember_ _
                                                       )
    End Function

    ''' <summary>
    ''' Get JobActivities in a series
    ''' </summary>
    ''' <param name="jobActivitySeriesId_">The series to get activities for</param>
    ''' <param name="includeJobPhases_">whether to include Job Phases</param>
    ''' <param name="includeJobActivitySeriesMember_">whether to include the Job Activity Series</param>
    ''' <returns>All job activities in a series</returns>
    Public Function GetJobActivitiesForSeries( _
    ByVal jobActivitySeriesId_ As Integer, _
    ByVal includeJobPhases_ As Boolean, _
    ByVal includeJobActivitySeriesMember_ As Boolean _
) As List(Of JobActivity)

        Return GetJobActivitiesByJobOrActivityOrSeries(0, _
                                                       0, _
                                                       jobActivitySeriesId_, _
                                                       useJob_:=False, _
                                                       useJobActivitySeries_:=True, _
                                                       includeJobPhases_:=includeJobPhases_, _
                                                       includeJobActivitySeriesMember_:=includeJobActivitySeriesMember_ _
                                                       )
    End Function

    ''' <summary>
    ''' Get a list of JobActivities
    ''' </summary>
    ''' <param name="jobId_">a job to get all job activities for</param>
    ''' <param name="jobActivityId_">a specific job activity to get</param>
    ''' <param name="jobActivitySeriesId_">a jobActivitySeries to get all job activities for</param>
    ''' <param name="useJob_">If set, use the jobId_</param>
    ''' <param name="useJobActivitySeries_">If set, use the jobActivitySeriesId_</param>
    ''' <returns>A list of Job Activities based upon the criteria given.  If using a jobActivityId_, the list is at most 1 long.</returns>
    Private Function GetJobActivitiesByJobOrActivityOrSeries( _
                    ByVal jobId_ As Integer, _
                    ByVal jobActivityId_ As Integer, _
                    ByVal jobActivitySeriesId_ As Integer, _
                    ByVal useJob_ As Boolean, _
                    ByVal useJobActivitySeries_ As Boolean, _
                    ByVal includeJobPhases_ As Boolean, _
                    ByVal includeJobActivitySeriesMember_ As Boolean _
) As List(Of JobActivity)

        Dim JobActivityList = New List(Of JobActivity)
        Dim QueryElement As XmlElement = CreateCommandDocument("jobActivityQuery", "4")
        Dim xmlDocument As XmlDocument

        Dim FilterElement As XmlElement = AppendElement(QueryElement, "filter")

        ' Precedence: the job filter wins when both flags are set. The series filter comes next.
        ' With neither flag, the single activity id is used.
        If useJob_ Then
            Dim JobIdElement As XmlElement = AppendElement(FilterElement, "job")
            JobIdElement.SetAttribute("id", jobId_.ToString())
        Else
            If useJobActivitySeries_ Then
                Dim jobActivitySeries As XmlElement = AppendElement(FilterElement, "jobActivitySeries")
                jobActivitySeries.SetAttribute("id", jobActivitySeriesId_.ToString())
            Else
                Dim JobActivityElement As XmlElement = AppendElement(FilterElement, "jobActivity")
                JobActivityElement.SetAttribute("id", jobActivityId_.ToString())

            End If
        End If


        Dim IncludeElement As XmlElement = AppendElement(QueryElement, "include")

        AppendElement(AppendElement(IncludeElement, "activityType"), "name")
        AppendElements(IncludeElement, {"startDate", "schedTime", "duration", "notes"})
        AppendElement(AppendElement(IncludeElement, "assignee"), "all")

        Dim statusElem_inc = AppendElement(IncludeElement, "status")
        AppendElements(statusElem_inc, {"name"})
        ' The job is included because each activity's job id is read from it below. Activities and
        ' their phases are tagged with that id.
        AppendElement(IncludeElement, "job")


        If includeJobPhases_ Then
            Dim jobPhaseElem_inc = AppendElement(IncludeElement, "jobPhase")
            AppendElement(jobPhaseElem_inc, "all")
        End If

        ' Series membership is parsed whenever the reply has a jobActivitySeries element. This
        ' flag only controls whether it is requested.
        If includeJobActivitySeriesMember_ Then
            Dim jobActivitySeriesElem_inc = AppendElement(IncludeElement, "jobActivitySeries")
            AppendElements(jobActivitySeriesElem_inc, {"name", "length", "seqNum"})
        End If

        ' Pairs with GetCustomFieldValuesForObject below; both use the "jobActivity" object kind.
        AddObjectCustomFieldIncludeElements(IncludeElement, "jobActivity")

        xmlDocument = ExecuteAndIfNecessaryTraceCommand("Job Activity query", QueryElement.OwnerDocument)

        Dim jobActivity_Element As XmlElement


        For Each jobActivity_Element In xmlDocument.DocumentElement.SelectNodes("jobActivityQuery/jobActivity")

            Dim job_id_ As Integer
            Dim jobActivity_Id_ As Integer
            Dim JobActivity_ As JobActivity
            Dim startDate As Nullable(Of Date)
            Dim schedTime As Nullable(Of Date)
            Dim duration As Nullable(Of Date)

            Dim startDateStr As String
            Dim schedTimeStr As String
            Dim durationStr As String

            Dim jobActivitySeriesMember As JobActivitySeriesMember
            Dim jobActivitySeriesElem As XmlElement

            Dim statusElement As XmlElement
            Dim statusId As Integer
            Dim statusName As String

            ' The status is always included, so every activity is expected to carry one. Without
            ' it, GetAttribute is called on Nothing.
            statusElement = DirectCast(jobActivity_Element.SelectSingleNode("status"), XmlElement)
            statusId = CInt(statusElement.GetAttribute("id"))

            statusName = GetTextOfChildIfThere(statusElement, "name")

            ' Reset each pass, because loop-body locals keep the prior activity's values
            ' otherwise. The same applies to schedTime, duration and the series member.
            startDate = Nothing
            startDateStr = GetTextOfChildIfThere(jobActivity_Element, "startDate")
            ' Empty text leaves the date Nothing instead of being parsed.
            If startDateStr.Length > 0 Then
                startDate = ParseDate(startDateStr)
            End If

            schedTime = Nothing
            schedTimeStr = GetTextOfChildIfThere(jobActivity_Element, "schedTime")
            If (schedTimeStr.Length > 0) Then
                schedTime = ParseHMTime(schedTimeStr)
            End If

            duration = Nothing
            durationStr = GetTextOfChildIfThere(jobActivity_Element, "duration")
            If durationStr.Length > 0 Then
                ' The duration uses the same hours:minutes text as schedTime and is held as a
                ' Date, so a 1 h 30 min duration reads as 01:30.
                duration = ParseHMTime(durationStr)
            End If

            Dim activityTypeElement As XmlElement

            job_id_ = CInt(GetChildElementIfThere(jobActivity_Element, "job").GetAttribute("id"))
            jobActivity_Id_ = CInt(jobActivity_Element.GetAttribute("id"))

            JobActivity_ = New JobActivity(jobActivity_Id_)


            ' The return value is not used here. An activity without jobPhases in the reply keeps
            ' whatever JobPhases the constructor gave it.
            GetJobPhasesIfThere(JobActivity_.JobPhases, jobActivity_Element, job_id_)

            jobActivitySeriesMember = Nothing

            jobActivitySeriesElem = GetChildElementIfThere(jobActivity_Element, "jobActivitySeries")
            If Not jobActivitySeriesElem Is Nothing Then
                ' Argument order is id, seqNum, name, length, which differs from the include order
                ' above.
                jobActivitySeriesMember = New JobActivitySeriesMember( _
                    CInt(jobActivitySeriesElem.GetAttribute("id")), _
                    CInt(jobActivitySeriesElem.GetAttribute("seqNum")), _
                    GetTextOfChildIfThere(jobActivitySeriesElem, "name"), _
                    CInt(jobActivitySeriesElem.GetAttribute("length")))

            End If

            activityTypeElement = GetChildElementIfThere(jobActivity_Element, "activityType")

            JobActivity_.SetJobId(job_id_)
            JobActivity_.SetActivityTypeId(CInt(activityTypeElement.GetAttribute("id")))
            JobActivity_.SetJobActivityTypeName(GetTextOfChildIfThere(activityTypeElement, "name"))
            JobActivity_.SetJobActivityStatusIdAndName(statusId, statusName)
            JobActivity_.StartDate = startDate
            JobActivity_.ScheduledTime = schedTime
            JobActivity_.ScheduledDuration = duration
            JobActivity_.Notes = CanonicalizeMultiLineTextFromResponse(GetTextOfChildIfThere(jobActivity_Element, "notes"))
            JobActivity_.SetJobActivitySeriesMember(jobActivitySeriesMember)

            JobActivity_.SetCustomFieldValues(GetCustomFieldValuesForObject(jobActivity_Element))


            Dim assigneeElement As XmlElement
            ' A new container is made for each activity, so assignees never carry over between
            ' activities.
            JobActivity_.Assignees = New AssigneeContainer
            For Each assigneeElement In jobActivity_Element.SelectNodes("assignees/assignee")

                JobActivity_.Assignees.Add(GetAssigneeFromAssigneeElement(assigneeElement))
            Next
            ' Cleared last, after every property assignment above, so the loaded activity has no
            ' pending updates.
            JobActivity_.ClearUpdateFlags()

            JobActivityList.Add(JobActivity_)
        Next

        Return JobActivityList
    End Function

    ''' <summary>
    ''' Set up a JobPhases list as all job phases or a list of special job phases, as specified by the given jobPhase_Element and job_Element
    ''' </summary>
    ''' <param name="jobPhases_">the jobPhases list to update</param>
    ''' <param name="jobPhasesParentElement_">the parent element that has a "jobPhases" child element</param>
    ''' <param name="jobId_">the jobId containing these job phases</param>
    ''' <returns>True if there were jobPhases in the jobPhasesParentElement_, false if not.</returns>
    Friend Function GetJobPhasesIfThere(ByVal jobPhases_ As JobPhaseContainer, _
                                        ByVal jobPhasesParentElement_ As XmlElement, _
                                        ByVal jobId_ As Integer) As Boolean
        Dim result As Boolean
        Dim jobPhasesElem As XmlElement
        Dim jobPhaseElem As XmlElement

        result = False

        jobPhasesElem = GetChildElementIfThere(jobPhasesParentElement_, "jobPhases")
        If Not jobPhasesElem Is Nothing Then
            result = True
            ' The container holds either the All flag or an explicit list, never both. Individual
            ' phases are read only when all is not "1".
            jobPhases_.All = "1" = jobPhasesElem.GetAttribute("all")
            If Not jobPhases_.All Then
                For Each jobPhaseElem In jobPhasesElem.SelectNodes("jobPhase")
                    ' Each phase takes the job id of the form or activity that holds it.
                    jobPhases_.Add(GetJobPhaseFromJobPhaseElement(jobPhaseElem, jobId_))
                Next
            End If
        End If

        Return result
    End Function


    Private Function GetJobPhaseFromJobPhaseElement(ByVal jobPhaseElement_ As XmlElement, _
                                                    ByVal jobId_ As Integer) As JobPhase

        ' A Nothing element yields Nothing rather than an exception.
        If jobPhaseElement_ Is Nothing Then
            GetJobPhaseFromJobPhaseElement = Nothing
        Else

            GetJobPhaseFromJobPhaseElement = New JobPhase(CInt(jobPhaseElement_.GetAttribute("id")))

            GetJobPhaseFromJobPhaseElement.JobPhaseName = GetTextOfChildIfThere(jobPhaseElement_, "name")
            GetJobPhaseFromJobPhaseElement.SetSeqNum(CInt(jobPhaseElement_.GetAttribute("seqNum")))
            GetJobPhaseFromJobPhaseElement.SetJobId(jobId_)
            GetJobPhaseFromJobPhaseElement.ClearUpdateFlags()
        End If
    End Function


    ''' <summary>
    ''' Retrieve a Job Activity Series
    ''' </summary>
    ''' <param name="jobActivitySeriesId_">The series to get</param>
    ''' <returns>A JobActivitySeries object or null if we failed to get the object.</returns>
    Public Function GetJobActivitySeries( _
    ByVal jobActivitySeriesId_ As Integer _
) As JobActivitySeries
        ValidateConnected()

        Dim queryElem As XmlElement = CreateCommandDocument("jobActivitySeriesQuery", "4")
        Dim xmlDocument As XmlDocument

        Dim filterElem As XmlElement = AppendElement(queryElem, "filter")

        Dim jobActivitySeriesElem As XmlElement
        jobActivitySeriesElem = AppendElement(filterElem, "jobActivitySeries")
        jobActivitySeriesElem.SetAttribute("id", jobActivitySeriesId_.ToString())

        Dim includeElem As XmlElement
        includeElem = AppendElement(queryElem, "include")
        AppendElements(includeElem, {"name", "length", "workDays", "schedTime"})
        AppendElement(AppendElement(includeElem, "job"), "name")
        AppendElement(AppendElement(includeElem, "activityType"), "name")
        xmlDocument = ExecuteAndIfNecessaryTraceCommand("Job activity series query", queryElem.OwnerDocument)

        Dim activitySeriesElem As XmlElement
        Dim activityTypeElement As XmlElement
        Dim activitySeriesId As Integer
        Dim activityTypeId As Integer
        Dim activitySeriesLength As Integer
        Dim jobId As Integer
        Dim schedTime As Nullable(Of Date)
        Dim jobName As String
        Dim activityTypeName As String
        Dim scheduleWorkDays As Integer
        ' No series in the reply returns Nothing, so an unknown id does not throw.
        activitySeriesElem = GetChildElementIfThere(xmlDocument.DocumentElement, "jobActivitySeriesQuery/jobActivitySeries")
        If activitySeriesElem Is Nothing Then
            Return Nothing
        End If

        activityTypeElement = GetChildElementIfThere(activitySeriesElem, "activityType")

        activitySeriesId = CInt(activitySeriesElem.GetAttribute("id"))
        activityTypeId = CInt(activityTypeElement.GetAttribute("id"))

        ' workDays and length are required attributes; CInt throws if either is missing.
        scheduleWorkDays = CInt(activitySeriesElem.GetAttribute("workDays"))

        activitySeriesLength = CInt(activitySeriesElem.GetAttribute("length"))
        schedTime = ParseHMTime(GetTextOfChildIfThere(activitySeriesElem, "schedTime"))

        Dim jobElement As XmlElement
        jobElement = GetChildElementIfThere(activitySeriesElem, "job")
        jobId = CInt(jobElement.GetAttribute("id"))
        jobName = GetTextOfChildIfThere(jobElement, "name")
        activityTypeName = GetTextOfChildIfThere(activityTypeElement, "name")
        Return New JobActivitySeries(activitySeriesId, GetTextOfChildIfThere(activitySeriesElem, "name"), _
                                     jobId, jobName, _
                                     activityTypeId, activityTypeName, _
                                     scheduleWorkDays, activitySeriesLength, schedTime)
    End Function

    ''' <summary>
    ''' Delete the given activity series
    ''' </summary>
    ''' <param name="jobActivitySeriesId_">The activity series to delete</param>
    Public Sub DeleteJobActivitySeries( _
    ByVal jobActivitySeriesId_ As Integer _
)
        ValidateConnected()

        Dim queryElem As XmlElement = CreateCommandDocument("jobActivitySeriesDelete", "4")

        Dim deleteElement As XmlElement
        deleteElement = AppendElement(queryElem, "jobActivitySeries")

        deleteElement.SetAttribute("id", jobActivitySeriesId_.ToString())

        ExecuteAndIfNecessaryTraceCommand("Delete Job Activity Series", queryElem.OwnerDocument)
    End Sub

    ''' <summary>
    ''' Update or re-order activities in a Job Activity Series.  
    ''' </summary>
    ''' <param name="jobActivitySeries_">The Job Activity Series to update.  If the name and/or work days were modified in this object, then that field is updated.</param>
    ''' <param name="orderedJobActivityIds_">
    ''' If used, is used to organize the Job Activities.  
    ''' This MUST include ALL active job activities in the Job Activity Series.
    ''' </param>
    ''' <remarks>To simply change the name and/or workdays for a Job Activity Series, pass in a JobActivitySeries object with the appropriate values, and don't
    ''' pass in an orderedJobActivityIds_.  To simply change the order of events in a Series, create a JobActivitySeries object with only the  JobActivitySeriesId_
    ''' set and pass that in with a list of ordered jobActivityIds_.</remarks>
    Public Sub UpdateJobActivitySeries(ByVal jobActivitySeries_ As JobActivitySeries, _
    Optional ByVal orderedJobActivityIds_ As IEnumerable(Of Integer) = Nothing _
)
        ValidateConnected()

        Dim queryElem As XmlElement = CreateCommandDocument("jobActivitySeriesUpdate", "4")

        Dim updateElement As XmlElement
        updateElement = AppendElement(queryElem, "jobActivitySeries")
        updateElement.SetAttribute("id", jobActivitySeries_.JobActivitySeriesId.ToString())

        ' Only fields flagged as modified are sent. Omitted fields are left out of the update
        ' request entirely.
        If jobActivitySeries_.ModifiedJobActivitySeriesName Then
            AppendObjectAsTextElement(updateElement, "name", jobActivitySeries_.JobActivitySeriesName, True)

        End If

        If jobActivitySeries_.ModifiedWorkDays Then
            ' WorkDays is sent as its integer value.
            updateElement.SetAttribute("workDays", CInt(jobActivitySeries_.WorkDays).ToString())
        End If

        If jobActivitySeries_.ModifiedScheduledTime Then
            ' Formats as 24-hour hours and minutes, for example 14:05.
            AppendObjectAsTextElement(updateElement, "schedTime", Format(jobActivitySeries_.ScheduledTime, "HH:mm"), True)
        End If

        If Not orderedJobActivityIds_ Is Nothing Then

            Dim jobActivityId As Integer
            Dim orderedJobActivitiesElem As XmlElement = Nothing

            For Each jobActivityId In orderedJobActivityIds_

                ' The element is created on the first id. An empty sequence therefore sends no
                ' ordering at all, the same as passing Nothing.
                If orderedJobActivitiesElem Is Nothing Then
                    orderedJobActivitiesElem = AppendElement(updateElement, "orderedJobActivities")
                End If

                Dim jobActivity_Element As XmlElement
                jobActivity_Element = AppendElement(orderedJobActivitiesElem, "jobActivity")
                jobActivity_Element.SetAttribute("id", jobActivityId.ToString())
            Next
        End If

        ExecuteAndIfNecessaryTraceCommand("Delete Job Activity Series", queryElem.OwnerDocument)

        ' Reached only if the command did not throw. After a failure the modified flags stay set,
        ' so resending the same object repeats the changes.
        jobActivitySeries_.ClearUpdateFlags()
    End Sub

    ''' <summary>
    ''' Re-order activities in a Job Activity Series.  
    ''' </summary>
    ''' <param name="jobActivitySeriesId_">The activity series to re-order Job Activities for.</param>
    ''' <param name="orderedJobActivityIds_">The list of ordered job activity IDs to organize the Job Activities.  This MUST include ALL
    '''      active job activities in the Job Activity Series.</param>
    Public Sub ReorderJobActivitiesInSeries(ByVal jobActivitySeriesId_ As Integer, _
                                            ByVal orderedJobActivityIds_ As IEnumerable(Of Integer))
        ' According to UpdateJobActivitySeries's remarks, a series object carrying only the id
        ' changes nothing but the order. The list must name every active activity in the series.
        UpdateJobActivitySeries(New JobActivitySeries(jobActivitySeriesId_), orderedJobActivityIds_)
    End Sub

    ''' <summary>
    ''' Get Account Contacts for a given account
    ''' </summary>
    ''' <param name="accountId_">the account containing these contacts</param>
    ''' <returns>A list of Account Contacts for the given account</returns>
    Public Function GetAccountContacts(ByVal accountId_ As Integer) _
                              As List(Of AccountContact)
        Return GetAccountContactOrContacts(Nothing, accountId_)
    End Function

    ''' <summary>
    ''' Get one Account Contact by ID
    ''' </summary>
    ''' <param name="accountContactId_">The ID to retrieve</param>
    ''' <returns>The account Contact with this ID or Nothing if it does not exist</returns>
    Public Function GetAccountContact(ByVal accountContactId_ As Integer) _
            As AccountContact

        Dim resultList = GetAccountContactOrContacts(accountContactId_, Nothing)

        ' No match gives Nothing; only the first entry is used.
        If resultList.Count > 0 Then
            Return resultList(0)
        End If
        Return Nothing

    End Function


End Class
