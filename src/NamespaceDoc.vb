''' <summary>
''' Contains classes for creating filters and querying with them using JobTracker's API.
''' </summary>
Friend Class NamespaceDoc

End Class
