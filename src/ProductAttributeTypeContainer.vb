''' <summary>
''' Holds the attribute types of a product in a list and tracks whether the list membership has
''' changed. Adding and clearing are Friend, so outside code can only count, index and enumerate.
''' </summary>
Public Class ProductAttributeTypeContainer
  Implements IEnumerable(Of ProductAttributeType)

#Region " Member variables "

  Private m_ProductAttributeTypes As List(Of ProductAttributeType)
  Private m_modified As Boolean

#End Region

  Public Sub New()
    m_ProductAttributeTypes = New List(Of ProductAttributeType)
  End Sub

#Region " Update flags handling "

  Friend Sub ClearUpdateFlags()
    m_modified = False
  End Sub

  ''' <summary>
  ''' Reflects only adds and clears; unlike MeasurementContainer, it does not look inside the items.
  ''' </summary>
  Friend ReadOnly Property Modified() As Boolean
    Get
      Return m_modified
    End Get
  End Property

#End Region

  Friend Sub AddProductAttributeType(ByVal ProductAttributeType_ As ProductAttributeType)
    m_modified = True
    m_ProductAttributeTypes.Add(ProductAttributeType_)
  End Sub

  Friend Sub Clear()
    ' Clearing an empty list is skipped, so it does not mark the container as modified.
    If Count > 0 Then
      m_modified = True
      m_ProductAttributeTypes.Clear()
    End If
  End Sub

  Public ReadOnly Property Count() As Integer
    Get
      Return m_ProductAttributeTypes.Count
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal zeroBasedIndex_ As Integer) As ProductAttributeType
    Get
      ' Indexes run from 0 to Count - 1; any other index throws from List.
      Return m_ProductAttributeTypes(zeroBasedIndex_)
    End Get
  End Property

#Region " IEnumerable implementation "

  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of ProductAttributeType) Implements System.Collections.Generic.IEnumerable(Of ProductAttributeType).GetEnumerator
    Return m_ProductAttributeTypes.GetEnumerator
  End Function

  Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return m_ProductAttributeTypes.GetEnumerator
  End Function

#End Region

End Class
