''' <summary>
''' Describes a ship-to location with a name, an address, a sequence number and an inactive flag,
''' and tracks which fields the caller changed. Public setters add bits from
''' ShipToLocationConditionalFieldUpdateFlags_Enum to UpdateFlags. The Address is also checked for
''' its own changes, and ClearUpdateFlags resets both levels together. The id and sequence number
''' are set only through friend methods that raise no flag.
''' </summary>
Public Class ShipToLocation
    Inherits JTObject

#Region " Class Global Variables "

    Private m_address As Address
    Private m_shipToLocationId As Integer
    Private m_shipToLocationName As String
    Private m_seqNum As Integer
    Private m_isInactive As Boolean

#End Region

#Region " Friend Enums "

    'These are the conditional fields for the builtInFieldValues.
    Friend Enum ShipToLocationConditionalFieldUpdateFlags_Enum
        cfufShipToLocationName = 1
        cfufAddress = 2
        cfufSeqNum = 4
        cfufIsInactive = 8
        cfufPostUltimate_ShipToLocation = 16
    End Enum

#End Region

    ''' <summary>
    ''' Declared with Overloads rather than Overrides, so a call made through a JTObject reference
    ''' runs only the base method and leaves the Address flags as they were.
    ''' </summary>
    Friend Overloads Sub ClearUpdateFlags()
        MyBase.ClearUpdateFlags()
        ' Clears the Address's flags too, so a saved location does not keep reporting a dirty
        ' address.
        If Not Me.Address Is Nothing Then
            Me.Address.ClearUpdateFlags()
        End If
    End Sub

    Friend ReadOnly Property ModifiedIsInactive As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(ShipToLocationConditionalFieldUpdateFlags_Enum.cfufIsInactive)
        End Get
    End Property

    Friend ReadOnly Property ModifiedAddress As Boolean
        Get
            ' Replacing the Address counts as a change even when the new one is unmodified.
            ' Otherwise the current Address's own dirty state decides, and with no Address the
            ' result is False.
            If Me.UpdateFlags.AreFlagsSet(ShipToLocationConditionalFieldUpdateFlags_Enum.cfufAddress) Then Return True
            If Me.Address Is Nothing Then Return False
            Return Me.Address.Modified
        End Get
    End Property

    Public Property IsInactive As Boolean
        Get
            Return m_isInactive
        End Get
        Set(value As Boolean)
            Me.UpdateFlags.AddUpdateFlag(ShipToLocationConditionalFieldUpdateFlags_Enum.cfufIsInactive)
            m_isInactive = value
        End Set
    End Property

    Public Sub New(ByVal shipToLocationName_ As String)
        ' The name goes through its setter, so a location built by name starts with its name
        ' flagged.
        Me.ShipToLocationName = shipToLocationName_
    End Sub

    Public Sub New(ByVal shipToLocationId_ As Integer)
        ' Building by id raises no flags.
        Me.SetShipToLocationId(shipToLocationId_)
    End Sub

    Public Property Address As Address
        Get
            Return m_address
        End Get
        Set(ByVal value As Address)
            Me.UpdateFlags.AddUpdateFlag(ShipToLocationConditionalFieldUpdateFlags_Enum.cfufAddress)
            m_address = value
        End Set
    End Property

    Public ReadOnly Property ShipToLocationId As Integer
        Get
            Return m_shipToLocationId
        End Get
    End Property
    Friend Sub SetShipToLocationId(ByVal id_ As Integer)
        m_shipToLocationId = id_
    End Sub

    Public Property ShipToLocationName As String
        Get
            Return m_shipToLocationName
        End Get
        Set(ByVal value As String)
            Me.UpdateFlags.AddUpdateFlag(ShipToLocationConditionalFieldUpdateFlags_Enum.cfufShipToLocationName)
            m_shipToLocationName = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedShipToLocationName As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(ShipToLocationConditionalFieldUpdateFlags_Enum.cfufShipToLocationName)
        End Get
    End Property

    Public ReadOnly Property SeqNum As Integer
        Get
            Return m_seqNum
        End Get
    End Property
    Friend Sub SetSeqNum(ByVal seqNum_ As Integer)
        ' Unlike UnitOfMeasure.SetSeqNum, this raises no update flag.
        Me.m_seqNum = seqNum_
    End Sub

    Public Overrides Function ToString() As String
        ' Returns Nothing for a location built by id and never named.
        Return ShipToLocationName
    End Function
End Class
