''' <summary>
''' Filters on account status by pairing a chosen set of status values with an invert switch, and
''' leaves storage and description text to the generic list-of-values classes.
''' AccountStatusFilterValues wraps the value list, and AccountStatusFilter wraps the generic filter
''' that holds both Invert and those values. Every property passes straight through to the wrapped
''' object, so reads and writes never touch local state. Cloning goes from the filter down to its
''' values, building new wrapper objects around the current list.
''' </summary>
Public Class AccountStatusFilterValues
  Implements IGenericListOfValuesFilterValues(Of Account.AccountStatusType_Enum)

#Region " Member variables "

  Private m_genericLOVFilterValues As GenericListOfValuesFilterValues(Of Account.AccountStatusType_Enum)

#End Region

#Region " IEnumerable Implementation "

  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Account.AccountStatusType_Enum) Implements System.Collections.Generic.IEnumerable(Of Account.AccountStatusType_Enum).GetEnumerator
    Return m_genericLOVFilterValues.GetEnumerator
  End Function

  Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return m_genericLOVFilterValues.GetEnumerator1
  End Function

#End Region

  Sub New()
  End Sub
  Sub New(ByVal values_ As IEnumerable(Of Account.AccountStatusType_Enum))
    m_genericLOVFilterValues = New GenericListOfValuesFilterValues(Of Account.AccountStatusType_Enum)(values_)
  End Sub

  Public ReadOnly Property Values() As List(Of Account.AccountStatusType_Enum) Implements IGenericListOfValuesFilterValues(Of Account.AccountStatusType_Enum).Values
    Get
      Return m_genericLOVFilterValues.Values
    End Get
  End Property

  Friend Function DoIncludeNone() As Boolean Implements IGenericListOfValuesFilterValues(Of Account.AccountStatusType_Enum).DoIncludeNone
    Return m_genericLOVFilterValues.DoIncludeNone
  End Function

  Friend Function Clone() As Object Implements System.ICloneable.Clone
    ' Builds a new wrapper from the current Values list; Clone on AccountStatusFilter relies on
    ' this so the copied filter gets its own values object.
    Return New AccountStatusFilterValues(Values)
  End Function

End Class

Public Class AccountStatusFilter
  Inherits Filter

#Region " Member variables "

  Private m_genericLOVFilter As GenericListOfValuesFilter(Of Account.AccountStatusType_Enum, AccountStatusFilterValues)

#End Region


#Region " Constructors "

  Public Sub New()
    ' The CType is needed for overload resolution: a bare Nothing would fit the values-object,
    ' sequence and single-status overloads alike.
    Me.New(False, CType(Nothing, AccountStatusFilterValues))
  End Sub
  Public Sub New(ByVal invert_ As Boolean, ByVal values_ As AccountStatusFilterValues)
    m_genericLOVFilter = New GenericListOfValuesFilter(Of Account.AccountStatusType_Enum, AccountStatusFilterValues)(invert_, values_)
  End Sub
  Public Sub New(ByVal invert_ As Boolean, ByVal values_ As IEnumerable(Of Account.AccountStatusType_Enum))
    Me.New(invert_, New AccountStatusFilterValues(values_))
  End Sub
  Public Sub New(ByVal invert_ As Boolean, ByVal value_ As Account.AccountStatusType_Enum)
    ' The array literal {value_} becomes a one-element status array and so reaches the sequence
    ' overload, which means a single status goes through the same wrapping path as a list.
    Me.New(invert_, {value_})
  End Sub
  Public Sub New(ByVal value_ As Account.AccountStatusType_Enum)
    Me.New(False, {value_})
  End Sub

#End Region


  Public Overrides Function Clone() As Object
    Return New AccountStatusFilter(Invert, CType(Values.Clone, AccountStatusFilterValues))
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

  Public ReadOnly Property Values() As AccountStatusFilterValues
    Get
      Return m_genericLOVFilter.Values
    End Get
  End Property

#End Region

  Public Function BuildDescription(ByVal fieldName_ As String) As String
    ' Only Active and Inactive are given labels, each labelled with its enum member name through
    ' ToString; for example, Active maps to "Active".
    Return m_genericLOVFilter.BuildDescription(fieldName_, BuildDictionaryFromEnumeration( _
      {Account.AccountStatusType_Enum.Active, _
        Account.AccountStatusType_Enum.Inactive}))
  End Function

End Class
