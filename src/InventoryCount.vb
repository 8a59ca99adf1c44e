''' <summary>
''' Inventory count with an id, a name and a frozen state. Changes to the name and to Frozen add bit
''' flags to the inherited UpdateFlags, which ModifiedName and ModifiedFrozen read back. The Friend
''' constructor sets Frozen exactly when a frozen timestamp is given, without marking anything
''' modified, and the public one takes only an id. Setting Frozen clears FrozenBy and
''' FrozenTimestamp, which SetFrozen can fill again without touching the flags.
''' </summary>
Public Class InventoryCount
    Inherits JTObject

#Region " ConditionalFieldUpdateFlags_Enum "

    ''' <summary>
    ''' Distinct powers of two, so several can be set at once and each tested on its own with
    ''' AreFlagsSet.
    ''' </summary>
    Friend Enum InventoryCountConditionalFieldUpdateFlags_Enum
        cfufName = &H1
        cfufFrozen = &H2
        cfufPostUltimate_InventoryCount = &H4
    End Enum

#End Region

#Region " Construction "

    Friend Sub New(ByVal inventoryCountId_ As Integer, _
                   ByVal inventoryCountName_ As String, _
                   ByVal frozenTimestamp_ As DateTime?, _
                   ByVal frozenBy_ As String)
        ' Frozen is derived from the timestamp: a value gives True and Nothing gives False, while
        ' FrozenBy is stored as given either way.
        m_frozen = frozenTimestamp_.HasValue
        m_frozenBy = frozenBy_
        m_frozenTimestamp = frozenTimestamp_
        m_inventoryCountId = inventoryCountId_
        m_inventoryCountName = inventoryCountName_
    End Sub

    Public Sub New(ByVal inventoryCountId_ As Integer)
        m_inventoryCountId = inventoryCountId_
    End Sub

#End Region

#Region " ID (Not Conditional) "

    Private m_inventoryCountId As Integer
    Public ReadOnly Property InventoryCountId As Integer
        Get
            Return m_inventoryCountId
        End Get
    End Property
    Friend Sub SetInventoryCountId(ByVal id_ As Integer)
        m_inventoryCountId = id_
    End Sub

#End Region

#Region " Name (Conditional) "

    Private m_inventoryCountName As String
    Public Property InventoryCountName As String
        Get
            Return m_inventoryCountName
        End Get
        Set(ByVal value As String)
            UpdateFlags.AddUpdateFlag(InventoryCountConditionalFieldUpdateFlags_Enum.cfufName)
            m_inventoryCountName = value
        End Set
    End Property

    Friend ReadOnly Property ModifiedName As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(InventoryCountConditionalFieldUpdateFlags_Enum.cfufName)
        End Get
    End Property

#End Region

#Region " Frozen (Conditional) "

    Private m_frozenTimestamp As DateTime?
    Public ReadOnly Property FrozenTimestamp As DateTime?
        Get
            Return m_frozenTimestamp
        End Get
    End Property

    Private m_frozenBy As String
    Public ReadOnly Property FrozenBy As String
        Get
            Return m_frozenBy
        End Get
    End Property

    Private m_frozen As Boolean
    Public Property Frozen As Boolean
        Get
            Return m_frozen
        End Get
        Set(ByVal value As Boolean)
            ' The flag is added even if the value is unchanged, and the stored timestamp and user
            ' are dropped whether freezing or unfreezing.
            m_frozen = value
            UpdateFlags.AddUpdateFlag(InventoryCountConditionalFieldUpdateFlags_Enum.cfufFrozen)
            m_frozenBy = Nothing
            m_frozenTimestamp = Nothing
        End Set
    End Property

    Friend ReadOnly Property ModifiedFrozen As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(InventoryCountConditionalFieldUpdateFlags_Enum.cfufFrozen)
        End Get
    End Property

    ''' <summary>
    ''' Sets only the timestamp and the user; m_frozen and the update flags stay as they are.
    ''' </summary>
    Friend Sub SetFrozen(ByVal frozenTimestamp_ As DateTime?, _
                   ByVal frozenBy_ As String)
        m_frozenTimestamp = frozenTimestamp_
        m_frozenBy = frozenBy_
    End Sub

#End Region


End Class
