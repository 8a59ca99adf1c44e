''' <summary>
''' Filters a custom field against a set of Int32 value ids, with an invert switch, by delegating to
''' the generic list-of-values filter. The ids carry no names, so BuildDescription needs the caller
''' to supply the id-to-label dictionary.
''' </summary>
Public Class ListOfValuesFilter
  Implements ICustomFieldFilter

#Region " Member Variables "

  Private m_genericLOVFilter As GenericListOfValuesFilter(Of Int32, ListOfValuesFilterValues)

#End Region


  Sub New()
    ' Only one two-argument overload exists, so a bare Nothing needs no cast here.
    Me.New(False, Nothing)
  End Sub
  Sub New(ByVal invert_ As Boolean, ByVal values_ As ListOfValuesFilterValues)
    m_genericLOVFilter = New GenericListOfValuesFilter(Of Int32, ListOfValuesFilterValues)(invert_, values_)
  End Sub
  Sub New(ByVal invert_ As Boolean, ByVal values_ As IEnumerable(Of Int32), ByVal includeNoneInValues_ As Boolean)
    ' The include-none flag travels inside the values object rather than in the filter itself.
    Me.New(invert_, New ListOfValuesFilterValues(includeNoneInValues_, values_))
  End Sub

  Public ReadOnly Property FilterType() As ICustomFieldFilter.CustomFieldFilterType_Enum Implements ICustomFieldFilter.FilterType
    Get
      Return ICustomFieldFilter.CustomFieldFilterType_Enum.ListOfValues
    End Get
  End Property

  ''' <summary>
  ''' Builds a new filter from the current Invert and a copy of Values.
  ''' </summary>
  Public Function Clone() As Object Implements IFilter.Clone
    Return New ListOfValuesFilter(Invert, CType(Values.Clone, ListOfValuesFilterValues))
  End Function

  Public Function BuildDescription(ByVal fieldName_ As String, ByVal lovValues_ As Dictionary(Of Int32, String)) As String
    ' Labels come entirely from lovValues_; this class adds no text of its own.
    Return m_genericLOVFilter.BuildDescription(fieldName_, lovValues_)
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

  Public ReadOnly Property Values() As ListOfValuesFilterValues
    Get
      Return m_genericLOVFilter.Values
    End Get
  End Property

#End Region


End Class
