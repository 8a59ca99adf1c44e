''' <summary>
''' Subclass of CustomFieldType that adds no members; its Friend constructor forwards id, name, both
''' flags and the data type name unchanged.
''' </summary>
Public Class FileCustomFieldType
    Inherits CustomFieldType

    Friend Sub New(ByVal id_ As Integer, _
                   ByVal name_ As String, _
                   ByVal isInactive_ As Boolean, _
                   ByVal isCustomSort_ As Boolean, _
                   ByVal customFieldDataTypeName_ As String)
        MyBase.New(id_, name_, isInactive_, isCustomSort_, customFieldDataTypeName_)
    End Sub

End Class
