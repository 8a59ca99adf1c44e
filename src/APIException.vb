Imports System.Xml

''' <summary>
''' An error reported by the server, or raised by the library, with its error code.
''' </summary>
Public Class APIException
    Inherits Exception

    ''' <summary>
    ''' The numbers are the errorCode attribute values the server sends.
    ''' </summary>
    Public Enum APIErrorCodes_Enum
        GeneralException = 1
        NonExistentObject = 2
        SessionTimedOut = 3
        UnsupportedVersion = 4
    End Enum

    Private m_apiErrorCode As APIErrorCodes_Enum
    Private m_originalDocument As XmlDocument

    Public Sub New(ByVal message_ As String, ByVal apiErrorCode_ As APIErrorCodes_Enum)
        Me.New(Nothing, message_, apiErrorCode_)
    End Sub

    Public Sub New(ByVal originalDocument_ As XmlDocument, ByVal message_ As String, ByVal apiErrorCode_ As APIErrorCodes_Enum)
        MyBase.New(message_)
        m_originalDocument = originalDocument_
        m_apiErrorCode = apiErrorCode_
    End Sub

    Public ReadOnly Property APIErrorCode() As APIErrorCodes_Enum
        Get
            Return m_apiErrorCode
        End Get
    End Property

    ''' <summary>
    ''' The server's reply that carried the error; Nothing for errors raised by the library.
    ''' </summary>
    Public ReadOnly Property OriginalDocument() As XmlDocument
        Get
            Return m_originalDocument
        End Get
    End Property

    ''' <summary>
    ''' False, leaving result_ unchanged, when errorCode_ is not the number of a known code.
    ''' </summary>
    Public Shared Function ConvertToAPIErrorCode(ByVal errorCode_ As String, ByRef result_ As APIErrorCodes_Enum) As Boolean
        Dim number As Integer
        If Integer.TryParse(errorCode_, number) AndAlso [Enum].IsDefined(GetType(APIErrorCodes_Enum), number) Then
            result_ = CType(number, APIErrorCodes_Enum)
            Return True
        End If
        Return False
    End Function

End Class
