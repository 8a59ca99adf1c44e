' Sends XML commands to the server for job-related data and reads the results back into the
' caller's objects. Each method builds a version "4" command with CreateCommandDocument and fills
' in child elements and attributes. It runs the command through ExecuteAndIfNecessaryTraceCommand
' and, for creates, reads the new id from the reply. Objects that carry modified flags are written
' and then have ClearUpdateFlags called, but only after the command returns. File upload is the
' only exchange that takes several round trips: it opens the upload, sends the file in chunks,
' then either finishes or cancels. Reorder commands send their ids in the order they are
' enumerated and make no server call when the list is empty.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath

Partial Public Class Connection

#Region "Public Methods"
#Region "File commands"

    ''' <summary>
    ''' The upload takes three steps. First it sends a "&lt;prefix&gt;FileUpload" command with the
    ''' file's metadata, its MD5 hash and its size; the reply gives a temporary file id and a
    ''' maximum chunk size. Next it sends one "continueFileUpload" command per chunk. Last, it
    ''' either cancels (if bytes remain) or stores the new file id. fileTypePrefix_ sets both the
    ''' command name and the parent-id attribute: "job" gives "jobFileUpload" and "jobId".
    ''' </summary>
    Private Sub UploadFile(ByVal jtFile_ As AttachedFile, _
                           ByVal fileInfo_ As FileInfo, _
                           ByVal overwriteExisting_ As Boolean, _
                           ByVal fileTypePrefix_ As String, _
                           Optional ByVal feedback_ As IFileTransferMonitor = Nothing, _
                           Optional ByVal suppressExceptions_ As Boolean = False)

        ' These are declared outside the Try so the Catch block can report how far the transfer
        ' got. Both are still 0 if the failure happens before the chunk loop starts.
        Dim fileSize As Integer = 0
        Dim bytesLeft As Integer = 0
        Dim fileBuf() As Byte
        Dim fs As FileStream = Nothing
        Try
            Dim cmd As XmlElement = CreateCommandDocument(fileTypePrefix_ & "FileUpload", "4")
            AppendTextElementIfIsValue(cmd, "name", jtFile_.AttachedFileName)
            AppendObjectAsTextElement(cmd, "description", jtFile_.Description, jtFile_.ModifiedDescription)
            AddCustomFieldsUpdateOrCreationElement(cmd, jtFile_.CustomFieldValues, "file")
            ' The overwrite element has no content; only its presence matters.
            If overwriteExisting_ Then
                AppendElement(cmd, "overwrite")
            End If
            ' The element is appended here so it keeps its place among cmd's children. Its
            ' attributes are filled in further down, once the hash is known.
            Dim payLoadDescription As XmlElement = AppendElement(cmd, "payloadDescription")
            ' When the prefix is "job", the caller must pass a JobFile, or CType throws and
            ' control goes to the Catch block. Forcing the element means it is written whenever
            ' the phases were modified, even if the container is Nothing.
            If (fileTypePrefix_ = "job") Then
                Dim jobFile As JobFile = CType(jtFile_, JobFile)
                If (jobFile.ModifiedJobPhases) Then
                    AppendJobPhasesForCreateOrUpdate(cmd, jobFile.JobPhases, True)
                End If
            End If


            ' This first pass hashes the whole file through its own stream, which is closed before
            ' the upload stream opens. Each hash byte becomes two uppercase hex digits, so the
            ' 16-byte MD5 becomes 32 characters.
            Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim fileStm As New System.IO.FileStream(fileInfo_.FullName, _
                                                    FileMode.Open, _
                                                    FileAccess.Read, _
                                                    FileShare.Read, _
                                                    8192)
            Dim sb As New StringBuilder()
            For Each byt As Byte In md5.ComputeHash(fileStm)
                sb.Append(String.Format("{0:X2}", byt))
            Next
            fileStm.Close()

            payLoadDescription.SetAttribute("fileMD5", sb.ToString)
            payLoadDescription.SetAttribute("fileSize", fileInfo_.Length.ToString)
            ' The parent object's id goes into an attribute named after the prefix, such as
            ' "jobId".
            payLoadDescription.SetAttribute(fileTypePrefix_ & "Id", jtFile_.ParentObjectId.ToString)

            ' The reply's options element supplies tempFileId, which names the pending upload in
            ' every later command, and maxChunkSize.
            Dim ret As XmlDocument = ExecuteAndIfNecessaryTraceCommand("File upload", cmd.OwnerDocument)
            Dim options As XmlElement = GetChildElementIfThere(ret.DocumentElement, fileTypePrefix_ & "FileUpload/options")
            Dim tempFileId As Integer = CInt(options.GetAttribute("tempFileId"))
            Dim chunkSize As Integer = CInt(options.GetAttribute("maxChunkSize"))
            ' The server's chunk size is capped at 102400 bytes. An offer of 500000 becomes
            ' 102400; an offer of 65536 is kept.
            If chunkSize > 102400 Then chunkSize = 102400
            ' CInt narrows the Long length. A file longer than Integer.MaxValue bytes throws
            ' OverflowException here, which the Catch block handles.
            bytesLeft = CInt(fileInfo_.Length)
            fs = New FileStream(fileInfo_.FullName, _
                                     FileMode.Open, _
                                     FileAccess.Read, _
                                     FileShare.Read, _
                                     chunkSize)

            ' One buffer is reused for every chunk. Only the first bytesRead bytes are hashed and
            ' encoded, so leftover bytes from an earlier, longer read are never sent. A
            ' 250000-byte file with 102400-byte chunks reads 102400, 102400 and then 45200.
            ReDim fileBuf(chunkSize - 1)
            fileSize = bytesLeft
            Dim evt As New FileTransferProgressEvent(0, fileSize)
            ' ret is cleared so that, after the loop, it is non-Nothing only if a continue command
            ' returned.
            ret = Nothing
            Dim bytesRead As Integer
            ' The Do...Loop While body always runs at least once. An empty file therefore sends
            ' one zero-length chunk that is already marked final, because bytesLeft is 0 after
            ' reading 0 bytes. The loop also stops when a feedback monitor sets Halted on evt.
            Do
                bytesRead = fs.Read(fileBuf, 0, chunkSize)
                bytesLeft = bytesLeft - bytesRead

                cmd = CreateCommandDocument("continueFileUpload", "4")
                Dim childNode As XmlElement = AppendElement(cmd, "payload")
                childNode.SetAttribute("tempFileId", tempFileId.ToString)
                ' Only the chunk that brings bytesLeft to 0 carries finalChunk; in the 250000-byte
                ' example, that is the third chunk.
                If bytesLeft = 0 Then childNode.SetAttribute("finalChunk", "1")
                ' A new hasher per chunk makes each chunkMD5 cover only that chunk's bytes, not
                ' the running total.
                md5 = New System.Security.Cryptography.MD5CryptoServiceProvider
                ' The StringBuilder is reused by resetting its length, which drops the previous
                ' hex string.
                sb.Length = 0
                For Each byt As Byte In md5.ComputeHash(fileBuf, 0, bytesRead)
                    sb.Append(String.Format("{0:X2}", byt))
                Next
                childNode.SetAttribute("chunkMD5", sb.ToString)
                childNode.SetAttribute("chunkSize", bytesRead.ToString)
                ' The chunk goes in as Base64 text with line breaks every 76 characters, inside a
                ' data child of payload.
                AppendTextToElement(AppendElement(childNode, "data"), _
                                    Convert.ToBase64String(fileBuf, 0, bytesRead, Base64FormattingOptions.InsertLineBreaks))
                ' Each chunk waits for the server's reply before the next one is read, so at most
                ' one chunk is in flight.
                ret = ExecuteAndIfNecessaryTraceCommand("Continue file upload", cmd.OwnerDocument)
                If feedback_ IsNot Nothing Then
                    Try
                        ' The same evt instance is passed every time, so a monitor that halts it
                        ' ends the loop after this chunk. In the example, the reported bytes are
                        ' 102400, 204800 and 250000.
                        evt.SetBytesSoFar(fileSize - bytesLeft)
                        feedback_.UpdateStatus(evt)
                    Catch ex As Exception
                        ' Vital that we blow past any exceptions that arise while prompting the user 
                        ' to ensure our file transfer completes
                    End Try
                End If
            Loop While Not (bytesLeft = 0) And Not (evt.Halted)
            ' This closes the upload stream on the normal path; the Catch block closes it when an
            ' exception comes first.
            fs.Close()

            ' Bytes remaining after the loop means the monitor halted the transfer. The server is
            ' told to discard the temporary upload, with tempFileId set on the command element
            ' itself.
            If bytesLeft > 0 Then
                ' Upload canceled or prematurely truncated
                cmd = CreateCommandDocument("cancelFileUpload", "4")
                cmd.SetAttribute("tempFileId", tempFileId.ToString)
                ExecuteAndIfNecessaryTraceCommand("Cancelling file upload", cmd.OwnerDocument)
            ElseIf ret IsNot Nothing Then
                ' Normal termination, let's set the parent object's FileId and clear()
                ' its update flags from the open() other than for description, which got set
                ' with the creation and is reset in the ClearUpdatesFlags() method of AttachedFile
                Dim progressElem As XmlElement = GetChildElementIfThere(ret.DocumentElement, _
                                                                        "continueFileUpload/progress")
                ' The permanent file id is read from the progress element of the last continue
                ' reply.
                Dim newFileId As Integer = CInt(progressElem.GetAttribute("fileId"))
                jtFile_.SetAttachedFileId(newFileId)
                ' Flags are cleared only after the id is stored, so a failed upload leaves them
                ' set for a retry.
                jtFile_.ClearUpdateFlags()
            End If

            ' The closing status event uses the three-argument form with True when bytes remain,
            ' and the single-argument total-size form when the transfer completed.
            If feedback_ IsNot Nothing Then
                Try
                    If bytesLeft > 0 Then
                        feedback_.UpdateStatus(New FileTransferProgressEvent(fileSize - bytesLeft, fileSize, True))
                    Else
                        feedback_.UpdateStatus(New FileTransferProgressEvent(fileSize))
                    End If
                Catch ex As Exception
                    ' Vital that we blow past any exceptions that arise while prompting the user 
                    ' to ensure our file transfer completes
                End Try
            End If

        Catch ex As Exception
            ' The upload stream is closed before reporting, so the file is not held open while the
            ' exception travels up.
            If fs IsNot Nothing Then fs.Close()
            Try
                ' The exception goes to the monitor along with the bytes sent so far. If feedback_
                ' is Nothing, this call throws and the inner Catch absorbs it.
                feedback_.UpdateStatus(New FileTransferProgressEvent(fileSize - bytesLeft, fileSize, ex))
            Catch ex2 As Exception
                ' Vital that we blow past any exceptions that arise while prompting the user 
                ' to ensure our file transfer completes
            End Try
            ' With suppressExceptions_ set, the caller learns of the failure only through the
            ' feedback event.
            If (Not suppressExceptions_) Then
                Throw ex
            End If
        End Try

    End Sub

#End Region ' File commands

#Region "Custom List of Values field commands"

    ''' <summary>
    ''' Queries the list-of-values entries for one custom field type and asks for four child fields.
    ''' Each customFieldValue in the reply becomes a CustomLOVFieldValue. If the reply has no
    ''' matching nodes, the result is an empty list.
    ''' </summary>
    Public Function GetCustomLOVFieldValues(ByVal customFieldId_ As Integer) As List(Of CustomLOVFieldValue)
        ValidateConnected()

        Dim retVal As New List(Of CustomLOVFieldValue)
        Dim cmd As XmlElement = CreateCommandDocument("customLOVFieldValueQuery", "4")
        AppendElement(AppendElement(cmd, "filter"), "customFieldType").SetAttribute("id", customFieldId_.ToString)
        Dim fields As XmlElement = AppendElement(cmd, "include")
        AppendElements(fields, New String() {"value", "isInactive", "displayColor", "seqNum"})

        Dim ret As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Custom LOV field query", cmd.OwnerDocument)
        ' The XPath is relative to the reply's root element, so the command name appears as its
        ' first step.
        Dim nodes As XmlNodeList = ret.DocumentElement.SelectNodes("customLOVFieldValueQuery/customFieldType/customFieldValue")


        For Each node As XmlElement In nodes
            Dim fvId As Integer = CInt(node.GetAttribute("id"))
            ' Only the exact text "1" counts as inactive; "0", "" or a missing attribute all give
            ' False.
            Dim fvIsInactive As Boolean = ("1" = node.GetAttribute("isInactive"))
            ' A missing value or displayColor child becomes an empty string, not Nothing.
            Dim fvValue As String = GetTextOfChildIfThere(node, "value", "")
            Dim fvDisplayColor As String = GetTextOfChildIfThere(node, "displayColor", "")
            Dim fvSeqNumber As Integer? = Nothing
            ' seqNum stays Nothing when the attribute is absent, so entries without a sequence
            ' number can be told apart from entries numbered 0.
            If (node.HasAttribute("seqNum")) Then fvSeqNumber = CInt(node.GetAttribute("seqNum"))
            retVal.Add(New CustomLOVFieldValue(fvId, fvValue, fvIsInactive, fvDisplayColor, fvSeqNumber))
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Works like GetCustomLOVFieldValues, but uses the form-template command, the
    ''' formTemplateFieldType filter and formTemplateFieldValue result nodes.
    ''' </summary>
    Public Function GetFormTemplateLOVFieldValues(ByVal formTemplateFieldId_ As Integer) As List(Of FormTemplateLOVFieldValue)
        ValidateConnected()

        Dim retVal As New List(Of FormTemplateLOVFieldValue)
        Dim cmd As XmlElement = CreateCommandDocument("formTemplateLOVFieldValueQuery", "4")
        AppendElement(AppendElement(cmd, "filter"), "formTemplateFieldType").SetAttribute("id", formTemplateFieldId_.ToString)
        Dim fields As XmlElement = AppendElement(cmd, "include")
        AppendElements(fields, New String() {"value", "isInactive", "seqNum", "displayColor"})

        Dim ret As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Form Template LOV field query", cmd.OwnerDocument)
        Dim nodes As XmlNodeList = ret.DocumentElement.SelectNodes("formTemplateLOVFieldValueQuery/formTemplateFieldType/formTemplateFieldValue")


        For Each node As XmlElement In nodes
            Dim fvId As Integer = CInt(node.GetAttribute("id"))
            Dim fvIsInactive As Boolean = ("1" = node.GetAttribute("isInactive"))
            Dim fvValue As String = GetTextOfChildIfThere(node, "value", "")
            Dim fvDisplayColor As String = GetTextOfChildIfThere(node, "displayColor", "")
            Dim fvSeqNumber As Integer? = Nothing
            If (node.HasAttribute("seqNum")) Then fvSeqNumber = CInt(node.GetAttribute("seqNum"))
            retVal.Add(New FormTemplateLOVFieldValue(fvId, fvValue, fvIsInactive, fvDisplayColor, fvSeqNumber))
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Each id becomes a formTemplateFieldValue child of the field type element, in the order the
    ''' enumerable yields them.
    ''' </summary>
    Public Sub ReorderFormTemplateLOVFieldValues(ByVal formTemplateFieldId_ As Integer, ByVal fieldValueIds_ As IEnumerable(Of Integer))
        ValidateConnected()

        Dim cmd As XmlElement = CreateCommandDocument("formTemplateLOVFieldValueReorder", "4")
        Dim fieldTypeElem As XmlElement = AppendElement(cmd, "formTemplateFieldType")
        fieldTypeElem.SetAttribute("id", formTemplateFieldId_.ToString)

        For Each fieldValueId As Integer In fieldValueIds_
            AppendElement(fieldTypeElem, "formTemplateFieldValue").SetAttribute("id", fieldValueId.ToString)
        Next

        ' "*" matches any child element; with no ids there are none, and no command is sent.
        If fieldTypeElem.SelectSingleNode("*") IsNot Nothing Then
            ' If we actually have something to update
            ExecuteAndIfNecessaryTraceCommand("Form Template List of Values field reorder", cmd.OwnerDocument)
        End If
    End Sub

