''' <summary>
''' Combines enumerating values with ICloneable. DoIncludeNone is a separate flag beyond the
''' enumerated values.
''' </summary>
Friend Interface IGenericListOfValuesFilterValues(Of V)
	Inherits IEnumerable(Of V), ICloneable

	Function DoIncludeNone() As Boolean

End Interface
