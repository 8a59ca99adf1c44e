''' <summary>
''' Abstract base for filters; each subclass must supply its own Clone.
''' </summary>
Public MustInherit Class Filter
    Implements IFilter

    Public MustOverride Function Clone() As Object Implements IFilter.Clone

    Protected Sub New()
    End Sub

End Class