#End Region

#Region "Account Custom Field Types Methods"

    ''' <summary>
    ''' Each custom-field-type getter passes an entity name and a creator object to
    ''' GetCustomFieldTypes, which builds the typed results. The last argument is Nothing, while the
    ''' process overload of GetCustomJobFieldTypes passes an array.
    ''' </summary>
    Public Function GetCustomAccountFieldTypes(ByVal includeInactive_ As Boolean) As List(Of AccountCustomFieldType)
        Return GetCustomFieldTypes(Of AccountCustomFieldType)("account", includeInactive_, New AccountCustomFieldTypeCreator, Nothing)
    End Function

#End Region 'Account Custom Field Types Methods

#Region "Job Custom Field Types Methods"

    Public Function GetCustomJobFieldTypes(ByVal includeInactive_ As Boolean) As List(Of JobCustomFieldType)
        Return GetCustomFieldTypes(Of JobCustomFieldType)("job", includeInactive_, New JobCustomFieldTypeCreator, Nothing)
    End Function

    ''' <summary>
    ''' The single process id is wrapped in a one-element array to fit the shared helper's
    ''' parameter.
    ''' </summary>
    Public Function GetCustomJobFieldTypes(ByVal includeInactive_ As Boolean, ByVal processId_ As Integer) As List(Of JobCustomFieldType)
        Return GetCustomFieldTypes(Of JobCustomFieldType)("job", includeInactive_, New JobCustomFieldTypeCreator, New Integer() {processId_})
    End Function

#End Region 'Job Custom Field Types Methods

#Region "Quote Custom Field Types Methods"

    ''' <summary>
    ''' Declared Friend, so quote field types can be fetched only from inside this assembly.
    ''' </summary>
    Friend Function GetCustomQuoteFieldTypes(ByVal includeInactive_ As Boolean) As List(Of QuoteCustomFieldType)
        Return GetCustomFieldTypes(Of QuoteCustomFieldType)("quote", includeInactive_, New QuoteCustomFieldTypeCreator, Nothing)
    End Function

