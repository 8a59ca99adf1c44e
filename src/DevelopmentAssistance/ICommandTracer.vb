Namespace DevelopmentAssistance

    ''' <summary>
    ''' Implement this to trace raw command text and the raw response, each with a description.
    ''' </summary>
    Public Interface ICommandTracer

        Sub Command(ByVal commandDescription_ As String, ByVal command_ As String)

        ''' <summary>
        ''' Trace raw Response Xml,
        ''' </summary>
        ''' <param name="commandDescription_"></param>
        ''' <param name="response_">Can be empty or null.</param>
        ''' <remarks></remarks>
        Sub CommandResponse(ByVal commandDescription_ As String, ByVal response_ As String)

    End Interface

End Namespace
