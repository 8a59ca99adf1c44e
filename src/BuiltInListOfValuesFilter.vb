''' <summary>
''' Pairs a field of type F with a ListOfValuesFilter, and Clone copies the same field value
''' together with a cloned filter.
''' </summary>
Friend Class BuiltInListOfValuesFilter(Of F)
  Inherits BuiltInFilter(Of F, ListOfValuesFilter)

  Sub New(ByVal field_ As F, ByVal listOfValuesFilter_ As ListOfValuesFilter)
    MyBase.New(field_, listOfValuesFilter_)
  End Sub

  Public Function Clone() As BuiltInListOfValuesFilter(Of F)
    Return New BuiltInListOfValuesFilter(Of F)(Field, CType(Filter.Clone, ListOfValuesFilter))
  End Function

End Class
