''' <summary>
''' Job activities, their series, activity types and statuses, and assignees.
''' </summary>
Public Class JobActivityTests

    <Fact>
    Public Sub ActivityRoundTripsWithAssigneesPhasesStatusAndCustomFields()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim jobId As Integer = NewJob(connection)
        Dim phase As New JobPhase(jobId, "Install")
        connection.CreateJobPhase(phase)
        Dim ann As New Assignee(Unique("Ann"))
        Dim bob As New Assignee(Unique("Bob"))
        connection.CreateAssignee(ann)
        connection.CreateAssignee(bob)

        ' The reads below expect type 28 to come back named Install and status 26 named Scheduled.
        Dim activity As New JobActivity(jobId, 28, 26)
        activity.StartDate = New Date(2024, 5, 6)
        ' Time and duration ride in Date values on a fixed base day. Only TimeOfDay is compared on
        ' read, so just 14:30 and 1:30 matter.
        activity.ScheduledTime = New Date(1900, 1, 1, 14, 30, 0)
        activity.ScheduledDuration = New Date(1900, 1, 1, 1, 30, 0)
        activity.Notes = "Bring the saw"
        activity.Assignees.AddAssignee(ann.AssigneeId)
        activity.Assignees.AddAssignee(bob.AssigneeId)
        ' A phase is attached by id alone, and its name is filled in from the server on read.
        activity.JobPhases.Add(New JobPhase(phase.JobPhaseId))
        activity.CustomFieldValues.SetFieldValue(39, "Two people")
        ' CreateJobActivity returns the new id, which the rest of the test uses to read, update
        ' and delete.
        Dim activityId As Integer = connection.CreateJobActivity(activity)
        Dim measure As New JobActivity(jobId, 29, 25)
        ' The second activity sets the All flag instead of adding phases. The list read below
        ' checks that the flag survives.
        measure.JobPhases.All = True
        connection.CreateJobActivity(measure)

        ' Every read here that checks JobActivitySeriesMember passes True as its last argument. A
        ' plain created activity belongs to no series, so the member is Nothing.
        Dim read As JobActivity = connection.GetJobActivity(activityId, True, True)
        Assert.Equal(jobId, read.JobId)
        Assert.Equal(28, read.JobActivityTypeId)
        Assert.Equal("Install", read.JobActivityTypeName)
        Assert.Equal(26, read.JobActivityStatusId)
        Assert.Equal("Scheduled", read.JobActivityStatusName)
        Assert.Equal(New Date(2024, 5, 6), read.StartDate.Value)
        Assert.Equal(New TimeSpan(14, 30, 0), read.ScheduledTime.Value.TimeOfDay)
        Assert.Equal(New TimeSpan(1, 30, 0), read.ScheduledDuration.Value.TimeOfDay)
        Assert.Equal("Bring the saw", read.Notes)
        Assert.Equal({ann.AssigneeName, bob.AssigneeName}, read.Assignees.Select(Function(a) a.AssigneeName))
        Assert.Equal("Install", Assert.Single(read.JobPhases).JobPhaseName)
        Assert.Equal("Two people", read.CustomFieldValues.GetFieldValue(39))
        Assert.Null(read.JobActivitySeriesMember)

        Dim activities As List(Of JobActivity) = connection.GetJobActivities(jobId, True, False)
        ' The job's list is expected in creation order, the first activity before measure.
        Assert.Equal({28, 29}, activities.Select(Function(a) a.JobActivityTypeId))
        Assert.True(activities(1).JobPhases.All)

        ' Status 27 reads back as Done.
        read.JobActivityStatusId = 27
        read.Notes = "Done"
        ' Replacing the container, rather than removing Ann from it, leaves Bob as the only
        ' assignee. StartDate, left untouched, keeps its value through the update.
        read.Assignees = New AssigneeContainer()
        read.Assignees.AddAssignee(bob.AssigneeId)
        connection.UpdateJobActivity(read)
        Dim updated As JobActivity = connection.GetJobActivity(activityId, True, False)
        Assert.Equal("Done", updated.JobActivityStatusName)
        Assert.Equal("Done", updated.Notes)
        Assert.Equal(bob.AssigneeId, Assert.Single(updated.Assignees).AssigneeId)
        Assert.Equal(New Date(2024, 5, 6), updated.StartDate.Value)
        ' Phases still to be created, id 0 each, beside a read one leave lookups by id working.
        updated.JobPhases.Add(New JobPhase(jobId, "Template"))
        updated.JobPhases.Add(New JobPhase(jobId, "Fabricate"))
        ' Item takes a phase id, not a position, and must still find the read phase beside the two
        ' new ones.
        Assert.Equal("Install", updated.JobPhases.Item(phase.JobPhaseId).JobPhaseName)

        connection.DeleteJobActivity(activityId)
        ' After delete the get returns Nothing and the job lists only type 29. Updating the stale
        ' read object then raises an APIException whose code marks a non-existent object.
        Assert.Null(connection.GetJobActivity(activityId, False, False))
        Assert.Equal({29}, connection.GetJobActivities(jobId, False, False).Select(Function(a) a.JobActivityTypeId))
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.UpdateJobActivity(read)).APIErrorCode)
    End Sub

    <Fact>
    Public Sub SeriesAreCreatedJoinedReorderedExtendedLeftAndDeleted()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim jobId As Integer = NewJob(connection)
        Dim first As New JobActivity(jobId, 28, 26)
        ' CreateJobActivitySeries creates the first activity and a three-long series, and returns
        ' the activity id. SeriesOf turns that id into the series id.
        Dim seriesId As Integer = SeriesOf(connection, connection.CreateJobActivitySeries(first, 3, "Install days"))
        Dim second As New JobActivity(jobId, 28, 26)
        ' Joining a second activity appends it, so it reads back with SeqNum 2.
        connection.CreateJobActivitySeriesMember(second, seriesId)

        Dim series As JobActivitySeries = connection.GetJobActivitySeries(seriesId)
        Assert.Equal("Install days", series.JobActivitySeriesName)
        Assert.Equal(jobId, series.JobId)
        Assert.Equal("Install", series.ActivityTypeName)
        Assert.Equal(3, series.Length)
        ' A series made without naming days reports WeekDays.
        Assert.Equal(JobActivitySeries.WorkDays_Enum.WeekDays, series.WorkDays)
        Assert.Equal({first.JobActivityId, second.JobActivityId}, connection.GetJobActivitiesForSeries(seriesId, False, True).Select(Function(a) a.JobActivityId))
        Assert.Equal(2, connection.GetJobActivity(second.JobActivityId, False, True).JobActivitySeriesMember.SeqNum)

        series.JobActivitySeriesName = "Install week"
        ' WorkDays is a flag set, so days combine with Or. DisplayableWorkDays later lists them in
        ' week order joined by the given separator.
        series.WorkDays = JobActivitySeries.WorkDays_Enum.Monday Or JobActivitySeries.WorkDays_Enum.Wednesday Or JobActivitySeries.WorkDays_Enum.Saturday
        series.ScheduledTime = New Date(1900, 1, 1, 8, 30, 0)
        connection.UpdateJobActivitySeries(series)
        ' After reordering, second comes first, so first becomes member 2.
        connection.ReorderJobActivitiesInSeries(seriesId, {second.JobActivityId, first.JobActivityId})
        ' Extending by 2 takes the length from 3 to 5, and both the series and the member report
        ' 5.
        connection.UpdateJobActivityAndExtendCurrentSeries(first, 2)
        Dim changed As JobActivitySeries = connection.GetJobActivitySeries(seriesId)
        Assert.Equal("Install week", changed.JobActivitySeriesName)
        Assert.Equal("Monday/Wednesday/Saturday", JobActivitySeries.DisplayableWorkDays(changed.WorkDays, "/"))
        Assert.Equal(New TimeSpan(8, 30, 0), changed.ScheduledTime.Value.TimeOfDay)
        Assert.Equal(5, changed.Length)
        Dim member As JobActivitySeriesMember = connection.GetJobActivity(first.JobActivityId, False, True).JobActivitySeriesMember
        Assert.Equal(2, member.SeqNum)
        Assert.Equal(5, member.SeriesLength)

        ' Removing an activity from its series clears its member. Attaching it again puts it back
        ' under the same series id.
        connection.UpdateJobActivityAndRemoveFromSeries(second)
        Assert.Null(connection.GetJobActivity(second.JobActivityId, False, True).JobActivitySeriesMember)
        connection.UpdateJobActivityAndAttachToSeries(second, seriesId)
        Assert.Equal(seriesId, connection.GetJobActivity(second.JobActivityId, False, True).JobActivitySeriesMember.SeriesId)
        Dim other As New JobActivity(jobId, 29, 25)
        connection.CreateJobActivity(other)
        ' A loose activity can start its own series, which gets a new id, the given name and
        ' length 2.
        connection.UpdateJobActivityAndCreateSeries(other, 2, "Measure days")
        Dim otherMember As JobActivitySeriesMember = connection.GetJobActivity(other.JobActivityId, False, True).JobActivitySeriesMember
        Assert.NotEqual(seriesId, otherMember.SeriesId)
        Assert.Equal("Measure days", otherMember.SeriesName)
        Assert.Equal(2, otherMember.SeriesLength)

        ' Deleting the series clears it and its member list. The get of first still returns an
        ' activity, now with no series member.
        connection.DeleteJobActivitySeries(seriesId)
        Assert.Null(connection.GetJobActivitySeries(seriesId))
        Assert.Empty(connection.GetJobActivitiesForSeries(seriesId, False, True))
        Assert.Null(connection.GetJobActivity(first.JobActivityId, False, True).JobActivitySeriesMember)
    End Sub

    <Fact>
    Public Sub ActivityTypesByProcessAndStatusesWithTheirMaps()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim types As List(Of JobActivityType) = connection.GetJobActivityTypes()
        ' Single throws unless exactly one type has id 28.
        Dim install As JobActivityType = types.Single(Function(t) t.JobActivityTypeId = 28)
        Assert.Equal("Install", install.JobActivityTypeName)
        Assert.Equal("Install the countertop", install.Description)
        Assert.Equal({1}, install.Processes)
        ' Type 29 belongs to processes 1 and 2, so filtering by process 2 yields only 29 and
        ' leaves out 28.
        Assert.Equal({1, 2}, types.Single(Function(t) t.JobActivityTypeId = 29).Processes)
        Assert.Equal({29}, connection.GetJobActivityTypes(2).Select(Function(t) t.JobActivityTypeId))

        Dim statuses As List(Of JobActivityStatus) = connection.GetJobActivityStatuses()
        ' Statuses are expected in id order.
        Assert.Equal({25, 26, 27}, statuses.Select(Function(s) s.JobActivityStatusId))
        ' The id map and the name map key the same statuses, so either can be used to reach a
        ' status and its type.
        Dim scheduled As JobActivityStatus = connection.GetJobActivityStatusIdMap()(26)
        Assert.Equal("Scheduled", scheduled.JobActivityStatusName)
        Assert.Equal("S", scheduled.Abbreviation)
        Assert.Equal("#3366FF", scheduled.DisplayColor)
        Assert.Equal(2, scheduled.SeqNum)
        Assert.True(scheduled.ValidForAppointments)
        Assert.Equal(JobActivityStatus.JobActivityStatusType_Enum.Active, scheduled.JobActivityStatusType)
        Dim byName As Dictionary(Of String, JobActivityStatus) = connection.GetJobActivityStatusNameMap()
        Assert.Equal(JobActivityStatus.JobActivityStatusType_Enum.AutoSchedule, byName("To schedule").JobActivityStatusType)
        Assert.Equal(JobActivityStatus.JobActivityStatusType_Enum.Complete, byName("Done").JobActivityStatusType)

        ' A Connection given credentials but not made through Connect is expected to fail on
        ' lookups and maps alike.
        Dim offline As New Connection(StandInProcess.Shared.Url, StandInProcess.UserName, StandInProcess.Password)
        Assert.Throws(Of Exception)(Function() offline.GetJobActivityTypes())
        Assert.Throws(Of Exception)(Function() offline.GetJobActivityStatusIdMap())
    End Sub

    <Fact>
    Public Sub AssigneesAreCreatedReadUpdatedReorderedAndDeleted()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim ann As New Assignee(Unique("Ann"))
        ' Ann carries a description and a color, while Bob starts inactive, so the flag is checked
        ' in both directions.
        ann.Description = "Installer"
        ann.DisplayColor = "#FF0000"
        Dim bob As New Assignee(Unique("Bob"))
        bob.IsInactive = True
        connection.CreateAssignee(ann)
        connection.CreateAssignee(bob)

        Dim read As Assignee = connection.GetAssignee(ann.AssigneeId)
        Assert.Equal(ann.AssigneeName, read.AssigneeName)
        Assert.Equal("Installer", read.Description)
        Assert.Equal("#FF0000", read.DisplayColor)
        Assert.False(read.IsInactive)
        ' Filtering by the two ids keeps other assignees on the shared connection out of the
        ' ordered name check.
        Dim mine As List(Of Assignee) = connection.GetAssignees().FindAll(Function(a) a.AssigneeId = ann.AssigneeId OrElse a.AssigneeId = bob.AssigneeId)
        Assert.Equal({ann.AssigneeName, bob.AssigneeName}, mine.Select(Function(a) a.AssigneeName))
        Assert.True(mine(1).IsInactive)

        read.IsInactive = True
        ' An emptied description reads back as an empty string, while the untouched color keeps
        ' its value.
        read.Description = ""
        connection.UpdateAssignee(read)
        bob.IsInactive = False
        connection.UpdateAssignee(bob)
        ' After reordering, Bob has a lower SeqNum than Ann, which the last check compares.
        connection.ReorderAssignees({bob.AssigneeId, ann.AssigneeId})
        Dim updated As Assignee = connection.GetAssignee(ann.AssigneeId)
        Assert.True(updated.IsInactive)
        Assert.Equal("", updated.Description)
        Assert.Equal("#FF0000", updated.DisplayColor)
        Assert.False(connection.GetAssignee(bob.AssigneeId).IsInactive)
        Assert.True(connection.GetAssignee(bob.AssigneeId).SeqNum < updated.SeqNum)

        connection.DeleteAssignee(bob.AssigneeId)
        Assert.Null(connection.GetAssignee(bob.AssigneeId))
        ' A second delete of the same id reports a non-existent object.
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.DeleteAssignee(bob.AssigneeId)).APIErrorCode)
        ' A Connection made from the URL alone cannot create an assignee.
        Assert.Throws(Of Exception)(Function() New Connection(StandInProcess.Shared.Url).CreateAssignee(New Assignee("Offline")))
    End Sub

    <Fact>
    Public Sub MaterialsAreAllocatedByVariantIdOrValuesReadByJobOrActivityAndDeleted()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim jobId As Integer = NewJob(connection)
        Dim install As New JobActivity(jobId, 28, 26)
        Dim measure As New JobActivity(jobId, 29, 26)
        connection.CreateJobActivity(install)
        connection.CreateJobActivity(measure)

        ' Black names variant 20 directly. White names product 19 plus two attribute value ids,
        ' and reads back as variant 21.
        Dim black As New JobActivityMaterial(install.JobActivityId, 20)
        black.PurchaseProductVariantAllocation.Quantity = 2.5D
        Dim white As New JobActivityMaterial(install.JobActivityId, New PurchaseProductVariant(19, {New ProductAttributeValue(17), New ProductAttributeValue(18)}))
        white.PurchaseProductVariantAllocation.Quantity = 1
        ' Both materials are saved in one call inside WithCommaDecimals, which carries the 2.5
        ' quantity.
        WithCommaDecimals(Sub() connection.UpdateJobActivityMaterial({black, white}))
        Dim measured As New JobActivityMaterial(measure.JobActivityId, 20)
        measured.PurchaseProductVariantAllocation.Quantity = 4
        connection.UpdateJobActivityMaterial(measured)

        Dim materials As List(Of JobActivityMaterial) = connection.GetJobActivityMaterialForJob(jobId)
        ' Rows for the whole job are expected with install's two materials before measure's one.
        Assert.Equal({20, 21, 20}, materials.Select(Function(m) m.PurchaseProductVariantId))
        Assert.Equal({2.5D, 1D, 4D}, materials.Select(Function(m) m.PurchaseProductVariantAllocation.Quantity))
        Assert.Equal("Granite slab, White, 2 cm", materials(1).PurchaseProductVariantName)
        Assert.Equal({"Install", "Install", "Measure"}, materials.Select(Function(m) m.JobActivityTypeName))
        Assert.All(materials, Sub(m) Assert.Equal(jobId, m.JobId))
        ' Reads by one activity, by an activity list and by a job list must agree with the job
        ' read: one row for measure and three in all.
        Assert.Equal({measure.JobActivityId}, connection.GetJobActivityMaterialForJobActivity(measure.JobActivityId).Select(Function(m) m.JobActivityId))
        Assert.Equal(3, connection.GetJobActivityMaterialForJobActivities({install.JobActivityId, measure.JobActivityId}).Count)
        Assert.Equal(3, connection.GetJobActivityMaterialForJobs({jobId}).Count)

        ' Attribute values can also be given as type name with value, or type id with value. This
        ' pair resolves to variant 21 as well, as the onMeasure ids show.
        Dim byTypeAndValue As New JobActivityMaterial(measure.JobActivityId, New PurchaseProductVariant(19, {New ProductAttributeValue("Color", "White"), New ProductAttributeValue(15, "2 cm")}))
        byTypeAndValue.PurchaseProductVariantAllocation.Quantity = 3
        measured.PurchaseProductVariantAllocation.Quantity = 6.5D
        ' The allocation array update sets measured from 4 to 6.5 and adds the new variant 21 row
        ' with 3.
        connection.UpdatePurchaseProductVariantAllocations({measured.PurchaseProductVariantAllocation, byTypeAndValue.PurchaseProductVariantAllocation})
        black.PurchaseProductVariantAllocation.Quantity = 5.5D
        WithCommaDecimals(Sub() connection.UpdatePurchaseProductVariantAllocation(black.PurchaseProductVariantAllocation))
        ' Index 0 on install is black, so its quantity must now be 5.5.
        Assert.Equal(5.5D, connection.GetJobActivityMaterialForJobActivity(install.JobActivityId)(0).PurchaseProductVariantAllocation.Quantity)
        Dim onMeasure As List(Of JobActivityMaterial) = WithCommaDecimals(Function() connection.GetJobActivityMaterialForJobActivity(measure.JobActivityId))
        Assert.Equal({20, 21}, onMeasure.Select(Function(m) m.PurchaseProductVariantId))
        Assert.Equal({6.5D, 3D}, onMeasure.Select(Function(m) m.PurchaseProductVariantAllocation.Quantity))

        ' Materials can be deleted as read objects or as new objects carrying only the activity
        ' and variant ids. What remains is white on install and variant 20 on measure, so the job
        ' reads {21, 20}.
        connection.DeleteJobActivityMaterial(black)
        connection.DeleteJobActivityMaterial({New JobActivityMaterial(measure.JobActivityId, 21)})
        Assert.Equal({21, 20}, connection.GetJobActivityMaterialForJob(jobId).Select(Function(m) m.PurchaseProductVariantId))
        ' Deleting the install activity takes its material with it, leaving only measure's rows.
        connection.DeleteJobActivity(install.JobActivityId)
        Assert.Equal({measure.JobActivityId}, connection.GetJobActivityMaterialForJob(jobId).Select(Function(m) m.JobActivityId))
    End Sub

    <Fact>
    Public Sub SerialNumbersAreAllocatedByIdOrNameWithOrWithoutTheirMaterialAndDeleted()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim activity As New JobActivity(NewJob(connection), 28, 26)
        connection.CreateJobActivity(activity)
        ' Three imported serial numbers give ids and names that are used interchangeably below.
        Dim slabs As SerialNumber() = Enumerable.Range(1, 3).Select(Function(i) SerialNumberTests.NewImport(connection, Unique("Slab")).SerialNumber).ToArray()

        Dim material As New JobActivityMaterial(activity.JobActivityId, 20)
        material.PurchaseProductVariantAllocation.Quantity = 1
        ' Serial allocations name a serial number by id or by name, each with its own quantity,
        ' apart from the variant quantity of 1.
        material.AddSerialNumberAllocation(slabs(0).SerialNumberId, 10)
        material.AddSerialNumberAllocation(slabs(1).SerialNumberName, 4.5D)
        connection.UpdateJobActivityMaterial(material)
        Dim read As JobActivityMaterial = Assert.Single(WithCommaDecimals(Function() connection.GetJobActivityMaterialForJobActivity(activity.JobActivityId)))
        Assert.Equal(1D, read.PurchaseProductVariantAllocation.Quantity)
        Assert.Equal({slabs(0).SerialNumberId, slabs(1).SerialNumberId}, read.SerialNumberAllocations.Select(Function(a) a.SerialNumberId))
        Assert.Equal({slabs(0).SerialNumberName, slabs(1).SerialNumberName}, read.SerialNumberAllocations.Select(Function(a) a.SerialNumberName))
        Assert.Equal({10D, 4.5D}, read.SerialNumberAllocations.Select(Function(a) a.Quantity))
        ' Each serial allocation also carries the activity type name.
        Assert.Equal("Install", read.SerialNumberAllocations(1).JobActivityTypeName)

        ' The single update changes slab 0 from 10 to 8.5. The array update changes slab 1 to 3
        ' and adds slab 2 with 2, which gives 8.5, 3 and 2 in read order.
        WithCommaDecimals(Sub() connection.UpdateSerialNumberAllocation(New SerialNumberAllocation(activity.JobActivityId, slabs(0).SerialNumberId, 8.5D)))
        connection.UpdateSerialNumberAllocations({New SerialNumberAllocation(activity.JobActivityId, slabs(2).SerialNumberName, 2), New SerialNumberAllocation(activity.JobActivityId, slabs(1).SerialNumberId, 3)})
        read = Assert.Single(connection.GetJobActivityMaterialForJobActivity(activity.JobActivityId))
        Assert.Equal({8.5D, 3D, 2D}, read.SerialNumberAllocations.Select(Function(a) a.Quantity))

        connection.DeleteSerialNumberAllocation(New SerialNumberAllocation(activity.JobActivityId, slabs(1).SerialNumberId))
        ' Deletes also accept id or name allocations. Once all three are gone, the material row
        ' stays with an empty serial allocation list.
        connection.DeleteSerialNumberAllocations({New SerialNumberAllocation(activity.JobActivityId, slabs(2).SerialNumberName, 0), New SerialNumberAllocation(activity.JobActivityId, slabs(0).SerialNumberId)})
        Assert.Empty(Assert.Single(connection.GetJobActivityMaterialForJobActivity(activity.JobActivityId)).SerialNumberAllocations)
        ' A repeat delete and an update naming an unknown serial number both report a non-existent
        ' object.
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.DeleteSerialNumberAllocation(New SerialNumberAllocation(activity.JobActivityId, slabs(0).SerialNumberId))).APIErrorCode)
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.UpdateSerialNumberAllocation(New SerialNumberAllocation(activity.JobActivityId, Unique("No slab"), 1))).APIErrorCode)

        Dim other As New JobActivity(activity.JobId, 29, 26)
        connection.CreateJobActivity(other)
        ' Allocating a serial number to an activity with no material creates a row for that
        ' serial's variant 20, with variant quantity 0 and serial quantity 5.
        connection.UpdateSerialNumberAllocation(New SerialNumberAllocation(other.JobActivityId, slabs(2).SerialNumberId, 5))
        Dim made As JobActivityMaterial = Assert.Single(connection.GetJobActivityMaterialForJobActivity(other.JobActivityId))
        Assert.Equal(20, made.PurchaseProductVariantId)
        Assert.Equal(0D, made.PurchaseProductVariantAllocation.Quantity)
        Assert.Equal(5D, Assert.Single(made.SerialNumberAllocations).Quantity)
    End Sub

    <Fact>
    Public Sub MaterialRulesMissingKeysUnknownVariantsAndEmptyLists()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim activity As New JobActivity(NewJob(connection), 28, 26)
        connection.CreateJobActivity(activity)
        ' A zero activity id or variant id fails with a plain Exception whose message names the
        ' missing key.
        Assert.Contains("No JobActivityId", Assert.Throws(Of Exception)(Sub() connection.DeleteJobActivityMaterial(New JobActivityMaterial(0, 20))).Message)
        Assert.Contains("No PurchaseProductVariantId", Assert.Throws(Of Exception)(Sub() connection.DeleteJobActivityMaterial(New JobActivityMaterial(activity.JobActivityId, 0))).Message)
        ' A valid pair with no saved material reports a non-existent object.
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.DeleteJobActivityMaterial(New JobActivityMaterial(activity.JobActivityId, 20))).APIErrorCode)
        ' An attribute value that matches no variant reports a non-existent object and leaves the
        ' activity with no material.
        Dim noSuchVariant As New JobActivityMaterial(activity.JobActivityId, New PurchaseProductVariant(19, {New ProductAttributeValue("Color", "Green")}))
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.UpdateJobActivityMaterial(noSuchVariant)).APIErrorCode)
        Assert.Empty(connection.GetJobActivityMaterialForJobActivity(activity.JobActivityId))

        Dim offline As New Connection(StandInProcess.Shared.Url)
        ' A Connection made from the URL alone fails even for an empty allocation array.
        Assert.Throws(Of Exception)(Sub() offline.UpdatePurchaseProductVariantAllocations(New PurchaseProductVariantAllocation() {}))
        Assert.Throws(Of Exception)(Function() offline.GetJobActivityMaterialForJob(1))
    End Sub

    ''' <summary>
    ''' Reads the series id from the activity's series member. For an activity in no series the
    ''' member is Nothing, and the member access throws.
    ''' </summary>
    Private Shared Function SeriesOf(ByVal connection_ As Connection, ByVal jobActivityId_ As Integer) As Integer
        Return connection_.GetJobActivity(jobActivityId_, False, True).JobActivitySeriesMember.SeriesId
    End Function

    <Fact>
    Public Sub SeriesRulesWorkDaysTimesAndMissingSeries()
        ' With no separator given, All lists Monday through Sunday joined by ", ", and None gives
        ' an empty string.
        Assert.Equal("Monday, Tuesday, Wednesday, Thursday, Friday, Saturday, Sunday", JobActivitySeries.DisplayableWorkDays(JobActivitySeries.WorkDays_Enum.All))
        Assert.Equal("", JobActivitySeries.DisplayableWorkDays(JobActivitySeries.WorkDays_Enum.None))
        Dim series As New JobActivitySeries(1)
        ' Setting ScheduledTime on a series throws for these two times, while 8:30 is accepted in
        ' the series update test.
        Assert.Throws(Of Exception)(Sub() series.ScheduledTime = New Date(1900, 1, 1, 7, 15, 0))
        Assert.Throws(Of Exception)(Sub() series.ScheduledTime = New Date(1900, 1, 1, 5, 30, 0))

        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' An unknown series id gives Nothing from the get.
        Assert.Null(connection.GetJobActivitySeries(999999))
        Dim loose As New JobActivity(NewJob(connection), 28, 26)
        connection.CreateJobActivity(loose)
        ' An activity in no series cannot be extended, and joining an unknown series id reports a
        ' non-existent object.
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.UpdateJobActivityAndExtendCurrentSeries(loose, 1)).APIErrorCode)
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Function() connection.CreateJobActivitySeriesMember(New JobActivity(loose.JobId, 28, 26), 999999)).APIErrorCode)
    End Sub

End Class
