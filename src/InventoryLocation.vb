' Represents an inventory location, identified either by id or by name. Changes to its two
' editable fields, name and inactive status, are recorded in UpdateFlags from JTObject, and
' ModifiedInventoryLocationName and ModifiedIsInactive let other code read those flags back. The
' name constructor assigns through the property setter, so a location built by name starts with
' its name flag set, while one built by id starts with no flags set.
Option Strict On

Public Class InventoryLocation
    Inherits JTObject

    Private m_inventoryLocationId As Integer
    Private m_inventoryLocationName As String
    Private m_isInactive As Boolean

    Friend ReadOnly Property ModifiedIsInactive() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(InventoryLocationConditionalFieldUpdateFlags_Enum.cfufIsInactive)
        End Get
    End Property
    ''' <summary>
    ''' Goes through SetInventoryLocationId, which records no flag, so the new object reports
    ''' nothing modified.
    ''' </summary>
    Public Sub New(ByVal inventoryLocationId_ As Integer)
        SetInventoryLocationId(inventoryLocationId_)
    End Sub

    Public Sub New(ByVal inventoryLocationName_ As String)
        InventoryLocationName = inventoryLocationName_
    End Sub

    Public Property IsInactive() As Boolean
        Get
            Return m_isInactive
        End Get
        Set(ByVal value As Boolean)
            ' The flag is set even when the value is unchanged, so assigning False to a location
            ' that is already active still counts as a change.
            UpdateFlags.AddUpdateFlag(InventoryLocationConditionalFieldUpdateFlags_Enum.cfufIsInactive)
            m_isInactive = value
        End Set
    End Property

    Public ReadOnly Property InventoryLocationId() As Integer
        Get
            Return m_inventoryLocationId
        End Get
    End Property

    Friend Sub SetInventoryLocationId(ByVal id_ As Integer)
        m_inventoryLocationId = id_
    End Sub

    Public Property InventoryLocationName() As String
        Get
            Return m_inventoryLocationName
        End Get
        Set(ByVal value As String)
            UpdateFlags.AddUpdateFlag(InventoryLocationConditionalFieldUpdateFlags_Enum.cfufInventoryLocationName)
            m_inventoryLocationName = value
        End Set
    End Property

    Friend ReadOnly Property ModifiedInventoryLocationName() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(InventoryLocationConditionalFieldUpdateFlags_Enum.cfufInventoryLocationName)
        End Get
    End Property

    ''' <summary>
    ''' Distinct powers of two so the flags can be combined in one set.
    ''' </summary>
    Friend Enum InventoryLocationConditionalFieldUpdateFlags_Enum As Integer
        cfufInventoryLocationName = 1
        cfufIsInactive = 2
        cfufPostUltimate_InventoryLocation = 4
    End Enum

End Class
