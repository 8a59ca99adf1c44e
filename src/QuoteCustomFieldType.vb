''' <summary>
''' Extension of <see cref="CustomFieldType">CustomFieldType</see> for quote custom field types.
''' </summary>
Public Class QuoteCustomFieldType
    Inherits CustomFieldType

    Friend Sub New(ByVal id_ As Integer, ByVal name_ As String, ByVal isInactive_ As Boolean, ByVal isCustomSort_ As Boolean, ByVal customFieldDataTypeName_ As String)
        MyBase.New(id_, name_, isInactive_, isCustomSort_, customFieldDataTypeName_)
    End Sub
End Class
