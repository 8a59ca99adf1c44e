' Holds one client's credentials and server session, and exchanges XML command documents with the
' server as HTTP POST requests. CreateCommandDocument builds a command stamped with the API
' version and current session id. The two ExecuteCommand overloads send it through
' ExecuteCommandSynchronous and pass the reply to TestForErrorResponse, which turns error elements
' into exceptions. Connect must succeed before any command except sessionCreate; it stores the
' session id and the request encodings the server accepts. When AutoRefreshOnTimeout is set, a
' session-timeout error makes the executors reconnect and resend. Query methods such as
' GetAccounts add filter, paging and include elements and map the returned elements to objects.
Imports System.Xml
Imports Velberix.JobTrackerAPI4.DevelopmentAssistance


Partial Public Class Connection
	Private m_commandTracer As ICommandTracer
	Private m_userName As String = ""
	Private m_password As String = ""
	Private m_url As String = ""
	''' <summary>
	''' Defaults to true, but a request body is gzipped only if the server also listed gzip among
	''' its accepted encodings at session creation.
	''' </summary>
	Private m_compressRequests As Boolean = True
	Private m_compressResponses As Boolean = True
    ''' <summary>
    ''' When true, a SessionTimedOut error from the server makes both ExecuteCommand overloads open
    ''' a new session and resend the command instead of throwing.
    ''' </summary>
    Private m_autoRefreshOnTimeout As Boolean = True
    Private m_includeStackTraceInDescription As Boolean = False
	Private m_applicationName As String
	''' <summary>
	''' Both version strings stay empty until the first request, when CacheVersionInfo fills them
	''' for the user agent.
	''' </summary>
	Private m_jobTrackerAPIVersion As String
	Private m_dotNetVersion As String

	''' <summary>
	''' Version written on the command root when the caller gives none; it is also the only version
	''' that picks up DEFAULT_PRERELEASE_API_VERSION.
	''' </summary>
	Private Const DEFAULT_API_VERSION As String = "4"
	''' <summary>
	''' Shared by every connection; while it is Nothing, commands carry no prereleaseVersion
	''' attribute.
	''' </summary>
	Private Shared DEFAULT_PRERELEASE_API_VERSION As Integer? = Nothing

	Public Const JobProcessId As Integer = 1


	''' <summary>
	''' Only stores settings through the properties, so ApplicationName Nothing becomes an empty
	''' string; no request is sent until Connect is called.
	''' </summary>
	Public Sub New(Optional url_ As String = "", Optional userName_ As String = "", Optional password_ As String = "", Optional commandTracer_ As ICommandTracer = Nothing, Optional compressRequests_ As Boolean = True, Optional compressResponses_ As Boolean = True, Optional applicationName_ As String = "")
		Url = url_
		UserName = userName_
		Password = password_
		CommandTracer = commandTracer_

		CompressRequests = compressRequests_
		CompressResponses = compressResponses_

		ApplicationName = applicationName_
	End Sub


    Public Property AutoRefreshOnTimeout() As Boolean
        Get
            Return m_autoRefreshOnTimeout
        End Get
        Set(ByVal value As Boolean)
            m_autoRefreshOnTimeout = value
        End Set
    End Property

    Public Property ApplicationName() As String
        Get
            Return m_applicationName
        End Get
        Set(ByVal value As String)
            ' Normalized so the user agent code can test the length without a null check.
            If value Is Nothing Then
                value = ""
            End If
            m_applicationName = value
        End Set
    End Property


    Public Property IncludeStackTraceInDescription() As Boolean
        Get
            Return m_includeStackTraceInDescription
        End Get
        Set(ByVal value As Boolean)
            m_includeStackTraceInDescription = value
        End Set
    End Property

	Public Property UserName() As String
		Get
			Return m_userName
		End Get
		Set(ByVal value_ As String)
			If (m_userName <> value_) Then
				m_userName = value_
			End If
		End Set
	End Property


	''' <summary>
	''' Write-only; the value is read back only when a sessionCreate command is built.
	''' </summary>
	Public WriteOnly Property Password() As String
		Set(ByVal value_ As String)
			m_password = value_
		End Set
	End Property


	Public Property Url() As String
		Get
			Return m_url
		End Get
		Set(ByVal value_ As String)
			m_url = value_
		End Set
	End Property

	''' <summary>
	''' An empty id means no session; Connected and CreateCommandDocument both test its length.
	''' </summary>
	Friend ReadOnly Property SessionId() As String
		Get
			Return m_sessionId
		End Get
	End Property
    Private m_sessionId As String = ""

    ''' <summary>
    ''' With Nothing for the element, the accepted-encoding set is cleared. Otherwise each non-empty
    ''' encoding not yet present is added and existing entries are kept, so the set is a union. For
    ''' example, holding gzip and receiving gzip and deflate leaves both.
    ''' </summary>
    Private Sub setSessionId(sessionId_ As String, acceptedRequestContentEncodingsElement_ As XmlElement)
        If acceptedRequestContentEncodingsElement_ Is Nothing Then
            m_acceptedRequestContentEncodings.Clear()
        Else
            For Each encodingElement As XmlElement In acceptedRequestContentEncodingsElement_.SelectNodes("encoding")
                Dim encoding As String = encodingElement.InnerText
                If encoding.Length > 0 And Not m_acceptedRequestContentEncodings.ContainsKey(encoding) Then
                    m_acceptedRequestContentEncodings.Add(encoding, encoding)
                End If
            Next
        End If
        If m_sessionId <> sessionId_ Then
            m_sessionId = sessionId_
        End If
    End Sub

    ''' <summary>
    ''' Used as a set: each key maps to itself, and ExecuteCommandSynchronous only asks whether gzip
    ''' is present.
    ''' </summary>
    Private m_acceptedRequestContentEncodings As New Dictionary(Of String, String)
    Private Function IsRequestContentEncodingAccepted(encoding_ As String) As Boolean
        Return m_acceptedRequestContentEncodings.ContainsKey(encoding_)
    End Function

	''' <summary>
	''' Parsed in the invariant culture, so a point is the decimal point whatever the caller's
	''' culture; text that is not a number throws. Nothing and empty text give Nothing.
	''' </summary>
	Friend Function ParseDecimalIfThere(string_ As String) As Decimal?
		If string_ IsNot Nothing AndAlso string_.Length > 0 Then
			Return Decimal.Parse(string_, CultureInfo.InvariantCulture)
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Hyphens become slashes and midnight is appended, so yyyy-mm-dd text is parsed as yyyy/mm/dd
	''' 00:00:00 in the current culture. A parse failure is rethrown as a plain Exception naming the
	''' rewritten text.
	''' </summary>
	Friend Shared Function ParseDate(dateOnlyString_ As String) As Date?
		Dim result As Date? = Nothing
		If dateOnlyString_ IsNot Nothing AndAlso dateOnlyString_.Length > 0 Then
			Dim dateString As String = Replace(dateOnlyString_, "-", "/") & " 00:00:00"
			Dim parsedDate As DateTime
			Try
				parsedDate = DateTime.Parse(dateString)
			Catch ex As Exception
				Throw New Exception("Failed to parse """ & dateString & """ as a date.")
			End Try
			Return New Date?(parsedDate)
		End If
		Return result
	End Function

	''' <summary>
	''' Hyphens become slashes and every T becomes a space, so yyyy-mm-ddThh:mm:ss text parses as a
	''' date followed by a time.
	''' </summary>
	Friend Shared Function ParseDateTime(dateTimeString_ As String) As Date?
		Dim result As Date? = Nothing
		If dateTimeString_ IsNot Nothing AndAlso dateTimeString_.Length > 0 Then
			Dim dateTimeString As String = Replace(dateTimeString_, "-", "/").Replace("T", " ")
			Dim parsedDateTime As DateTime
			Try
				parsedDateTime = DateTime.Parse(dateTimeString)
			Catch ex As Exception
				Throw New Exception("Failed to parse """ & dateTimeString & """ as a datetime.")
			End Try
			Return parsedDateTime
		End If
		Return result
	End Function

	''' <summary>
	''' Prefixes a fixed day, so only the time part of the result carries meaning. Parse errors
	''' propagate unwrapped.
	''' </summary>
	Friend Shared Function ParseHMTime(timeOnlyString_ As String) As Date?
		Dim result As Date? = Nothing
		If timeOnlyString_ IsNot Nothing AndAlso timeOnlyString_.Length > 0 Then
			result = New Date?(DateTime.Parse("1900/01/01 " & timeOnlyString_))
		End If
		Return result
	End Function

	Public ReadOnly Property Connected() As Boolean
		Get
			Return SessionId.Length > 0
		End Get
	End Property

	''' <summary>
	''' Each pass stamps the current session id on the root, sends the document and reloads the
	''' results document from the reply. With testForErrorResponse_ false, error replies are
	''' returned as ordinary documents. A timeout leads to Connect and another pass, so the resend
	''' carries the new id. Any other APIException, or a failure inside Connect, leaves the loop.
	''' </summary>
	Public Function ExecuteCommand(commandDocument_ As XmlDocument, testForErrorResponse_ As Boolean) As XmlDocument
		Dim results As New XmlDocument()
		Dim sessionTimedOut As Boolean = False
		Do
			sessionTimedOut = False
			If Me.SessionId <> "" Then
				commandDocument_.DocumentElement.SetAttribute("sessionId", Me.SessionId)
			End If

			Dim resultsString As String = Me.ExecuteCommandSynchronous(commandDocument_.OuterXml)
			results.PreserveWhitespace = True
			results.LoadXml(resultsString)

			If testForErrorResponse_ Then
				Try
					Me.TestForErrorResponse(results)
				Catch exception As APIException
					' A sessionLogout command is excluded, so logging out of an expired session
					' throws rather than creating a new session just to end it.
					If AutoRefreshOnTimeout And exception.APIErrorCode = APIException.APIErrorCodes_Enum.SessionTimedOut And commandDocument_.DocumentElement.SelectSingleNode("sessionLogout") Is Nothing Then
						Me.Connect()
						sessionTimedOut = True
					Else
						Throw exception
					End If
				End Try
			End If
		Loop While sessionTimedOut

		Return results
	End Function

	''' <summary>
	''' The prerelease number is attached only when the version equals the default. For example,
	''' asking for "3" sends no prereleaseVersion attribute.
	''' </summary>
	Public Function CreateCommandDocument(commandName_ As String, Optional apiVersion_ As String = DEFAULT_API_VERSION) As Xml.XmlElement
		Dim prereleaseVersion As Integer? = Nothing
		If apiVersion_ = DEFAULT_API_VERSION Then
			prereleaseVersion = DEFAULT_PRERELEASE_API_VERSION
		End If
		Return CreateCommandDocument(commandName_, apiVersion_, prereleaseVersion)
	End Function

	''' <summary>
	''' Returns the command element rather than the document; callers reach the document through
	''' OwnerDocument. Without a session, any command other than sessionCreate raises an error
	''' before anything is appended.
	''' </summary>
	Public Function CreateCommandDocument(commandName_ As String, apiVersion_ As String, prereleaseVersion_ As Integer?) As Xml.XmlElement
		Dim result As New XmlDocument()

		result.AppendChild(result.CreateElement("VelberixCommand"))

		result.DocumentElement.SetAttribute("version", apiVersion_)
		If prereleaseVersion_ IsNot Nothing Then
			result.DocumentElement.SetAttribute("prereleaseVersion", prereleaseVersion_.ToString())
		End If
		If (Me.SessionId.Length > 0) Then
			result.DocumentElement.SetAttribute("sessionId", Me.SessionId)
		ElseIf (commandName_ <> "sessionCreate") Then
			Err.Raise(-1, , "Everything requires a session except 'sessionCreate'!")
		End If

		Dim commandElement As XmlElement = AppendElement(result.DocumentElement, commandName_)
		' Credentials travel only on the sessionCreate root; other commands are identified by
		' sessionId.
		If commandName_ = "sessionCreate" Then
			result.DocumentElement.SetAttribute("userName", m_userName)
			result.DocumentElement.SetAttribute("password", m_password)
		End If

		Return commandElement
	End Function

    ''' <summary>
    ''' The logout is sent with error testing off and every exception swallowed, so the local
    ''' session is cleared even if the server cannot be reached.
    ''' </summary>
    Public Sub Disconnect()
		If Me.Connected Then
			Try
				Me.ExecuteCommand(Me.CreateCommandDocument("sessionLogout").OwnerDocument, False)
			Catch e As Exception
			End Try
			Me.setSessionId("", Nothing)
		End If
	End Sub


	Private Sub CacheVersionInfo()
		' The version info cannot change until our solution is recompiled/reloaded.
		' Just get it once and save it.
		If Len(m_jobTrackerAPIVersion) = 0 Then
			' Only Major and Minor are kept; for example, Major 3 and Minor 1 give "3.1".
			Dim assemblyVersion As Version = Me.GetType.Assembly.GetName.Version
			m_jobTrackerAPIVersion = assemblyVersion.Major & "." & assemblyVersion.Minor
			assemblyVersion = Nothing
			m_dotNetVersion = Environment.Version.ToString
		End If
	End Sub


	''' <summary>
	''' Creates a new request for each command and returns the raw reply text. Gzip decompression of
	''' the response is enabled only when CompressResponses is set. Accepted encodings are cleared
	''' whenever the session id is cleared and are filled only by Connect, so a sessionCreate
	''' request always goes out uncompressed.
	''' </summary>
	Private Function ExecuteCommandSynchronous(command_ As String) As String
		Dim request As Net.HttpWebRequest = Net.WebRequest.Create(Me.Url)
		If Me.CompressResponses Then
			request.AutomaticDecompression = System.Net.DecompressionMethods.GZip
		End If

		CacheVersionInfo()
		' Forms the agent name and version, then the runtime version in parentheses, then the
		' application name after a space when one is set.
		request.UserAgent = "JobTrackerAPI/" & m_jobTrackerAPIVersion & " (.NET CLR " & m_dotNetVersion & ")" & IIf(Len(ApplicationName) > 0, " " & ApplicationName, "").ToString()

		request.Method = "POST"
		request.ContentType = "text/xml"

		'<gbLocInfo category="ThirdPartyString" reason="This is external to the software"/>
        Dim compressRequest As Boolean = Me.CompressRequests And Me.IsRequestContentEncodingAccepted("gzip")
        If compressRequest Then
			request.Headers.Add(Net.HttpRequestHeader.ContentEncoding, "gzip")
		End If

        Dim requestStream As IO.Stream = request.GetRequestStream
        If compressRequest Then
            ' When compressing, the writer wraps the gzip stream, so the text is compressed on its
            ' way into the request body.
            requestStream = New IO.Compression.GZipStream(requestStream, IO.Compression.CompressionMode.Compress)
        End If
        ' StreamWriter writes UTF-8 without a byte order mark by default.
        Dim writer As New IO.StreamWriter(requestStream)
		writer.Write(command_)
		' Closing the writer also closes the gzip stream and the request stream, which writes the
		' gzip trailer; the body must be complete before GetResponse.
		writer.Close()

		' HTTP error statuses raise a WebException here, which propagates to the caller unchanged.
		Dim response As Net.HttpWebResponse = request.GetResponse()

		Dim reader As New IO.StreamReader(response.GetResponseStream)
		Dim result As String = reader.ReadToEnd()
		reader.Close()

		Return result
	End Function

	''' <summary>
	''' Takes serialized XML, always checks for error replies and returns the loaded reply. On a
	''' timeout with AutoRefreshOnTimeout set, it clears the session, then calls Connect at the top
	''' of the next pass and rewrites the session id in the text. Connect itself sends through this
	''' overload, so a timeout during Connect re-enters Connect.
	''' </summary>
	Friend Function ExecuteCommand(command_ As String) As XmlDocument
		Dim result As XmlDocument = Nothing

		Dim sessionTimedOut As Boolean = False
		Do
			Try
				If sessionTimedOut Then
					Me.Connect()
				End If
				sessionTimedOut = False

				If Me.Connected Then
					' Rewrites the id as text: the first "sessionId" is found, then the opening
					' quote after it, then the closing quote. For example, sessionId="ab" becomes
					' sessionId="" plus the current id. This relies on the attribute being the
					' first occurrence of that word and being double-quoted, as OuterXml writes
					' it.
					Dim startAttributePosition As Integer = command_.IndexOf("sessionId")
					startAttributePosition = command_.IndexOf(""""c, startAttributePosition + 1) + 1
					Dim endAttributePosition As Integer = command_.IndexOf(""""c, startAttributePosition)
					command_ = command_.Substring(0, startAttributePosition) & Me.SessionId & command_.Substring(endAttributePosition)
				End If

				Dim resultsString As String = Me.ExecuteCommandSynchronous(command_)
				result = New XmlDocument()
				result.PreserveWhitespace = True
				result.LoadXml(resultsString)

				TestForErrorResponse(result)
			Catch ex As APIException
				Select Case ex.APIErrorCode
					Case APIException.APIErrorCodes_Enum.SessionTimedOut
						If AutoRefreshOnTimeout Then
							' The session is cleared first so that Connect on the next pass skips
							' its logout step and goes straight to sessionCreate.
							Me.setSessionId("", Nothing)
							sessionTimedOut = True
						Else
							Throw ex
						End If
					Case Else
						Throw ex
				End Select
			End Try
		Loop While sessionTimedOut

		Return result
	End Function

	''' <summary>
	''' An existing session is logged out first. A timeout error during that logout is ignored,
	''' other failures show a message box, and the id is cleared either way. A new session is then
	''' created, and its id and accepted encodings are stored from the session element of the reply.
	''' </summary>
	Public Sub Connect()
		Dim responseDocument As XmlDocument
		Dim commandElement As XmlElement
		If Me.SessionId <> "" Then
			Try
				Me.ExecuteCommand(Me.CreateCommandDocument("sessionLogout").OwnerDocument.OuterXml)
			Catch ex As APIException
				If ex.APIErrorCode <> APIException.APIErrorCodes_Enum.SessionTimedOut Then
					MsgBox("Failed to disconnect prior to connecting:" & vbNewLine & ex.Message)
				End If
			Catch ex As Exception
				MsgBox("Failed to disconnect prior to connecting:" & vbNewLine & ex.Message)
			End Try
			Me.setSessionId("", Nothing)
		End If

		commandElement = Me.CreateCommandDocument("sessionCreate")
		responseDocument = Me.ExecuteCommand(commandElement.OwnerDocument.OuterXml)
		If responseDocument IsNot Nothing Then
			Dim sessionElement As XmlElement = CType(responseDocument.SelectSingleNode("VelberixResponse/sessionCreate/session"), XmlElement)
			If sessionElement Is Nothing Then
				Throw New Exception("sessionCreate response contained no session info:  " & vbNewLine & responseDocument.OuterXml)
			End If
			' The session is stored before the emptiness check, so an empty id still leaves
			' Connected false when the exception below is thrown.
			Me.setSessionId("" & sessionElement.GetAttribute("id"), CType(sessionElement.SelectSingleNode("acceptedRequestContentEncodings"), XmlElement))
			If 0 = Me.SessionId.Length Then
				Throw New Exception("session element did not include a session id:  " & vbNewLine & sessionElement.OuterXml)
			End If
		End If
	End Sub


	''' <summary>
	''' Returns normally when there is no error element. It looks at the root, then at the first
	''' error element one or two levels below the root. It builds a description and throws
	''' UnsupportedAPIVersionException for that code, APIException for other codes
	''' ConvertToAPIErrorCode recognizes, and a plain Exception when the code is absent or
	''' unrecognized.
	''' </summary>
	Private Sub TestForErrorResponse(doc_ As XmlDocument)
		' <error>
		'	<description>This is a description.</description>
		'	<stackTrace></stackTrace>
		' </error>
		Dim errorElement As XmlElement = doc_.SelectSingleNode("error")
        Dim errors As XmlNodeList = Nothing
		If errorElement Is Nothing Then
			errors = doc_.SelectNodes("(*/error)|(*/*/error)")
			If (errors.Count > 0) Then
				errorElement = CType(errors.Item(0), XmlElement)
			End If
		End If
		If errorElement IsNot Nothing Then
			Dim description As String = modXMLHelperFunctions.GetTextOfChildIfThere(errorElement, "description", "")
			Dim errorCode As String = errorElement.GetAttribute("errorCode")
			If errorCode.Length > 0 Then
				Dim errorCodeName As String = errorElement.GetAttribute("errorCodeDescription")
				' For example, errorCode 7 with errorCodeDescription X prefixes "Error code:  X
				' (Error Id = 7)" and a line break to the server's description.
				description = Trim("Error code:  " & errorCodeName & " (Error Id = " & errorCode & ")") & vbNewLine & description
			End If
			' Without a code or a description text, the raw error XML becomes the message so the
			' caller still sees something.
			If description.Length = 0 Then description = "Error from server:" & vbNewLine & errorElement.OuterXml

            If Me.IncludeStackTraceInDescription Then
                Dim stackTrace As String = modXMLHelperFunctions.GetTextOfChildIfThere(errorElement, "stackTrace", "")
                If ((stackTrace.Length > 0)) Then
                    description = description & vbNewLine & vbNewLine & "Stack Trace:" & vbNewLine & stackTrace
                End If
            End If

            Dim errorCodeEnum As APIException.APIErrorCodes_Enum
            If APIException.ConvertToAPIErrorCode(errorCode, errorCodeEnum) Then
                If errorCodeEnum = APIException.APIErrorCodes_Enum.UnsupportedVersion Then
                    Throw New UnsupportedAPIVersionException(doc_, description, errorElement)
                Else
                    Throw New APIException(doc_, description, errorCodeEnum)
                End If
            Else
                Throw New Exception(description)
            End If
        End If
	End Sub
    ''' <summary>
    ''' Requires a session. minSupportedVersion and currentVersion are converted with CInt, so a
    ''' missing or non-numeric value throws, while prereleaseVersion may be absent and becomes
    ''' Nothing.
    ''' </summary>
    Public Function GetServerAPIVersion() As ServerAPIVersion
        Me.ValidateConnected()

        Dim apiStatus As XmlElement = Me.CreateCommandDocument("apiVersionQuery")
        Dim document As XmlDocument = Me.ExecuteAndIfNecessaryTraceCommand("API version query", apiStatus.OwnerDocument)
        Dim responseRoot As XmlElement = CType(document.DocumentElement.SelectSingleNode("apiVersionQuery"), XmlElement)

        Dim minSupportedVersion As Integer = CInt(responseRoot.GetAttribute("minSupportedVersion"))
        Dim currentVersion As Integer = CInt(responseRoot.GetAttribute("currentVersion"))
        Dim prereleaseVersion As Integer? = GetNullableIntFromAttribute(responseRoot, "prereleaseVersion", False, Nothing)

        Return New ServerAPIVersion(minSupportedVersion, currentVersion, prereleaseVersion)
    End Function

	Public Function GetAccounts(filterGetAccounts_ As FilterGetAccounts, pagingOptions_ As PagingOptions) As List(Of Account)
		Dim filter As New AccountFilter()
		' The All case adds no status filter, so accounts of every status come back; unlisted enum
		' values throw.
		Select Case filterGetAccounts_.StatusFilter
			Case FilterGetAccounts.GetAccountNamesStatusFilter_Enum.InactiveOnly
				filter.AddAccountStatusFilter(Account.AccountStatusType_Enum.Inactive)
			Case FilterGetAccounts.GetAccountNamesStatusFilter_Enum.ActiveOnly
				filter.AddAccountStatusFilter(Account.AccountStatusType_Enum.Active)
			Case FilterGetAccounts.GetAccountNamesStatusFilter_Enum.All
			Case Else
				Throw New Exception("Unsupported Account Status Filter:  " & filterGetAccounts_.StatusFilter.ToString())
		End Select
		Return GetAccounts(filter, pagingOptions_)
	End Function

	''' <summary>
	''' Looks accounts up by id with custom fields included; returns an empty list when the server
	''' returns no matching accounts.
	''' </summary>
	Public Function GetAccounts(accountIds_ As IEnumerable(Of Integer)) As List(Of Account)
		Return GetAccountsByIdOrName(accountIds_, Nothing, True)
	End Function

	''' <summary>
	''' Exact name match with custom fields included.
	''' </summary>
	Public Function GetAccounts(accountName_ As String) As List(Of Account)
		Return GetAccountsByIdOrName(Nothing, accountName_, True)
	End Function

	''' <summary>
	''' Builds the filter, paging spec and field list in the request, then maps each returned
	''' account element. The total is copied into pagingOptions_ only when it already holds a value,
	''' so callers who leave it empty skip the extra update.
	''' </summary>
	Public Function GetAccounts(accountFilter_ As AccountFilter, pagingOptions_ As PagingOptions) As List(Of Account)
		Dim result As New List(Of Account)
		Me.ValidateConnected()

		Dim commandElement As XmlElement = Me.CreateCommandDocument("accountQuery")
		Dim responseDocument As XmlDocument

		Dim filterElement As XmlElement = modXMLHelperFunctions.AppendElement(commandElement, "filter")
		AppendViewFilterIfNecessary(filterElement, accountFilter_.ViewId)
		AppendNecessaryCustomFilters(filterElement, accountFilter_.CustomFieldFilters)
		AppendAccountStatusFilterIfNecessary(filterElement, accountFilter_.AccountStatusFilters)
		Me.AppendBuiltInTextFilters(Of AccountFilter.AccountTextFilterFields_Enum)(filterElement, accountFilter_.TextFilters)
		Me.AppendBuiltInListOfValuesFilters(Of AccountFilter.AccountListOfValuesFilterFields_Enum)(filterElement, accountFilter_.ListOfValuesFilters)

		AppendPagingSpec(commandElement, pagingOptions_.FirstRecord, pagingOptions_.PageSize)

		Dim includeElement As XmlElement = modXMLHelperFunctions.AppendElement(commandElement, "include")
		AddObjectCustomFieldIncludeElements(includeElement, "account")
		modXMLHelperFunctions.AppendElements(includeElement, New String() {"name", "accountingId", "notes", "isInactive", "totalRecords"})
		modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(includeElement, "salesperson"), "name")
		AppendAddressInclude(includeElement)
		modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(includeElement, "defaultJobTemplate"), "name")

		responseDocument = Me.ExecuteAndIfNecessaryTraceCommand("Account names query", commandElement.OwnerDocument)

		If pagingOptions_.TotalRecords.HasValue Then
			pagingOptions_.SetTotalRecords(CInt(modXMLHelperFunctions.GetChildElementIfThere(responseDocument.DocumentElement, "accountQuery").GetAttribute("totalRecords")))
		End If

		For Each accountElement As XmlElement In responseDocument.DocumentElement.SelectNodes("accountQuery/account")
			result.Add(GetAccountFromAccountElement(accountElement))
		Next

		Return result
	End Function

	Private Sub AppendPagingSpec(parentElement_ As XmlElement, firstRecord_ As Integer, pageSize_ As Integer)
		Dim pagingSpecElement As XmlElement = modXMLHelperFunctions.AppendElement(parentElement_, "pagingSpec")
		pagingSpecElement.SetAttribute("firstRecord", firstRecord_.ToString())
		pagingSpecElement.SetAttribute("pageSize", pageSize_.ToString())
	End Sub

	''' <summary>
	''' A non-empty name wins: it becomes an exact name search and the id list is ignored. Otherwise
	''' one account element per id is added to the filter.
	''' </summary>
	Private Function GetAccountsByIdOrName(accountIds_ As IEnumerable(Of Integer), accountName_ As String, includeCustomFields_ As Boolean) As List(Of Account)
		Dim result As New List(Of Account)
		Me.ValidateConnected()

		Dim commandElement As XmlElement = Me.CreateCommandDocument("accountQuery")
		If accountName_ Is Nothing Then
			accountName_ = ""
		End If

		If accountName_.Length > 0 Then
			Dim searchTextElement As XmlElement = modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(commandElement, "filter"), "name"), "searchText")
			searchTextElement.SetAttribute("exact", "1")
			searchTextElement.InnerText = accountName_
		Else
			Dim filterElement As XmlElement = modXMLHelperFunctions.AppendElement(commandElement, "filter")
			For Each accountId As Integer In accountIds_
				modXMLHelperFunctions.AppendElement(filterElement, "account").SetAttribute("id", accountId.ToString())
			Next
		End If

		Dim includeElement As XmlElement = modXMLHelperFunctions.AppendElement(commandElement, "include")
		If includeCustomFields_ Then
			AddObjectCustomFieldIncludeElements(includeElement, "account")
		End If
		modXMLHelperFunctions.AppendElements(includeElement, New String() {"name", "accountingId", "notes", "isInactive"})
		modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(includeElement, "salesperson"), "name")
		AppendAddressInclude(includeElement)
		modXMLHelperFunctions.AppendElement(modXMLHelperFunctions.AppendElement(includeElement, "defaultJobTemplate"), "name")

		Dim responseDocument As XmlDocument = Me.ExecuteAndIfNecessaryTraceCommand("Accounts query", commandElement.OwnerDocument)

		For Each accountElement As XmlElement In responseDocument.DocumentElement.SelectNodes("accountQuery/account")
			result.Add(GetAccountFromAccountElement(accountElement))
		Next

		Return result
	End Function

	''' <summary>
	''' The id is read with CInt and throws if missing or non-numeric. A missing salesperson element
	''' leaves SalespersonId Nothing, and isInactive is true only for the exact text "1".
	''' </summary>
	Private Function GetAccountFromAccountElement(accountElement_ As XmlElement) As Account
		Dim accountId As Integer = CInt(accountElement_.GetAttribute("id"))
		Dim accountName As String = modXMLHelperFunctions.GetTextOfChildIfThere(accountElement_, "name", "")

		Dim result As New Account(accountId)
		result.AccountName = accountName
		result.Address = GetAddressFromAddressElement(modXMLHelperFunctions.GetChildElementIfThere(accountElement_, "address"))

		Dim accountSalesperson As Salesperson = GetSalespersonFromSalespersonElement(modXMLHelperFunctions.GetChildElementIfThere(accountElement_, "salesperson"))
		If accountSalesperson Is Nothing Then
			result.SalespersonId = Nothing
		Else
			result.SetSalesperson(accountSalesperson.SalespersonId, accountSalesperson.SalespersonName)
		End If

		result.Notes = CanonicalizeMultiLineTextFromResponse(modXMLHelperFunctions.GetTextOfChildIfThere(accountElement_, "notes", ""))
		result.AccountingId = modXMLHelperFunctions.GetTextOfChildIfThere(accountElement_, "accountingId", "")
		result.IsInactive = ("1" = accountElement_.GetAttribute("isInactive"))
		result.SetCustomFieldValues(GetCustomFieldValuesForObject(accountElement_))

		For Each jobTemplateElement As XmlElement In accountElement_.SelectNodes("defaultJobTemplate")
			Dim jobTemplateId As Integer = CInt(jobTemplateElement.GetAttribute("id"))
			Dim jobTemplateName As String = modXMLHelperFunctions.GetTextOfChildIfThere(jobTemplateElement, "name", "")
			Dim defaultJobTemplate As New JobTemplate(jobTemplateId, jobTemplateName)
			Dim processId As Integer = CInt(jobTemplateElement.GetAttribute("processId"))
			' Default templates are stored through the indexer keyed by the processId attribute,
			' so a later element with the same process replaces an earlier one.
			result(processId) = defaultJobTemplate
		Next

		' Called after all assignments, so whatever it resets covers every value set above.
		result.ClearUpdateFlags()
		Return result
	End Function

	Private Function CanonicalizeMultiLineTextFromResponse(string_ As String) As String
		If string_ IsNot Nothing Then
			' CRLF is reduced first so that it is not turned into two breaks. For example, a CR,
			' an LF and a CRLF each end up as exactly one CRLF. Nothing is returned unchanged.
			string_ = Replace(Replace(Replace(string_, vbCrLf, vbLf), vbCr, vbLf), vbLf, vbCrLf)
		End If
		Return string_
	End Function

	Public Function GetJobForm(jobFormId_ As Integer, includeJobPhases_ As Boolean, Optional fieldIndicator_ As GetJobForm_FieldInclusionType_Enum = GetJobForm_FieldInclusionType_Enum.NoFields) As JobForm
		Dim result As JobForm
		' Passes 0 as the job id and the form id as the second argument; the first form returned
		' is used, or Nothing if none.
		Dim jobForms As List(Of JobForm) = GetJobFormsOrJobForm(0, jobFormId_, False, includeJobPhases_, fieldIndicator_)
		If jobForms.Count = 0 Then
			result = Nothing
		Else
			result = jobForms(0)
		End If
		Return result
	End Function

	Public Function GetJobForms(jobId_ As Integer, includeJobPhases_ As Boolean, Optional fieldIndicator_ As GetJobForm_FieldInclusionType_Enum = GetJobForm_FieldInclusionType_Enum.NoFields) As List(Of JobForm)
		' Passes the job id with a form id of 0 and the flag set to True.
		Return GetJobFormsOrJobForm(jobId_, 0, True, includeJobPhases_, fieldIndicator_)
	End Function

End Class
