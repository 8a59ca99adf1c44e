' Declares an empty friend class in the DevelopmentAssistance namespace.
Namespace DevelopmentAssistance
    Friend Class NamespaceDoc
    End Class
End Namespace
