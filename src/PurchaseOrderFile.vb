''' <summary>
''' Represents a file that is attached to a purchase order.
''' </summary>
Public Class PurchaseOrderFile
    Inherits AttachedFile

    Public Sub New(ByVal id_ As Integer)
        MyBase.New(id_)
    End Sub

    Public Sub New(ByVal purchaseOrderId_ As Integer, ByVal name_ As String)
        MyBase.New(purchaseOrderId_, name_)
    End Sub

    Friend Sub New(ByVal id_ As Integer, ByVal purchaseOrderId_ As Integer, ByVal name_ As String, ByVal description_ As String, ByVal size_? As Integer)
        MyBase.New(id_, purchaseOrderId_, name_, description_, size_)
    End Sub

    ''' <summary>
    ''' Gets the Id of the purchase order that the file is attached to.
    ''' </summary>
    Public ReadOnly Property PurchaseOrderId As Integer
        Get
            Return ParentObjectId
        End Get
    End Property

End Class
