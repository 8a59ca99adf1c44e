Imports System.IO
Imports System.Threading
Imports Velberix.JobTrackerAPI4.DevelopmentAssistance

''' <summary>
''' Connecting, metadata, raw commands, server errors, tracing and compression.
''' </summary>
Public Class ConnectionTests

    <Fact>
    Public Sub ConnectsAndDisconnects()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Assert.True(connection.Connected)
        connection.Disconnect()
        Assert.False(connection.Connected)

        ' A wrong password makes Connect throw GeneralException with "Invalid user name or
        ' password" in the message and leaves Connected False. Later calls then throw a plain
        ' Exception of that exact type.
        Dim wrong As New Connection(StandInProcess.Shared.Url, StandInProcess.UserName, "wrong")
        Dim refused As APIException = Assert.Throws(Of APIException)(Sub() wrong.Connect())
        Assert.Equal(APIException.APIErrorCodes_Enum.GeneralException, refused.APIErrorCode)
        Assert.Contains("Invalid user name or password", refused.Message)
        Assert.False(wrong.Connected)
        Assert.Throws(Of Exception)(Sub() wrong.GetServerAPIVersion())
    End Sub

    <Fact>
    Public Sub ReadsServerVersionAndDisplayOptions()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        Dim version As ServerAPIVersion = connection.GetServerAPIVersion()
        Assert.Equal(4, version.CurrentVersion)
        Assert.Equal(4, version.MinSupportedVersion)
        Assert.Null(version.PrereleaseVersion)
        Dim options As DisplayOptions = connection.GetDisplayOptions()
        Assert.Equal("$", options.CurrencySymbol)
        Assert.Equal("MM/dd/yyyy", options.DateFormat)
    End Sub

    <Fact>
    Public Sub RawCommandsReconnectAfterTimeoutUnlessTurnedOff()
        ' Uses its own StandInProcess, disposed by Using, rather than the shared one, because this
        ' test lets sessions time out. The 1500 ms sleeps are enough for that here.
        Using standIn As New StandInProcess(1)
            Dim connection As Connection = standIn.Connect()
            ' CreateCommandDocument returns the command element. Its OwnerDocument is the whole
            ' request passed to ExecuteCommand, and the reply comes back as an XmlDocument.
            Dim reply As XmlDocument = connection.ExecuteCommand(connection.CreateCommandDocument("apiVersionQuery").OwnerDocument, True)
            Assert.Equal("4", CType(reply.DocumentElement.SelectSingleNode("apiVersionQuery"), XmlElement).GetAttribute("currentVersion"))

            ' After this wait the call still succeeds while AutoRefreshOnTimeout keeps its
            ' default. Once it is set to False, the same wait ends in SessionTimedOut.
            Thread.Sleep(1500)
            reply = connection.ExecuteCommand(connection.CreateCommandDocument("apiVersionQuery").OwnerDocument, True)
            Assert.Equal("4", CType(reply.DocumentElement.SelectSingleNode("apiVersionQuery"), XmlElement).GetAttribute("currentVersion"))

            connection.AutoRefreshOnTimeout = False
            Thread.Sleep(1500)
            Dim timedOut As APIException = Assert.Throws(Of APIException)(Function() connection.ExecuteCommand(connection.CreateCommandDocument("apiVersionQuery").OwnerDocument, True))
            Assert.Equal(APIException.APIErrorCodes_Enum.SessionTimedOut, timedOut.APIErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub ServerErrorsCarryTheirCode()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' Server errors keep their code. The message leaves out the server stack trace until
        ' IncludeStackTraceInDescription is set, which then applies to later calls on this
        ' connection.
        Dim missing As APIException = Assert.Throws(Of APIException)(Sub() connection.DeleteAccount(987654))
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, missing.APIErrorCode)
        Assert.DoesNotContain("Stack Trace:", missing.Message)

        connection.IncludeStackTraceInDescription = True
        missing = Assert.Throws(Of APIException)(Sub() connection.DeleteAccount(987654))
        Assert.Contains("Stack Trace:", missing.Message)

        ' The second argument asks for API version 3, below the minimum of 4, so ExecuteCommand
        ' throws UnsupportedAPIVersionException listing the one supported version.
        Dim oldVersion As XmlElement = connection.CreateCommandDocument("apiVersionQuery", "3")
        Dim unsupported As UnsupportedAPIVersionException = Assert.Throws(Of UnsupportedAPIVersionException)(Function() connection.ExecuteCommand(oldVersion.OwnerDocument, True))
        Assert.Equal(APIException.APIErrorCodes_Enum.UnsupportedVersion, unsupported.APIErrorCode)
        Assert.Equal(4, Assert.Single(unsupported.SupportedVersions).CurrentVersion)
    End Sub

    <Fact>
    Public Sub TracerWritesWhatItsOptionsSay()
        Dim connection As Connection = StandInProcess.Shared.Connect()
        ' Console.Out is swapped for a StringWriter for each option pair and restored before the
        ' assertions. It is restored again in Finally so a failure cannot leave later tests
        ' writing into the captured writer.
        Dim original As TextWriter = Console.Out
        Try
            For Each options As Boolean() In {New Boolean() {True, False}, New Boolean() {False, True}, New Boolean() {True, True}}
                Dim written As New StringWriter()
                Console.SetOut(written)
                ' The first flag makes the tracer print the command and the second prints the
                ' response. The three pairs cover each flag alone and both together.
                connection.CommandTracer = New SimpleConsoleCommandTracer(options(0), options(1))
                connection.GetServerAPIVersion()
                Console.SetOut(original)
                Assert.Equal(options(0), written.ToString().Contains("API version query - Command:" & Environment.NewLine & "<VelberixCommand"))
                Assert.Equal(options(1), written.ToString().Contains("API version query - Command Response:" & Environment.NewLine & "<VelberixResponse"))
            Next
        Finally
            Console.SetOut(original)
        End Try
    End Sub

    <Fact>
    Public Sub CompressesUnlessTurnedOff()
        ' Own process, whose log lines record the encoding of each request and response.
        ' WaitForLogLine returns the line for the named command.
        Using standIn As New StandInProcess(600)
            Dim compressed As Connection = standIn.Connect()
            ' Session creation goes out plain even with compression on and gets a gzip reply,
            ' while later commands are gzip both ways.
            Assert.Equal("sessionCreate request:plain response:gzip", standIn.WaitForLogLine("sessionCreate"))
            compressed.GetServerAPIVersion()
            Assert.Equal("apiVersionQuery request:gzip response:gzip", standIn.WaitForLogLine("apiVersionQuery"))

            ' With the two False arguments the log shows plain in both directions.
            Dim plain As New Connection(standIn.Url, StandInProcess.UserName, StandInProcess.Password, Nothing, False, False)
            plain.Connect()
            plain.GetDisplayOptions()
            Assert.Equal("displayOptionsQuery request:plain response:plain", standIn.WaitForLogLine("displayOptionsQuery"))
        End Using
    End Sub

End Class
