''' <summary>
''' Enumerable, cloneable list of values of type V, plus a DoIncludeNone query.
''' </summary>
Friend Interface IGenericListOfValuesFilterValues(Of V)
	Inherits IEnumerable(Of V), ICloneable

	Function DoIncludeNone() As Boolean

	ReadOnly Property Values() As List(Of V)

End Interface
