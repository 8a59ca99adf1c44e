' Stand-in of the job-tracking server: a small replacement for the real server, for running the
' library's example and tests on this machine. It is not the real server.
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection

''' <summary>
''' The transport, sessions and dispatch of the stand-in. Commands that the generic store does not
''' cover are methods named Cmd_ and the command's name, found by reflection; the store's hooks
''' (OnStore_, OnDelete_, Render_, StatusOf_ and the noun) are found the same way, and the file
''' commands of every parent type (jobFileQuery, accountFileUpload...) go to CmdFile_ and the verb.
''' </summary>
Partial Public Class StandIn

    ''' <summary>
    ''' The error numbers, as the library's APIException defines them.
    ''' </summary>
    Public Enum ErrorCode_Enum
        GeneralException = 1
        NonExistentObject = 2
        SessionTimedOut = 3
        UnsupportedVersion = 4
    End Enum

    Public Const SupportedVersion As String = "4"

    Private ReadOnly m_userName As String
    Private ReadOnly m_password As String
    Private ReadOnly m_sessionLifetime As TimeSpan
    Private ReadOnly m_sessions As New Dictionary(Of String, DateTime)
    Private ReadOnly m_lock As New Object()

    Public Sub New(ByVal userName_ As String, ByVal password_ As String, ByVal sessionLifetimeSeconds_ As Integer)
        m_userName = userName_
        m_password = password_
        m_sessionLifetime = TimeSpan.FromSeconds(sessionLifetimeSeconds_)
    End Sub

    ''' <summary>
    ''' Serves http://127.0.0.1:port_/ until the process is stopped, one request at a time.
    ''' </summary>
    Public Sub Listen(ByVal port_ As Integer)
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port_ & "/")
        listener.Start()
        Console.WriteLine("Serving http://127.0.0.1:" & port_ & "/")
        Do
            Dim context As Net.HttpListenerContext = listener.GetContext()
            Try
                Serve(context)
            Catch ex As Exception
                Console.WriteLine("failed request: " & ex.Message)
                context.Response.Abort()
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Gunzips a gzip request body, gzips the reply when the request accepts gzip, and logs one
    ''' line a request: the commands and both encodings.
    ''' </summary>
    Private Sub Serve(ByVal context_ As Net.HttpListenerContext)
        Dim body As Stream = context_.Request.InputStream
        Dim gzipIn As Boolean = "gzip".Equals(context_.Request.Headers("Content-Encoding"), StringComparison.OrdinalIgnoreCase)
        If gzipIn Then body = New GZipStream(body, CompressionMode.Decompress)
        Dim request As New XmlDocument()
        request.Load(body)

        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(Process(request).OuterXml)
        Dim accept As String = context_.Request.Headers("Accept-Encoding")
        Dim gzipOut As Boolean = accept IsNot Nothing AndAlso accept.Contains("gzip")
        If gzipOut Then
            Using packed As New MemoryStream()
                Using zip As New GZipStream(packed, CompressionMode.Compress)
                    zip.Write(bytes, 0, bytes.Length)
                End Using
                bytes = packed.ToArray()
            End Using
            context_.Response.AddHeader("Content-Encoding", "gzip")
        End If
        Dim names As New List(Of String)
        For Each command As XmlElement In Children(request.DocumentElement)
            names.Add(command.Name)
        Next
        Console.WriteLine(String.Join(",", names) & " request:" & If(gzipIn, "gzip", "plain") & " response:" & If(gzipOut, "gzip", "plain"))
        context_.Response.ContentType = "text/xml; charset=utf-8"
        context_.Response.ContentLength64 = bytes.Length
        context_.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context_.Response.Close()

    End Sub

    ''' <summary>
    ''' Answers a command document: one child of VelberixResponse per command, in order. A failing
    ''' command gets its error inside its own element; a wrong version or session fails them all.
    ''' </summary>
    Public Function Process(ByVal request_ As XmlDocument) As XmlDocument
        Dim response As New XmlDocument()
        Dim root As XmlElement = CType(response.AppendChild(response.CreateElement("VelberixResponse")), XmlElement)
        Dim commandRoot As XmlElement = request_.DocumentElement
        SyncLock m_lock
            If commandRoot.GetAttribute("version") <> SupportedVersion Then
                Dim errorElement As XmlElement = AppendError(root, ErrorCode_Enum.UnsupportedVersion, "API version " & commandRoot.GetAttribute("version") & " is not supported.")
                AppendText(AppendElement(errorElement, "supportedVersions"), "version", SupportedVersion)
                Return response
            End If
            Dim commands As List(Of XmlElement) = Children(commandRoot)
            If commands.Exists(Function(c) c.Name <> "sessionCreate" AndAlso c.Name <> "sessionLogout") AndAlso Not RenewSession(commandRoot.GetAttribute("sessionId")) Then
                AppendError(root, ErrorCode_Enum.SessionTimedOut, "The session has timed out.")
                Return response
            End If
            For Each command As XmlElement In commands
                Dim reply As XmlElement = AppendElement(root, command.Name)
                Try
                    Execute(command, reply)
                Catch ex As Exception
                    reply.RemoveAll()
                    Dim code As ErrorCode_Enum = If(TypeOf ex Is StandInException, CType(ex, StandInException).Code, ErrorCode_Enum.GeneralException)
                    AppendText(AppendError(reply, code, ex.Message), "stackTrace", ex.StackTrace)
                End Try
            Next
        End SyncLock
        Return response
    End Function

    Private Sub Execute(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        If Hook("Cmd_" & command_.Name, command_, reply_) Then Return
        Dim fileCommand As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(command_.Name, "^(.+?)File(Upload|Download|Query|Update|Delete)$")
        If fileCommand.Success AndAlso Hook("CmdFile_" & fileCommand.Groups(2).Value, fileCommand.Groups(1).Value, command_, reply_) Then Return
        Dim parts As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(command_.Name, "^(.+?)(Create|Query|Update|Delete|Reorder)$")
        If Not parts.Success Then Throw New StandInException(ErrorCode_Enum.GeneralException, "Unknown command " & command_.Name & ".")
        Dim noun As String = parts.Groups(1).Value
        Select Case parts.Groups(2).Value
            Case "Create" : CreateObjects(noun, command_, reply_)
            Case "Query" : QueryObjects(noun, command_, reply_)
            Case "Update" : UpdateObjects(noun, command_)
            Case "Delete" : DeleteObjects(noun, command_)
            Case "Reorder" : ReorderObjects(noun, command_)
        End Select
    End Sub

    ''' <summary>
    ''' Calls the method of this name when there is one, and tells whether there was.
    ''' </summary>
    Friend Function Hook(ByVal name_ As String, ByVal ParamArray args_() As Object) As Boolean
        Dim result As Object = Nothing
        Return HookResult(name_, result, args_)
    End Function

    Friend Function HookResult(ByVal name_ As String, ByRef result_ As Object, ByVal ParamArray args_() As Object) As Boolean
        Dim method As MethodInfo = GetType(StandIn).GetMethod(name_, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If method Is Nothing Then Return False
        Try
            result_ = method.Invoke(Me, args_)
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
        Return True
    End Function

#Region "Sessions and metadata"

    ''' <summary>
    ''' A known session that has not expired gets its full lifetime again.
    ''' </summary>
    Private Function RenewSession(ByVal sessionId_ As String) As Boolean
        Dim expiry As DateTime
        If Not m_sessions.TryGetValue(sessionId_, expiry) OrElse expiry < DateTime.UtcNow Then
            m_sessions.Remove(sessionId_)
            Return False
        End If
        m_sessions(sessionId_) = DateTime.UtcNow + m_sessionLifetime
        Return True
    End Function

    Private Sub Cmd_sessionCreate(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        Dim root As XmlElement = command_.OwnerDocument.DocumentElement
        If root.GetAttribute("userName") <> m_userName OrElse root.GetAttribute("password") <> m_password Then
            Throw New StandInException(ErrorCode_Enum.GeneralException, "Invalid user name or password.")
        End If
        Dim sessionId As String = Guid.NewGuid().ToString("N")
        m_sessions(sessionId) = DateTime.UtcNow + m_sessionLifetime
        Dim session As XmlElement = AppendElement(reply_, "session")
        session.SetAttribute("id", sessionId)
        AppendText(AppendElement(session, "acceptedRequestContentEncodings"), "encoding", "gzip")
    End Sub

    Private Sub Cmd_sessionLogout(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        m_sessions.Remove(command_.OwnerDocument.DocumentElement.GetAttribute("sessionId"))
    End Sub

    Private Sub Cmd_apiVersionQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        reply_.SetAttribute("minSupportedVersion", SupportedVersion)
        reply_.SetAttribute("currentVersion", SupportedVersion)
    End Sub

    ''' <summary>
    ''' The display options come from the seed file's displayOptions element.
    ''' </summary>
    Private Sub Cmd_displayOptionsQuery(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each options As XmlElement In Items("displayOptions")
            For Each child As XmlNode In options.ChildNodes
                reply_.AppendChild(reply_.OwnerDocument.ImportNode(child, True))
            Next
        Next
    End Sub

#End Region

#Region "XML helpers"

    Friend Shared Function Children(ByVal element_ As XmlElement, Optional ByVal name_ As String = Nothing) As List(Of XmlElement)
        Dim result As New List(Of XmlElement)
        If element_ Is Nothing Then Return result
        For Each node As XmlNode In element_.ChildNodes
            If TypeOf node Is XmlElement AndAlso (name_ Is Nothing OrElse node.Name = name_) Then result.Add(CType(node, XmlElement))
        Next
        Return result
    End Function

    Friend Shared Function Child(ByVal element_ As XmlElement, ByVal xpath_ As String) As XmlElement
        If element_ Is Nothing Then Return Nothing
        Return TryCast(element_.SelectSingleNode(xpath_), XmlElement)
    End Function

    ''' <summary>
    ''' The text of the node xpath_ selects, or "" when there is none.
    ''' </summary>
    Friend Shared Function TextOf(ByVal element_ As XmlElement, ByVal xpath_ As String) As String
        If element_ Is Nothing Then Return ""
        Dim node As XmlNode = element_.SelectSingleNode(xpath_)
        Return If(node Is Nothing, "", node.InnerText)
    End Function

    Friend Shared Function AppendElement(ByVal parent_ As XmlNode, ByVal name_ As String) As XmlElement
        Dim doc As XmlDocument = If(TypeOf parent_ Is XmlDocument, CType(parent_, XmlDocument), parent_.OwnerDocument)
        Return CType(parent_.AppendChild(doc.CreateElement(name_)), XmlElement)
    End Function

    Friend Shared Function AppendText(ByVal parent_ As XmlNode, ByVal name_ As String, ByVal text_ As String) As XmlElement
        Dim result As XmlElement = AppendElement(parent_, name_)
        result.InnerText = text_
        Return result
    End Function

    Friend Shared Function AppendError(ByVal parent_ As XmlElement, ByVal code_ As ErrorCode_Enum, ByVal description_ As String) As XmlElement
        Dim result As XmlElement = AppendElement(parent_, "error")
        result.SetAttribute("errorCode", CInt(code_).ToString())
        result.SetAttribute("errorCodeDescription", code_.ToString())
        AppendText(result, "description", description_)
        Return result
    End Function

#End Region

End Class

''' <summary>
''' A failure that the stand-in reports to the client as an error element with this code.
''' </summary>
Public Class StandInException
    Inherits Exception

    Public ReadOnly Code As StandIn.ErrorCode_Enum

    Public Sub New(ByVal code_ As StandIn.ErrorCode_Enum, ByVal message_ As String)
        MyBase.New(message_)
        Code = code_
    End Sub

End Class
