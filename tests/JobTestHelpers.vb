''' <summary>
''' What the job tests share: unique names, a new job of a new account to hang things on, and
''' calls made as on a machine that writes decimals with a comma.
''' </summary>
Friend Module JobTestHelpers

    Friend Function Unique(ByVal prefix_ As String) As String
        Return prefix_ & " " & Guid.NewGuid().ToString("N")
    End Function

    Friend Function NewJob(ByVal connection_ As Connection) As Integer
        Dim accountId As Integer = connection_.CreateAccount(New Account(Unique("Account")))
        Return connection_.CreateJob(New Job(accountId, Unique("Job"), Connection.JobProcessId))
    End Function

    ''' <summary>
    ''' Makes a call as on a machine whose culture writes decimals with a comma and groups digits
    ''' with a point, as many callers' machines do.
    ''' </summary>
    Friend Function WithCommaDecimals(Of T)(ByVal call_ As Func(Of T)) As T
        Dim previous As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Dim comma As Globalization.CultureInfo = CType(Globalization.CultureInfo.InvariantCulture.Clone(), Globalization.CultureInfo)
        comma.NumberFormat.NumberDecimalSeparator = ","
        comma.NumberFormat.NumberGroupSeparator = "."
        Globalization.CultureInfo.CurrentCulture = comma
        Try
            Return call_()
        Finally
            Globalization.CultureInfo.CurrentCulture = previous
        End Try
    End Function

    Friend Sub WithCommaDecimals(ByVal call_ As Action)
        WithCommaDecimals(Function()
                              call_()
                              Return 0
                          End Function)
    End Sub

End Module
