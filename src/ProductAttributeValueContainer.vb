''' <summary>
''' Wraps a list of ProductAttributeValue objects and records whether it changed since
''' ClearUpdateFlags last ran. Every add sets the Modified flag. Clear sets it only when something
''' was removed. The indexer and both enumerators read the list directly.
''' </summary>
Public Class ProductAttributeValueContainer
    Implements IEnumerable(Of ProductAttributeValue)

    Private m_productAttributeValues As List(Of ProductAttributeValue) = New List(Of ProductAttributeValue)
    Private m_modified As Boolean

    Friend Sub New()
    End Sub

    Friend Sub ClearUpdateFlags()
        m_modified = False
    End Sub

    Friend ReadOnly Property Modified() As Boolean
        Get
            Return m_modified
        End Get
    End Property

    ''' <summary>
    ''' Duplicates are not checked, so adding the same value twice stores it twice and sets Modified
    ''' each time.
    ''' </summary>
    Public Sub AddProductAttributeValue(ByVal productAttributeValue_ As ProductAttributeValue)
        m_modified = True
        m_productAttributeValues.Add(productAttributeValue_)
    End Sub

    Friend Sub Clear()
        ' Clearing an empty container leaves Modified as it was, so a clear that does nothing is
        ' not reported as a change.
        If Me.Count > 0 Then
            m_modified = True
            m_productAttributeValues.Clear()
        End If
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_productAttributeValues.Count
        End Get
    End Property

    ''' <summary>
    ''' The index is zero-based; anything outside 0 to Count-1 throws from the underlying List.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal zeroBasedIndex_ As Integer) As ProductAttributeValue
        Get
            Return m_productAttributeValues(zeroBasedIndex_)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of ProductAttributeValue) Implements IEnumerable(Of ProductAttributeValue).GetEnumerator
        Return m_productAttributeValues.GetEnumerator()
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_productAttributeValues.GetEnumerator()
    End Function
End Class
