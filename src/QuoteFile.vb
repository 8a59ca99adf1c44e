''' <summary>
''' Represents a file that is attached to a quote.
''' </summary>
Public Class QuoteFile
    Inherits AttachedFile

    Friend Sub New(ByVal id_ As Integer, ByVal quoteId_ As Integer, ByVal name_ As String, ByVal description_ As String, ByVal size_? As Integer)
        MyBase.New(id_, quoteId_, name_, description_, size_)
    End Sub

    ''' <summary>
    ''' Gets the Id of the quote that the file is attached to.
    ''' </summary>
    Public ReadOnly Property QuoteId As Integer
        Get
            Return ParentObjectId
        End Get
    End Property

End Class
