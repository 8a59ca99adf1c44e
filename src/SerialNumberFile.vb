''' <summary>
''' Represents a file that is attached to a serial number.
''' </summary>
Public Class SerialNumberFile
    Inherits AttachedFile

    Public Sub New(ByVal id_ As Integer)
        MyBase.New(id_)
    End Sub

    Public Sub New(ByVal serialNumberId_ As Integer, ByVal name_ As String)
        MyBase.New(serialNumberId_, name_)
    End Sub

    Friend Sub New(ByVal id_ As Integer, ByVal serialNumberId_ As Integer, ByVal name_ As String, ByVal description_ As String, ByVal size_? As Integer)
        MyBase.New(id_, serialNumberId_, name_, description_, size_)
    End Sub

    ''' <summary>
    ''' Gets the Id of the serial number that the file is attached to.
    ''' </summary>
    Public ReadOnly Property SerialNumberId As Integer
        Get
            Return ParentObjectId
        End Get
    End Property

End Class
