''' <summary>
''' Holds a cost list's id, name and supplier. The id is fixed by the constructor, and the supplier
''' pair can be set only inside the assembly through SetSupplier. Assigning CostListName raises the
''' cfufName update flag, which ModifiedName then reports.
''' </summary>
Public Class CostList
    Inherits JTObject

    Private m_costListId As Integer
    Private m_costListName As String

    Friend Sub New(ByVal costListId_ As Integer)
        m_costListId = costListId_
    End Sub

    Public ReadOnly Property CostListId() As Integer
        Get
            Return m_costListId
        End Get
    End Property

    Public Property CostListName() As String
        Get
            Return m_costListName
        End Get
        Set(ByVal value As String)
            ' The flag is raised on every assignment, even one that repeats the current name.
            UpdateFlags.AddUpdateFlag(CostListConditionalFieldUpdateFlags_Enum.cfufName)
            m_costListName = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedName() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(CostListConditionalFieldUpdateFlags_Enum.cfufName)
        End Get
    End Property
    Private m_supplierId As Integer
    Private m_supplierName As String

    Public ReadOnly Property SupplierId() As Integer
        Get
            Return m_supplierId
        End Get
    End Property

    Public ReadOnly Property SupplierName() As String
        Get
            Return m_supplierName
        End Get
    End Property

    ''' <summary>
    ''' Sets the id and the name together without raising any update flag, unlike CostListName.
    ''' </summary>
    Friend Sub SetSupplier(ByVal supplierId_ As Integer, _
   ByVal supplierName_ As String)
        m_supplierId = supplierId_
        m_supplierName = supplierName_
    End Sub

    Friend Enum CostListConditionalFieldUpdateFlags_Enum
        'Possible flags:
        cfufName = 1
        cfufPostUltimate_CostList = 2
    End Enum

End Class
