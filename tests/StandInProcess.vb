Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Starts the stand-in of the server (stubs/) on a free loopback port and keeps the lines it
''' logs, one a request. Shared is one stand-in for all tests that need no special settings.
''' </summary>
Public Class StandInProcess
    Implements IDisposable

    Public Const UserName As String = "tester"
    Public Const Password As String = "secret"

    Private Shared ReadOnly m_shared As New Lazy(Of StandInProcess)(Function() New StandInProcess(600))
    Private ReadOnly m_process As Process
    Private ReadOnly m_log As New List(Of String)
    Public ReadOnly Url As String

    Public Shared ReadOnly Property [Shared] As StandInProcess
        Get
            Return m_shared.Value
        End Get
    End Property

    Public Sub New(ByVal sessionLifetimeSeconds_ As Integer)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Url = "http://127.0.0.1:" & port & "/"

        Dim folder As String = AppContext.BaseDirectory
        Dim info As New ProcessStartInfo("dotnet")
        For Each argument As String In {Path.Combine(folder, "StandInServer.dll"), port.ToString(), UserName, Password, sessionLifetimeSeconds_.ToString(), Path.Combine(folder, "seed.xml")}
            info.ArgumentList.Add(argument)
        Next
        info.RedirectStandardOutput = True
        info.UseShellExecute = False
        Dim started As New ManualResetEventSlim()
        m_process = New Process()
        m_process.StartInfo = info
        AddHandler m_process.OutputDataReceived, Sub(sender, e)
                                                      If e.Data Is Nothing Then Return
                                                      SyncLock m_log
                                                          m_log.Add(e.Data)
                                                      End SyncLock
                                                      If e.Data.StartsWith("Serving") Then started.Set()
                                                  End Sub
        m_process.Start()
        m_process.BeginOutputReadLine()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Dispose()
        If Not started.Wait(TimeSpan.FromSeconds(60)) Then Throw New Exception("The stand-in did not start.")
    End Sub

    ''' <summary>
    ''' A new connection to this stand-in, connected.
    ''' </summary>
    Public Function Connect() As Connection
        Dim result As New Connection(Url, UserName, Password)
        result.Connect()
        Return result
    End Function

    ''' <summary>
    ''' Waits up to five seconds for a logged line that starts with start_, and returns it.
    ''' </summary>
    Public Function WaitForLogLine(ByVal start_ As String) As String
        Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(5)
        Do
            SyncLock m_log
                Dim line As String = m_log.FindLast(Function(l) l.StartsWith(start_))
                If line IsNot Nothing Then Return line
            End SyncLock
            Thread.Sleep(20)
        Loop While DateTime.UtcNow < deadline
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_process.HasExited Then m_process.Kill()
    End Sub

End Class