#End Region 'Quote Custom Field Types Methods

#Region "JobActivity Custom Field Types Methods"

    Public Function GetCustomJobActivityFieldTypes(ByVal includeInactive_ As Boolean) As List(Of JobActivityCustomFieldType)
        Return GetCustomFieldTypes(Of JobActivityCustomFieldType)("jobActivity", includeInactive_, New JobActivityCustomFieldTypeCreator, Nothing)
    End Function

#End Region 'JobActivity Custom Field Types Methods

#Region "PurchaseOrder Custom Field Types Methods"

    Public Function GetCustomPurchaseOrderFieldTypes(ByVal includeInactive_ As Boolean) As List(Of PurchaseOrderCustomFieldType)
        Return GetCustomFieldTypes(Of PurchaseOrderCustomFieldType)("purchaseOrder", includeInactive_, New PurchaseOrderCustomFieldTypeCreator, Nothing)
    End Function

#End Region 'PurchaseOrder Custom Field Types Methods

#Region "File Custom Field Types Methods"

    Public Function GetCustomFileFieldTypes(ByVal includeInactive_ As Boolean) As List(Of FileCustomFieldType)
        Return GetCustomFieldTypes(Of FileCustomFieldType)("file", includeInactive_, New FileCustomFieldTypeCreator, Nothing)
    End Function

