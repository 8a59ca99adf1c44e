''' <summary>
''' Keeps an ordered list of SerialNumberAllocation items together with a dirty flag. AddAllocation
''' and Clear set the flag only when they change the list, ClearUpdateFlags resets it, and Modified
''' reads it. Indexing and both enumerators pass straight through to the underlying List.
''' </summary>
Public Class SerialNumberAllocationContainer
    Implements IEnumerable(Of SerialNumberAllocation)

#Region " Class Global Variables "

    Private m_serialNumberAllocations As New List(Of SerialNumberAllocation)
    Private m_modified As Boolean

#End Region

    ''' <summary>
    ''' Resets only the dirty flag; the items stay in the list.
    ''' </summary>
    Friend Sub ClearUpdateFlags()
        m_modified = False
    End Sub

    Friend ReadOnly Property Modified As Boolean
        Get
            Return m_modified
        End Get
    End Property


    Public Sub AddAllocation(serialNumberAllocation_ As SerialNumberAllocation)
        ' A Nothing argument is dropped without marking the container modified.
        If Not serialNumberAllocation_ Is Nothing Then
            m_modified = True
            m_serialNumberAllocations.Add(serialNumberAllocation_)
        End If
    End Sub

    Public Sub Clear()
        ' Clearing an empty container does nothing, so Modified keeps its previous value.
        If Me.Count > 0 Then
            m_modified = True
            m_serialNumberAllocations.Clear()
        End If
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return m_serialNumberAllocations.Count
        End Get
    End Property

    Public Default ReadOnly Property Item(ByVal zeroBasedIndex_ As Integer) As SerialNumberAllocation
        Get
            ' Zero-based; an out-of-range index makes List throw ArgumentOutOfRangeException.
            Return m_serialNumberAllocations.Item(zeroBasedIndex_)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of SerialNumberAllocation) Implements IEnumerable(Of SerialNumberAllocation).GetEnumerator
        Return m_serialNumberAllocations.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_serialNumberAllocations.GetEnumerator
    End Function

End Class
