''' <summary>
''' Represents a file that is attached to a supplier.
''' </summary>
Public Class SupplierFile
    Inherits AttachedFile

    Public Sub New(ByVal id_ As Integer)
        MyBase.New(id_)
    End Sub

    Public Sub New(ByVal supplierId_ As Integer, ByVal name_ As String)
        MyBase.New(supplierId_, name_)
    End Sub

    Friend Sub New(ByVal id_ As Integer, ByVal supplierId_ As Integer, ByVal name_ As String, ByVal description_ As String, ByVal size_? As Integer)
        MyBase.New(id_, supplierId_, name_, description_, size_)
    End Sub

    ''' <summary>
    ''' Gets the Id of the supplier that the file is attached to.
    ''' </summary>
    Public ReadOnly Property SupplierId As Integer
        Get
            Return ParentObjectId
        End Get
    End Property

End Class