#End Region ' File Custom Field Types Methods

#Region "Serial Number Custom Field Types Methods"

    Public Function GetCustomSerialNumberFieldTypes(ByVal includeInactive_ As Boolean) As List(Of SerialNumberCustomFieldType)
        Return GetCustomFieldTypes(Of SerialNumberCustomFieldType)("serialNumber", includeInactive_, New SerialNumberCustomFieldTypeCreator, Nothing)
    End Function

#End Region ' Serial Number Custom Field Types Methods

#Region "Supplier Custom Field Types Methods"

    Public Function GetCustomSupplierFieldTypes(ByVal includeInactive_ As Boolean) As List(Of SupplierCustomFieldType)
        Return GetCustomFieldTypes(Of SupplierCustomFieldType)("supplier", includeInactive_, New SupplierCustomFieldTypeCreator, Nothing)
    End Function

#End Region ' Supplier Custom Field Types Methods

#End Region

#Region "Private Methods"


#Region "Common object writing code"

    ''' <summary>
    ''' The assignees element is always written; a Nothing container produces an empty element. On
    ''' update, that happens when ModifiedAssignees is set and Assignees is Nothing.
    ''' </summary>
    Private Sub AppendAssigneesForCreateOrUpdate(ByVal parent_ As XmlNode, ByVal assignees_ As AssigneeContainer)
        Dim assigneesElem As XmlElement = AppendElement(parent_, "assignees")
        If (assignees_ IsNot Nothing) Then
            For Each assignee As Assignee In assignees_
                AppendElement(assigneesElem, "assignee").SetAttribute("id", assignee.AssigneeId.ToString)
            Next
        End If
    End Sub

