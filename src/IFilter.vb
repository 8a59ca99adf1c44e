''' <summary>
''' A filter that can copy itself.
''' </summary>
Public Interface IFilter

    Function Clone() As Object

End Interface
