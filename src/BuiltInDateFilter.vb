''' <summary>
''' Pairs a field of type F with a DateFilter through the base class; Clone copies the DateFilter
''' but passes the same Field value.
''' </summary>
Friend Class BuiltInDateFilter(Of F)
    Inherits BuiltInFilter(Of F, DateFilter)
    Public Sub New(ByVal field_ As F, _
                   ByVal dateFilter_ As DateFilter)
        MyBase.New(field_, dateFilter_)
    End Sub

    Public Function Clone() As BuiltInDateFilter(Of F)
        Return New BuiltInDateFilter(Of F)(Me.Field, DirectCast(Me.Filter.Clone, DateFilter))
    End Function
End Class