#End Region ' Common object writing code


#Region "Job Activity Set Commands"

    ' Note that if you try to call CreateJobActivitySeriesMember() to create
    ' a job activity in a nonexistent series, JT web may throw an error message
    ' because you have no way of knowing before calling this method what the
    ' status of the series is.
    Public Function CreateJobActivity(ByVal jobActivity_ As JobActivity) As Integer
        ' jactNoSeries matches no case in the private overload's Select, so no jobActivitySeries
        ' element is written.
        Return CreateJobActivity(jobActivity_, JobActivityCreationType_Enum.jactNoSeries)
    End Function

    Public Function CreateJobActivitySeriesMember(ByVal jobActivity_ As JobActivity, ByVal existingJobActivitySeriesId_ As Integer) As Integer
        ' A series id of 0 is used only by the new-series path below; here the caller's id is sent
        ' inside an existing element.
        Return CreateJobActivity(jobActivity_, JobActivityCreationType_Enum.jactExistingSeries, existingJobActivitySeriesId_)
    End Function

    Public Function CreateJobActivitySeries(ByVal jobActivity_ As JobActivity, ByVal newSeriesLength_ As Integer, Optional ByVal newSeriesName_ As String = "") As Integer
        Return CreateJobActivity(jobActivity_, JobActivityCreationType_Enum.jactNewSeries, 0, newSeriesLength_, newSeriesName_)
    End Function

    ''' <summary>
    ''' Writes the job id and activity fields, then custom fields, assignees, phases and the series
    ''' choice. It reads the new id from the reply, stores it on the object, clears its flags and
    ''' returns the id. Unlike the update, every core field is written without checking modified
    ''' flags.
    ''' </summary>
    Private Function CreateJobActivity(ByVal jobActivity_ As JobActivity, _
                                       ByVal creationType_ As JobActivityCreationType_Enum, _
                                       Optional ByVal existingSeriesId_ As Integer = 0, _
                                       Optional ByVal newSeriesLength_ As Integer = 0, _
                                       Optional ByVal newSeriesName_ As String = "") As Integer
        Dim cmd As XmlElement = CreateCommandDocument("jobActivityCreate", "4")

        Dim jobElem As XmlElement = AppendElement(cmd, "job")
        jobElem.SetAttribute("id", jobActivity_.JobId.ToString)

        Dim jobActivityElem As XmlElement = AppendElement(jobElem, "jobActivity")
        AppendElement(jobActivityElem, "activityType").SetAttribute("id", jobActivity_.JobActivityTypeId.ToString)
        AppendElement(jobActivityElem, "status").SetAttribute("id", jobActivity_.JobActivityStatusId.ToString)
        ' Times use the 24-hour "HH:mm" pattern, so 2:30 PM is sent as "14:30". The duration is
        ' formatted the same way, so it is sent as hours and minutes.
        AppendObjectAsTextElement(jobActivityElem, "startDate", Format(jobActivity_.StartDate, "yyyy-MM-dd"), False)
        AppendObjectAsTextElement(jobActivityElem, "schedTime", Format(jobActivity_.ScheduledTime, "HH:mm"), False)
        AppendObjectAsTextElement(jobActivityElem, "duration", Format(jobActivity_.ScheduledDuration, "HH:mm"), False)
        AppendObjectAsTextElement(jobActivityElem, "notes", jobActivity_.Notes, False)
        AddCustomFieldsUpdateOrCreationElement(jobActivityElem, jobActivity_.CustomFieldValues, "jobActivity")
        If jobActivity_.Assignees IsNot Nothing Then
            AppendAssigneesForCreateOrUpdate(jobActivityElem, jobActivity_.Assignees)
        End If
        If jobActivity_.JobPhases IsNot Nothing Then
            ' No force flag is passed here, so the phases element appears only when the container
            ' reports Modified.
            AppendJobPhasesForCreateOrUpdate(jobActivityElem, jobActivity_.JobPhases)
        End If
        Select Case creationType_
            Case JobActivityCreationType_Enum.jactExistingSeries
                AppendElement(AppendElement(jobActivityElem, "jobActivitySeries"), "existing").SetAttribute("id", existingSeriesId_.ToString)

            Case JobActivityCreationType_Enum.jactNewSeries
                Dim parentElem As XmlElement = AppendElement(jobActivityElem, "jobActivitySeries")
                Dim innerElem As XmlElement = AppendElement(parentElem, "new")
                ' A new series carries its length as dayCount; the name is added through
                ' AppendTextElementIfIsValue.
                innerElem.SetAttribute("dayCount", newSeriesLength_.ToString)
                AppendTextElementIfIsValue(innerElem, "name", newSeriesName_)
        End Select

        ' Execute command and handle response
        Dim ret As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Job Activity create", cmd.OwnerDocument)

        ' The new id sits on the jobActivity element nested under job in the reply.
        Dim writtenJobActivityElem As XmlElement = CType(ret.DocumentElement.SelectSingleNode("jobActivityCreate/job/jobActivity"), XmlElement)
        jobActivity_.SetJobActivityId(CInt(writtenJobActivityElem.GetAttribute("id")))
        jobActivity_.ClearUpdateFlags()
        ' The returned id is read back from the object, so it matches what SetJobActivityId
        ' stored.
        Return jobActivity_.JobActivityId
    End Function


    Public Sub UpdateJobActivity(ByVal jobActivity_ As JobActivity)
        UpdateJobActivity(jobActivity_, JobActivityUpdateType_Enum.jautNoSeriesChanges)
    End Sub

    Public Sub UpdateJobActivityAndCreateSeries(ByVal jobActivity_ As JobActivity, ByVal seriesLength_ As Integer, Optional ByVal seriesName_ As String = "")
        UpdateJobActivity(jobActivity_, JobActivityUpdateType_Enum.jautNewSeries, seriesLength_, seriesName_)
    End Sub

    Public Sub UpdateJobActivityAndRemoveFromSeries(ByVal jobActivity_ As JobActivity)
        UpdateJobActivity(jobActivity_, JobActivityUpdateType_Enum.jautRemoveFromSeries)
    End Sub

    Public Sub UpdateJobActivityAndAttachToSeries(ByVal jobActivity_ As JobActivity, ByVal jobActivitySeriesId_ As Integer)
        ' The named argument skips dayCount_ and newSeriesName_, leaving them at 0 and "".
        UpdateJobActivity(jobActivity_, JobActivityUpdateType_Enum.jautExistingSeries, existingSeriesId_:=jobActivitySeriesId_)
    End Sub

    Public Sub UpdateJobActivityAndExtendCurrentSeries(ByVal jobActivity_ As JobActivity, ByVal additionalDays_ As Integer)
        ' additionalDays_ travels as dayCount_ and is written as additionalDayCount on an
        ' extension element.
        UpdateJobActivity(jobActivity_, JobActivityUpdateType_Enum.jautExtendSeries, additionalDays_)
    End Sub

    ''' <summary>
    ''' Only fields whose modified flags are set are written, followed by custom fields, assignees,
    ''' phases and the series change. If the command throws, ClearUpdateFlags is never reached, so a
    ''' retry resends the same fields.
    ''' </summary>
    Private Sub UpdateJobActivity(ByVal jobActivity_ As JobActivity, _
                                  ByVal seriesUpdateType_ As JobActivityUpdateType_Enum, _
                                  Optional ByVal dayCount_ As Integer = 0, _
                                  Optional ByVal newSeriesName_ As String = "", _
                                  Optional ByVal existingSeriesId_ As Integer = 0)

        Dim cmd As XmlElement = CreateCommandDocument("jobActivityUpdate", "4")
        Dim jobActivityElem As XmlElement = AppendElement(cmd, "jobActivity")
        jobActivityElem.SetAttribute("id", jobActivity_.JobActivityId.ToString)

        'children of jobActivity should be listed alphabetically
        If (jobActivity_.ModifiedJobActivityStatus) Then AppendElement(jobActivityElem, "status").SetAttribute("id", jobActivity_.JobActivityStatusId.ToString)
        If (jobActivity_.ModifiedStartDate) Then AppendObjectAsTextElement(jobActivityElem, "startDate", Format(jobActivity_.StartDate, "yyyy-MM-dd"), True)
        If (jobActivity_.ModifiedScheduledTime) Then AppendObjectAsTextElement(jobActivityElem, "schedTime", Format(jobActivity_.ScheduledTime, "HH:mm"), True)
        If (jobActivity_.ModifiedScheduledDuration) Then AppendObjectAsTextElement(jobActivityElem, "duration", Format(jobActivity_.ScheduledDuration, "HH:mm"), True)
        If (jobActivity_.ModifiedNotes) Then AppendObjectAsTextElement(jobActivityElem, "notes", jobActivity_.Notes, True)

        'custom field values come next
        AddCustomFieldsUpdateOrCreationElement(jobActivityElem, jobActivity_.CustomFieldValues, "jobActivity")

        'then assignees and job phases
        If (jobActivity_.ModifiedAssignees) Then AppendAssigneesForCreateOrUpdate(jobActivityElem, jobActivity_.Assignees)
        ' JobPhases is read here without a Nothing check, so it must be present on activities
        ' passed to any update.
        If (jobActivity_.JobPhases.Modified) Then AppendJobPhasesForCreateOrUpdate(jobActivityElem, jobActivity_.JobPhases)

        Select Case seriesUpdateType_
            Case JobActivityUpdateType_Enum.jautExistingSeries
                ' The existing-series id is sent as an attribute on an existing element.
                AppendElement(AppendElement(jobActivityElem, "jobActivitySeries"), "existing").SetAttribute("id", existingSeriesId_.ToString)

            Case JobActivityUpdateType_Enum.jautExtendSeries
                AppendElement(AppendElement(jobActivityElem, "jobActivitySeries"), "extension").SetAttribute("additionalDayCount", dayCount_.ToString)

            Case JobActivityUpdateType_Enum.jautNewSeries
                ' The name element is appended before the dayCount attribute is set; attributes do
                ' not change child element order.
                Dim newElem As XmlElement = AppendElement(AppendElement(jobActivityElem, "jobActivitySeries"), "new")
                AppendTextElementIfIsValue(newElem, "name", newSeriesName_)
                newElem.SetAttribute("dayCount", dayCount_.ToString)

            Case JobActivityUpdateType_Enum.jautRemoveFromSeries
                ' An empty none element under jobActivitySeries asks for the activity to be taken
                ' out of its series.
                AppendElement(AppendElement(jobActivityElem, "jobActivitySeries"), "none")

            Case JobActivityUpdateType_Enum.jautNoSeriesChanges
                'no additional changes are necessary

        End Select

        ' Execute command and handle response
        ' Sadly there is no documentation on the structure of the return doc for
        ' update and there is nothing of use to us anyway, so we ignore it.
        ExecuteAndIfNecessaryTraceCommand("Job Activity update", cmd.OwnerDocument)

        ' Flags are cleared only after the update command returns.
        jobActivity_.ClearUpdateFlags()
    End Sub

    ''' <summary>
    ''' With forceIncludeJobPhasesElement_ set, a jobPhases element is always written, and it is
    ''' empty when the container is Nothing. Otherwise the element appears only for a non-Nothing
    ''' container whose Modified flag is set.
    ''' </summary>
    Private Sub AppendJobPhasesForCreateOrUpdate(ByVal parentElement_ As XmlElement, ByVal jobPhases_ As JobPhaseContainer, Optional ByVal forceIncludeJobPhasesElement_ As Boolean = False)

        ' optional parameter determines whether we include the job phases node at all
        If Not forceIncludeJobPhasesElement_ AndAlso jobPhases_ IsNot Nothing Then
            ' The parameter is reused as the local decision: it becomes True only through the
            ' container's Modified flag.
            forceIncludeJobPhasesElement_ = jobPhases_.Modified
        End If

        If forceIncludeJobPhasesElement_ Then
            Dim jobPhasesElem As XmlElement = AppendElement(parentElement_, "jobPhases")
            If (jobPhases_ IsNot Nothing) Then
                ' All replaces the phase list with all="1", and no jobPhase children are written.
                If jobPhases_.All Then
                    ' when All is set, add the all attribute
                    jobPhasesElem.SetAttribute("all", "1")
                Else
                    ' add a node for each phase
                    For Each jobPhase As JobPhase In jobPhases_
                        Dim selectedPhase As XmlElement = AppendElement(jobPhasesElem, "jobPhase")
                        selectedPhase.SetAttribute("id", jobPhase.JobPhaseId.ToString)
                    Next
                End If
            End If
        End If
    End Sub

