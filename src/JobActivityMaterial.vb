' Represents material used on a job activity. It holds one PurchaseProductVariantAllocation, which
' carries the variant, job, activity, type and unserialized quantity, plus a container of serial
' number allocations. Most read properties forward to that allocation, so it is the single source
' for those values. Both public constructors pass through the Friend constructor, which builds the
' two parts and then clears the flags so that a new object starts out unmodified. Serial
' allocations can be added by name or by id, and each one is tagged with this material's
' JobActivityId.
Option Strict On

Public Class JobActivityMaterial
    Inherits JTObject

    Private m_serialNumberAllocations As SerialNumberAllocationContainer
    Private m_purchaseProductVariantAllocation As PurchaseProductVariantAllocation

    ''' <summary>
    ''' This relies on both the container and the allocation being present, which the Friend
    ''' constructor guarantees. Because it Shadows, a call through a base-typed reference skips the
    ''' nested clears.
    ''' </summary>
    Friend Shadows Sub ClearUpdateFlags()
        MyBase.ClearUpdateFlags()
        SerialNumberAllocations.ClearUpdateFlags()
        Me.PurchaseProductVariantAllocation.ClearUpdateFlags()
    End Sub

    Public Sub New(ByVal jobActivityId_ As Integer, ByVal purchaseProductVariantId_ As Integer)
        ' Identifies the variant by id alone, passing no variant object and zero or Nothing for
        ' the job and type fields.
        Me.New(Nothing, purchaseProductVariantId_, Nothing, 0, Nothing, jobActivityId_, 0, Nothing, 0D)
    End Sub

    Public Sub New(ByVal jobActivityId_ As Integer, ByVal purchaseProductVariant_ As PurchaseProductVariant)
        ' Identifies the variant by object, so the variant id passed on is 0.
        Me.New(purchaseProductVariant_, 0, Nothing, 0, Nothing, jobActivityId_, 0, Nothing, 0D)
    End Sub

    Friend Sub New(ByVal ppvForCreate_ As PurchaseProductVariant, ByVal pvId_ As Integer, ByVal pvName_ As String, ByVal jobId_ As Integer, ByVal jobName_ As String, ByVal jaId_ As Integer, ByVal atId_ As Integer, ByVal atName_ As String, ByVal unserializedQuantity_ As Decimal)
        m_serialNumberAllocations = New SerialNumberAllocationContainer
        m_purchaseProductVariantAllocation = New PurchaseProductVariantAllocation(ppvForCreate_, pvId_, pvName_, jobId_, jobName_, jaId_, atId_, atName_, unserializedQuantity_)
        ' Called from within this class, so it binds to the shadowing version and resets both the
        ' container and the allocation as well as the base flags.
        ClearUpdateFlags()
    End Sub

    Public Sub AddSerialNumberAllocation(ByVal serialNumberName_ As String, ByVal quantity_ As Decimal)
        ' JobActivityId is read from the allocation, so each added allocation carries the activity
        ' given at construction.
        SerialNumberAllocations.AddAllocation(New SerialNumberAllocation(JobActivityId, serialNumberName_, quantity_))
    End Sub

    Public Sub AddSerialNumberAllocation(ByVal serialNumberId_ As Integer, ByVal quantity_ As Decimal)
        SerialNumberAllocations.AddAllocation(New SerialNumberAllocation(JobActivityId, serialNumberId_, quantity_))
    End Sub

    Public ReadOnly Property SerialNumberAllocations() As SerialNumberAllocationContainer
        Get
            Return m_serialNumberAllocations
        End Get
    End Property

    Friend ReadOnly Property ModifiedSerialNumberAllocations() As Boolean
        Get
            ' Reports only serial allocation changes; changes to the variant allocation are not
            ' included here.
            Return SerialNumberAllocations.Modified
        End Get
    End Property

    Public ReadOnly Property PurchaseProductVariantAllocation() As PurchaseProductVariantAllocation
        Get
            Return m_purchaseProductVariantAllocation
        End Get
    End Property

    Public ReadOnly Property PurchaseProductVariantId() As Integer
        Get
            Return Me.PurchaseProductVariantAllocation.PurchaseProductVariantId
        End Get
    End Property

    Public ReadOnly Property PurchaseProductVariantName() As String
        Get
            Return Me.PurchaseProductVariantAllocation.PurchaseProductVariantName
        End Get
    End Property

    Public ReadOnly Property JobId() As Integer
        Get
            Return Me.PurchaseProductVariantAllocation.JobId
        End Get
    End Property

    Public ReadOnly Property JobName() As String
        Get
            Return Me.PurchaseProductVariantAllocation.JobName
        End Get
    End Property

    Public ReadOnly Property JobActivityId() As Integer
        Get
            Return Me.PurchaseProductVariantAllocation.JobActivityId
        End Get
    End Property

    Public ReadOnly Property JobActivityTypeId() As Integer
        Get
            Return Me.PurchaseProductVariantAllocation.JobActivityTypeId
        End Get
    End Property

    Public ReadOnly Property JobActivityTypeName() As String
        Get
            Return Me.PurchaseProductVariantAllocation.JobActivityTypeName
        End Get
    End Property

    Friend Property PurchaseProductVariantForCreate() As PurchaseProductVariant
        Get
            Return Me.PurchaseProductVariantAllocation.PurchaseProductVariantForCreate
        End Get
        Set(ByVal Value As PurchaseProductVariant)
            ' Writes straight through to the allocation, so both properties always show the same
            ' object.
            Me.PurchaseProductVariantAllocation.PurchaseProductVariantForCreate = Value
        End Set
    End Property

    Friend Enum JobActivityMaterialConditionalFieldUpdateFlags_Enum As Integer
        cfufOrderedQuantity = 1
        cfufUnitCost = 2
        cfufIsTaxable = 4
        cfufPostUltimate_PurchaseOrder = 8
    End Enum

End Class
