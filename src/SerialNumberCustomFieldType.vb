''' <summary>
''' Adds no members to CustomFieldType; its friend constructor hands all five arguments unchanged to
''' the base constructor.
''' </summary>
Public Class SerialNumberCustomFieldType
    Inherits CustomFieldType

    Friend Sub New(ByVal id_ As Integer, ByVal name_ As String, ByVal isInactive_ As Boolean, ByVal isCustomSort_ As Boolean, ByVal customFieldDataTypeName_ As String)
        MyBase.New(id_, name_, isInactive_, isCustomSort_, customFieldDataTypeName_)
    End Sub

End Class