#End Region ' Job Activity commands

#Region "Job Phase Commands"

    ''' <summary>
    ''' The job id goes in as an attribute and the name as a text element. The new id is read from
    ''' jobPhaseCreate/jobPhase, stored, and returned after the flags are cleared.
    ''' </summary>
    Public Function CreateJobPhase(ByVal jobPhase_ As JobPhase) As Integer
        ValidateConnected()

        Dim cmd As XmlElement = CreateCommandDocument("jobPhaseCreate", "4")
        Dim jobPhaseElem As XmlElement = AppendElement(cmd, "jobPhase")
        jobPhaseElem.SetAttribute("jobId", jobPhase_.JobId.ToString)
        AppendObjectAsTextElement(jobPhaseElem, "name", jobPhase_.JobPhaseName, True)

        Dim ret As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Job Phase create", cmd.OwnerDocument)
        Dim jobPhaseResultElem As XmlElement = CType(ret.DocumentElement.SelectSingleNode("jobPhaseCreate/jobPhase"), XmlElement)
        jobPhase_.SetJobPhaseId(CInt(jobPhaseResultElem.GetAttribute("id")))
        jobPhase_.ClearUpdateFlags()
        Return jobPhase_.JobPhaseId
    End Function

    ''' <summary>
    ''' Only the phase id is sent, and the reply is not examined.
    ''' </summary>
    Public Sub DeleteJobPhase(ByVal jobPhaseId_ As Integer)
        ValidateConnected()

        Dim cmd As XmlElement = CreateCommandDocument("jobPhaseDelete", "4")
        Dim jobPhaseElem As XmlElement = AppendElement(cmd, "jobPhase")
        jobPhaseElem.SetAttribute("id", jobPhaseId_.ToString)
        ExecuteAndIfNecessaryTraceCommand("Job Phase delete", cmd.OwnerDocument)
    End Sub

    ''' <summary>
    ''' If the name was not modified, the command carries only the id. The flags are still cleared
    ''' once the command returns.
    ''' </summary>
    Public Sub UpdateJobPhase(ByVal jobPhase_ As JobPhase)
        ValidateConnected()

        Dim cmd As XmlElement = CreateCommandDocument("jobPhaseUpdate", "4")
        Dim jobPhaseElem As XmlElement = AppendElement(cmd, "jobPhase")
        jobPhaseElem.SetAttribute("id", jobPhase_.JobPhaseId.ToString)
        If jobPhase_.ModifiedJobPhaseName Then AppendObjectAsTextElement(jobPhaseElem, "name", jobPhase_.JobPhaseName, True)
        ExecuteAndIfNecessaryTraceCommand("Job Phase update", cmd.OwnerDocument)
        jobPhase_.ClearUpdateFlags()
    End Sub

    ''' <summary>
    ''' The ids go directly under the command element, in enumeration order.
    ''' </summary>
    Public Sub ReorderJobPhases(ByVal jobPhaseIds_ As IEnumerable(Of Integer))
        ValidateConnected()

        Dim cmd As XmlElement = CreateCommandDocument("jobPhaseReorder", "4")

        For Each jobPhaseId As Integer In jobPhaseIds_
            AppendElement(cmd, "jobPhase").SetAttribute("id", jobPhaseId.ToString)
        Next

        ' An empty id list leaves cmd with no child elements, so no command is sent.
        If cmd.SelectSingleNode("*") IsNot Nothing Then
            ' If we actually have something to update
            ExecuteAndIfNecessaryTraceCommand("Job Phase reorder", cmd.OwnerDocument)
        End If
    End Sub

#End Region ' Job Phase Commands

#Region " Assignee Commands "
    ''' <summary>
    ''' Works like ReorderJobPhases, with assignee elements and the assigneeReorder command.
    ''' </summary>
    Public Sub ReorderAssignees(ByVal assigneeIds_ As IEnumerable(Of Integer))
        ValidateConnected()

        Dim cmd As XmlElement = CreateCommandDocument("assigneeReorder", "4")

        For Each assigneeId As Integer In assigneeIds_
            AppendElement(cmd, "assignee").SetAttribute("id", assigneeId.ToString)
        Next

        ' "*" finds any appended assignee element; with none, no server call is made.
        If cmd.SelectSingleNode("*") IsNot Nothing Then
            ' If we actually have something to update
            ExecuteAndIfNecessaryTraceCommand("Assignee reorder", cmd.OwnerDocument)
        End If
    End Sub
#End Region ' Assignee Commands
#End Region ' Private methods
End Class
