''' <summary>
''' Jobs, their conversion to another process, and job phases.
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub JobRoundTripsWithContactsAddressSalespersonNotesAndCustomFields()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim accountId As Integer = connection.CreateAccount(New Account(Unique("Account")))
        ' The contact is created first so that it has a ContactId the job contact can refer to.
        Dim contact As New AccountContact(accountId)
        contact.Address.ContactName = "Ann Lee"
        contact.Address.Phone = "555-0100"
        connection.CreateAccountContact(contact)
        ' The name is unique because the second job is given only the salesperson's name. The
        ' listing below expects that name to be resolved to the same SalespersonId.
        Dim salespersonName As String = Unique("Sales")
        Dim salespersonId As Integer = connection.CreateSalesperson(New Salesperson(salespersonName))

        Dim job As New Job(accountId, Unique("Kitchen"), Connection.JobProcessId)
        ' The notes contain a CRLF, and they must round-trip unchanged through create, read and a
        ' later update that does not touch them.
        job.Notes = "line one" & vbCrLf & "line two"
        job.SalespersonId = salespersonId
        job.Address = New Address()
        job.Address.AddressLine1 = "1 Main St"
        job.Address.City = "Boulder"
        job.Contacts.AddJobContact(New JobContact(contact.ContactId))
        ' Custom field 37 is set by id here and read back by its name "Permit number", so both
        ' lookups must reach the same field.
        job.CustomFieldValues.SetFieldValue(37, "P-100")
        Dim jobId As Integer = connection.CreateJob(job)
        Dim second As New Job(accountId, Unique("Bath"), Connection.JobProcessId)
        second.SalespersonName = salespersonName
        ' The second job carries the salesperson only by name. It serves as the account's other
        ' job, which must survive deleting the first one.
        connection.CreateJob(second, False, 3)

        Dim read As Job = connection.GetJob(jobId, True, True)
        Assert.Equal(job.JobName, read.JobName)
        Assert.Equal(job.Notes, read.Notes)
        ' No CreationDate was set, so the server is expected to stamp today's date.
        Assert.Equal(Date.Today, read.CreationDate)
        Assert.Equal(salespersonId, read.SalespersonId)
        Assert.Equal(salespersonName, read.SalespersonName)
        Assert.Equal("1 Main St", read.Address.AddressLine1)
        Assert.Equal("Boulder", read.Address.City)
        Dim readContact As JobContact = Assert.Single(read.Contacts)
        Assert.Equal(contact.ContactId, readContact.ContactId)
        Assert.Equal("Ann Lee", readContact.Address.ContactName)
        Assert.Equal("P-100", read.CustomFieldValues.GetFieldValue("Permit number"))
        Assert.Equal(accountId, read.AccountId)
        Assert.Equal("Job", read.ProcessName)

        Dim jobs As List(Of Job) = connection.GetJobsForAccount(accountId)
        ' GetJobsForAccount lists the account's jobs in creation order, and the name-only
        ' salesperson is expected to come back with the id.
        Assert.Equal({job.JobName, second.JobName}, jobs.Select(Function(j) j.JobName))
        Assert.Equal(salespersonId, jobs(1).SalespersonId)

        read.JobName = Unique("Kitchen renamed")
        read.Address.City = "Denver"
        read.CustomFieldValues.SetFieldValue(37, "P-200")
        ' Clearing the contacts before the update removes them on the server, so the updated job
        ' has 0 contacts.
        read.Contacts.Clear()
        connection.UpdateJob(read)
        ' AddressLine1 was not changed but is still on the read object, so the update keeps it.
        ' Only the city moves to "Denver", and the notes stay as created.
        Dim updated As Job = connection.GetJob(jobId, True)
        Assert.Equal(read.JobName, updated.JobName)
        Assert.Equal("1 Main St", updated.Address.AddressLine1)
        Assert.Equal("Denver", updated.Address.City)
        Assert.Equal("P-200", updated.CustomFieldValues.GetFieldValue(37))
        Assert.Equal(0, updated.Contacts.Count)
        Assert.Equal(job.Notes, updated.Notes)

        ' After the delete, GetJob returns Nothing for the id, and the account still lists its
        ' other job.
        connection.DeleteJob(jobId)
        Assert.Null(connection.GetJob(jobId))
        Assert.Equal(second.JobName, Assert.Single(connection.GetJobsForAccount(accountId)).JobName)
    End Sub

    <Fact>
    Public Sub CreateFormsDuplicatesDatesAndConversionBetweenProcesses()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim accountId As Integer = connection.CreateAccount(New Account(Unique("Account")))
        Dim name As String = Unique("Quote")
        ' Process 2 is used for this job. 29 February 2020, a leap day, must come back exactly as
        ' given through this form of CreateJob.
        Dim quote As New Job(accountId, name, 2)
        quote.CreationDate = New Date(2020, 2, 29)
        Dim quoteId As Integer = connection.CreateJob(quote, False, 4, True)
        Assert.Equal(New Date(2020, 2, 29), connection.GetJob(quoteId).CreationDate)

        ' A job name that is already used on the same account is rejected with GeneralException,
        ' even though the existing job is in another process.
        Dim duplicate As APIException = Assert.Throws(Of APIException)(Function() connection.CreateJob(New Job(accountId, name, Connection.JobProcessId)))
        Assert.Equal(APIException.APIErrorCodes_Enum.GeneralException, duplicate.APIErrorCode)
        ' With True as the extra argument the same name is accepted. The account then has one job
        ' under process 2 and one under JobProcessId.
        Dim orderId As Integer = connection.CreateJob(New Job(accountId, name, Connection.JobProcessId), True)
        Assert.Equal({quoteId}, connection.GetJobsForAccount(accountId, 2).Select(Function(j) j.JobId))
        Assert.Equal({orderId}, connection.GetJobsForAccount(accountId, Connection.JobProcessId).Select(Function(j) j.JobId))

        ' ConvertJob moves the job, with its id, to JobProcessId. Its process name becomes "Job"
        ' and nothing is left under process 2.
        connection.ConvertJob(quoteId, Connection.JobProcessId)
        Dim converted As Job = connection.GetJob(quoteId)
        Assert.Equal(Connection.JobProcessId, converted.ProcessId)
        Assert.Equal("Job", converted.ProcessName)
        Assert.Empty(connection.GetJobsForAccount(accountId, 2))
        ' Converting to a process id that does not exist fails with NonExistentObject.
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.ConvertJob(quoteId, 999999)).APIErrorCode)

        ' An empty job name is rejected with a message that contains "Missing Job Name".
        Dim unnamed As APIException = Assert.Throws(Of APIException)(Function() connection.CreateJob(New Job(accountId, "", Connection.JobProcessId)))
        Assert.Contains("Missing Job Name", unnamed.Message)
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.DeleteJob(999999)).APIErrorCode)
        Assert.Null(connection.GetJob(999999))

        ' Credentials are supplied, but Connect is never called. Both the read and the create must
        ' then fail with exactly System.Exception.
        Dim offline As New Connection(StandInProcess.Shared.Url, StandInProcess.UserName, StandInProcess.Password)
        Assert.Throws(Of Exception)(Function() offline.GetJob(quoteId))
        Assert.Throws(Of Exception)(Function() offline.CreateJob(New Job(accountId, Unique("Offline"), Connection.JobProcessId)))
    End Sub

    <Fact>
    Public Sub PhasesAreCreatedRenamedReorderedDeletedAndShownOnTheJob()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim jobId As Integer = NewJob(connection)
        Dim demolition As New JobPhase(jobId, "Demolition")
        Dim install As New JobPhase(jobId, "Install")
        ' CreateJobPhase writes the new JobPhaseId back into the passed object, as the id
        ' comparison below expects.
        connection.CreateJobPhase(demolition)
        connection.CreateJobPhase(install)
        ' Passing True as the third argument fills JobPhases. The phases come back in creation
        ' order, each carrying its JobId.
        Dim phases As List(Of JobPhase) = connection.GetJob(jobId, False, True).JobPhases
        Assert.Equal({"Demolition", "Install"}, phases.Select(Function(p) p.JobPhaseName))
        Assert.Equal({demolition.JobPhaseId, install.JobPhaseId}, phases.Select(Function(p) p.JobPhaseId))
        Assert.All(phases, Sub(p) Assert.Equal(jobId, p.JobId))

        install.JobPhaseName = "Installation"
        connection.UpdateJobPhase(install)
        ' ReorderJobPhases takes phase ids in the wanted order, and SeqNum follows it. The check
        ' compares only the relative order, not exact SeqNum values.
        connection.ReorderJobPhases({install.JobPhaseId, demolition.JobPhaseId})
        phases = connection.GetJob(jobId, False, True).JobPhases
        Assert.Equal({"Installation", "Demolition"}, phases.Select(Function(p) p.JobPhaseName))
        Assert.True(phases(0).SeqNum < phases(1).SeqNum)

        connection.DeleteJobPhase(demolition.JobPhaseId)
        Assert.Equal({install.JobPhaseId}, connection.GetJob(jobId, False, True).JobPhases.Select(Function(p) p.JobPhaseId))
        ' Deleting a phase a second time fails with NonExistentObject. The remaining phase is left
        ' as it is.
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, Assert.Throws(Of APIException)(Sub() connection.DeleteJobPhase(demolition.JobPhaseId)).APIErrorCode)
    End Sub

End Class
