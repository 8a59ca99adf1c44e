''' <summary>
''' Filters on purchase order status by pairing a set of status values with an invert switch, and
''' leaves storage and description text to the generic list-of-values classes.
''' PurchaseOrderStatusFilterValues wraps the value list, and PurchaseOrderStatusFilter wraps the
''' generic filter that holds Invert and those values. Each property passes through to the wrapped
''' object. Cloning the filter also clones its values object.
''' </summary>
Public Class PurchaseOrderStatusFilterValues
  Implements IGenericListOfValuesFilterValues(Of PurchaseOrder.PurchaseOrderStatusType_Enum)

#Region " Member variables "

  Private m_genericLOVFilterValues As GenericListOfValuesFilterValues(Of PurchaseOrder.PurchaseOrderStatusType_Enum)

#End Region


#Region " IEnumerable Implementation "

  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of PurchaseOrder.PurchaseOrderStatusType_Enum) Implements System.Collections.Generic.IEnumerable(Of PurchaseOrder.PurchaseOrderStatusType_Enum).GetEnumerator
    Return m_genericLOVFilterValues.GetEnumerator
  End Function

  Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return m_genericLOVFilterValues.GetEnumerator1
  End Function

#End Region


  Sub New()
  End Sub
  Sub New(ByVal values_ As IEnumerable(Of PurchaseOrder.PurchaseOrderStatusType_Enum))
    m_genericLOVFilterValues = New GenericListOfValuesFilterValues(Of PurchaseOrder.PurchaseOrderStatusType_Enum)(values_)
  End Sub

  Public ReadOnly Property Values() As List(Of PurchaseOrder.PurchaseOrderStatusType_Enum) Implements IGenericListOfValuesFilterValues(Of PurchaseOrder.PurchaseOrderStatusType_Enum).Values
    Get
      Return m_genericLOVFilterValues.Values
    End Get
  End Property

  Friend Function DoIncludeNone() As Boolean Implements IGenericListOfValuesFilterValues(Of PurchaseOrder.PurchaseOrderStatusType_Enum).DoIncludeNone
    ' Passes the wrapped object's include-none answer through unchanged; no constructor here takes
    ' an include-none argument.
    Return m_genericLOVFilterValues.DoIncludeNone
  End Function

  Public Function Clone() As Object Implements System.ICloneable.Clone
    ' Builds a new wrapper from the current Values list; unlike its account-status counterpart,
    ' this Clone is Public.
    Return New PurchaseOrderStatusFilterValues(Values)
  End Function


End Class

Public Class PurchaseOrderStatusFilter
  Inherits Filter

#Region " Member variables "

  Private m_genericLOVFilter As GenericListOfValuesFilter(Of PurchaseOrder.PurchaseOrderStatusType_Enum, PurchaseOrderStatusFilterValues)

#End Region


#Region " Constructors "

  Public Sub New()
    ' The CType picks this overload; a bare Nothing would also fit the sequence and single-status
    ' overloads.
    Me.New(False, CType(Nothing, PurchaseOrderStatusFilterValues))
  End Sub
  Public Sub New(ByVal invert_ As Boolean, ByVal values_ As PurchaseOrderStatusFilterValues)
    m_genericLOVFilter = New GenericListOfValuesFilter(Of PurchaseOrder.PurchaseOrderStatusType_Enum, PurchaseOrderStatusFilterValues)(invert_, values_)
  End Sub
  Public Sub New(ByVal invert_ As Boolean, ByVal values_ As IEnumerable(Of PurchaseOrder.PurchaseOrderStatusType_Enum))
    Me.New(invert_, New PurchaseOrderStatusFilterValues(values_))
  End Sub
  Public Sub New(ByVal invert_ As Boolean, ByVal value_ As PurchaseOrder.PurchaseOrderStatusType_Enum)
    ' {value_} is a one-element status array, so a single status follows the same path as a list
    ' of them.
    Me.New(invert_, {value_})
  End Sub
  Public Sub New(ByVal value_ As PurchaseOrder.PurchaseOrderStatusType_Enum)
    Me.New(False, {value_})
  End Sub

#End Region


  Public Overrides Function Clone() As Object
    ' Carries over the current Invert and gives the new filter its own cloned values object.
    Return New PurchaseOrderStatusFilter(Invert, CType(Values.Clone, PurchaseOrderStatusFilterValues))
  End Function

#Region " Properties "

  Public Property Invert() As Boolean
    Get
      Return m_genericLOVFilter.Invert
    End Get
    Set(ByVal value As Boolean)
      m_genericLOVFilter.Invert = value
    End Set
  End Property

  Public ReadOnly Property Values() As PurchaseOrderStatusFilterValues
    Get
      Return m_genericLOVFilter.Values
    End Get
  End Property

#End Region

  Public Function BuildDescription(ByVal fieldName_ As String) As String
    ' Five statuses get labels, each being its enum member name from ToString; for example,
    ' Received maps to "Received". The dictionary is rebuilt on every call.
    Return m_genericLOVFilter.BuildDescription(fieldName_, BuildDictionaryFromEnumeration( _
      {PurchaseOrder.PurchaseOrderStatusType_Enum.NotOrdered, _
        PurchaseOrder.PurchaseOrderStatusType_Enum.Ordered, _
        PurchaseOrder.PurchaseOrderStatusType_Enum.OverFilled, _
        PurchaseOrder.PurchaseOrderStatusType_Enum.PartiallyFilled, _
        PurchaseOrder.PurchaseOrderStatusType_Enum.Received}))
  End Function

End Class
