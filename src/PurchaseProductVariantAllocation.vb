Imports System.Diagnostics


''' <summary>
''' Represents a purchase entry from <see cref="PurchaseProductVariant">PurchaseProductVariant</see> to <see cref="Job">Job</see>
''' </summary>
Public Class PurchaseProductVariantAllocation
   Inherits JTObject

   ''' <summary>
   ''' Quantity is the only tracked field. cfufPostUltimate_PurchaseProductVariantAllocation
   ''' takes bit 2.
   ''' </summary>
   Friend Enum PurchaseProductVariantAllocationConditionalFieldUpdateFlags_Enum
      cfufQuantity = 1
      cfufPostUltimate_PurchaseProductVariantAllocation = 2
   End Enum

   ''' <summary>
   ''' Quantity is written straight to its field rather than through the property, so a new
   ''' allocation does not report ModifiedQuantity. The job, activity and variant values are
   ''' fixed here and have no setters.
   ''' </summary>
   Friend Sub New(ppvForCreate_ As PurchaseProductVariant, pvId_ As Int32, pvName_ As String, jobId_ As Int32, jobName_ As String, jaId_ As Int32, atId_ As Int32, atName_ As String, quantity_ As Decimal)
      m_ppvForCreate = ppvForCreate_
      m_quantity = quantity_

      m_jobId = jobId_
      m_jobName = jobName_
      m_jobActivityId = jaId_
      m_jobActivityTypeId = atId_
      m_jobActivityTypeName = atName_

      m_purchaseProductVariantId = pvId_
      m_purchaseProductVariantName = pvName_
   End Sub
   ''' <summary>
   ''' Gets/sets the quantity
   ''' </summary>
   Public Property Quantity As Decimal
      Get
         Return m_quantity
      End Get
      Set(value As Decimal)
         ' The value is not checked, so zero or a negative quantity is stored and flagged like
         ' any other value.
         m_quantity = value
         UpdateFlags.AddUpdateFlag(CInt(PurchaseProductVariantAllocationConditionalFieldUpdateFlags_Enum.cfufQuantity))
      End Set
   End Property

   Friend ReadOnly Property ModifiedQuantity As Boolean
      Get
         ' True after any Quantity assignment since the flags were last cleared, even if the
         ' value did not change.
         Return (UpdateFlags.AreAnyFlagsSet(CInt(PurchaseProductVariantAllocationConditionalFieldUpdateFlags_Enum.cfufQuantity)))
      End Get
   End Property

   Private m_jobId As Int32

   Private m_jobName As String
   Private m_jobActivityId As int32
   Private m_jobActivityTypeId As Int32
   Private m_jobActivityTypeName As String

   Private m_purchaseProductVariantId As Int32
   Private m_purchaseProductVariantName As String

   Private m_ppvForCreate As PurchaseProductVariant

   ''' <summary>
   ''' Gets the purchase product variant id for this allocation
   ''' </summary>
   Public ReadOnly Property PurchaseProductVariantId As Int32
      Get
         Return m_purchaseProductVariantId
      End Get
   End Property

   ''' <summary>
   ''' Gets the purchase product variant name for this allocation
   ''' </summary>
   Public ReadOnly Property PurchaseProductVariantName As String
      Get
         Return m_purchaseProductVariantName
      End Get
   End Property

   ''' <summary>
   ''' Gets the id of the job with which the purchase product variant allocation is associated
   ''' </summary>
   Public ReadOnly Property JobId As Int32
      Get
         Return m_jobId
      End Get
   End Property

   ''' <summary>
   ''' Gets the name of the job with which the purchase product variant allocation is associated
   ''' </summary>
   Public ReadOnly Property JobName As String
      Get
         Return m_jobName
      End Get
   End Property

   ''' <summary>
   ''' Gets the id of the job activity with which the purchase product variant allocation is associated
   ''' </summary>
   Public ReadOnly Property JobActivityId As Int32
      Get
         Return m_jobActivityId
      End Get
   End Property

   ''' <summary>
   ''' Gets the id of the job activity type with which the purchase product variant allocation is associated
   ''' </summary>
   Public ReadOnly Property JobActivityTypeId As Int32
      Get
         Return m_jobActivityTypeId
      End Get
   End Property

   ''' <summary>
   ''' Gets the name of the job activity type with which the purchase product variant allocation is associated
   ''' </summary>
   Public ReadOnly Property JobActivityTypeName As String
      Get
         Return m_jobActivityTypeName
      End Get
   End Property

   ''' <summary>
   ''' Changing this reference sets no update flag, so it never makes the allocation count as
   ''' modified.
   ''' </summary>
   Friend Property PurchaseProductVariantForCreate As PurchaseProductVariant
      Get
         Return m_ppvForCreate
      End Get
      Set(value As PurchaseProductVariant)
         m_ppvForCreate = value
      End Set
   End Property

   Private m_quantity As Decimal
End Class
