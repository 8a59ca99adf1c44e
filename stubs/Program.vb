' Stand-in of the job-tracking server: a small replacement for the real server, for running the
' library's example and tests on this machine. It is not the real server.

''' <summary>
''' Starts the stand-in: port, user name, password, session lifetime in seconds and seed file,
''' all from the command line.
''' </summary>
Module Program

    Function Main(ByVal args_ As String()) As Integer
        Dim port As Integer
        Dim lifetime As Integer
        If args_.Length <> 5 OrElse Not Integer.TryParse(args_(0), port) OrElse Not Integer.TryParse(args_(3), lifetime) Then
            Console.Error.WriteLine("usage: StandInServer PORT USERNAME PASSWORD SESSION_LIFETIME_SECONDS SEED_FILE")
            Return 2
        End If
        Dim server As New StandIn(args_(1), args_(2), lifetime)
        server.LoadSeed(args_(4))
        server.Listen(port)
        Return 0
    End Function

End Module
