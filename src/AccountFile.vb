''' <summary>
''' Represents a file that is attached to an account.
''' </summary>
Public Class AccountFile
    Inherits AttachedFile

    Public Sub New(ByVal id_ As Integer)
        MyBase.New(id_)
    End Sub

    Public Sub New(ByVal accountId_ As Integer, ByVal name_ As String)
        MyBase.New(accountId_, name_)
    End Sub

    Friend Sub New(ByVal id_ As Integer, ByVal accountId_ As Integer, ByVal name_ As String, ByVal description_ As String, ByVal size_? As Integer)
        MyBase.New(id_, accountId_, name_, description_, size_)
    End Sub

    ''' <summary>
    ''' Gets the Id of the account that the file is attached to.
    ''' </summary>
    Public ReadOnly Property AccountId As Integer
        Get
            Return ParentObjectId
        End Get
    End Property

End Class
