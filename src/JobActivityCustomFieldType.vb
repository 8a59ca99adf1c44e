' Marks a custom field type as belonging to job activities and passes every constructor value
' unchanged to CustomFieldType.
Option Strict On

Public Class JobActivityCustomFieldType
    Inherits CustomFieldType

    Friend Sub New(ByVal id_ As Integer, ByVal name_ As String, ByVal isInactive_ As Boolean, ByVal isCustomSort_ As Boolean, ByVal customFieldDataTypeName_ As String)
        MyBase.New(id_, name_, isInactive_, isCustomSort_, customFieldDataTypeName_)
    End Sub

End Class
