''' <summary>
''' Filter on a custom field that reports which of four value kinds it filters.
''' </summary>
Public Interface ICustomFieldFilter
	Inherits IFilter

	Enum CustomFieldFilterType_Enum
		Text = 1
		Numbers = 2
		Dates = 3
		ListOfValues = 4
	End Enum

	ReadOnly Property FilterType() As CustomFieldFilterType_Enum
End Interface
