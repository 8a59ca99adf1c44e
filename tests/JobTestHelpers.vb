''' <summary>
''' What the job tests share: unique names, and a new job of a new account to hang things on.
''' </summary>
Friend Module JobTestHelpers

    Friend Function Unique(ByVal prefix_ As String) As String
        Return prefix_ & " " & Guid.NewGuid().ToString("N")
    End Function

    Friend Function NewJob(ByVal connection_ As Connection) As Integer
        Dim accountId As Integer = connection_.CreateAccount(New Account(Unique("Account")))
        Return connection_.CreateJob(New Job(accountId, Unique("Job"), Connection.JobProcessId))
    End Function

End Module
