''' <summary>
''' Represents a miscellaneous purchase order line on top of the material line base, keeping a
''' free-text item description and raising an update flag whenever that description is assigned,
''' which ModifiedMiscItemDescription later reads back.
''' </summary>
Public Class PurchaseOrderMiscellaneousLine
    Inherits PurchaseOrderMaterialLine

    Friend Enum PurchaseOrderMiscellaneousLineUpdateFlags_Enum
        cfufMiscItemDescription = 8
        cfufPostUltimate_PurchaseOrderMiscellaneousLine = 16
    End Enum

    Public Sub New(ByVal purchaseOrderOrPurchaseOrderLineId_ As Integer, ByVal isPOIdForLineCreation_ As Boolean)
        ' The flag decides which id slot gets the value, so New(42, True) passes order id 42 with
        ' line id 0, and New(42, False) passes order id 0 with line id 42.
        MyBase.New( _
            IIFG(Of Integer)(isPOIdForLineCreation_, purchaseOrderOrPurchaseOrderLineId_, 0), _
            IIFG(Of Integer)(isPOIdForLineCreation_, 0, purchaseOrderOrPurchaseOrderLineId_), _
            PurchaseOrderLineType_Enum.Miscellaneous)
    End Sub

    ''' <summary>
    ''' Sets both ids directly, for a line whose order and line ids are both known.
    ''' </summary>
    Friend Sub New(ByVal poId_ As Integer, ByVal poLineId_ As Integer)
        MyBase.New(poId_, poLineId_, PurchaseOrderLineType_Enum.Miscellaneous)
    End Sub

    Private m_miscItemDescription As String
    Public Property MiscItemDescription() As String
        Get
            Return m_miscItemDescription
        End Get
        Set(ByVal Value As String)
            ' The flag is set on every assignment, even when the new value equals the old one.
            UpdateFlags.AddUpdateFlag(PurchaseOrderMiscellaneousLineUpdateFlags_Enum.cfufMiscItemDescription)
            m_miscItemDescription = Value
        End Set
    End Property

    Friend ReadOnly Property ModifiedMiscItemDescription() As Boolean
        Get
            ' True once the setter has run.
            ModifiedMiscItemDescription = UpdateFlags.AreAnyFlagsSet(PurchaseOrderMiscellaneousLineUpdateFlags_Enum.cfufMiscItemDescription)
        End Get
    End Property
End Class
