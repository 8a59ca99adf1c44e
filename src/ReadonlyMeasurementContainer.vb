''' <summary>
''' A list of Measurement that outside code can count, index and enumerate but not change. Only the
''' Friend methods add to it or clear it, and both enumerators come straight from the inner list.
''' </summary>
Public Class ReadonlyMeasurementContainer
    Implements IEnumerable(Of Measurement)

    Private m_measurements As New List(Of Measurement)

    Friend Sub AddMeasurement(ByVal measurement_ As Measurement)
        m_measurements.Add(measurement_)
    End Sub
    Friend Sub Clear()
        ' Skips the call when the list is already empty; the result is the same either way.
        If Me.Count > 0 Then
            m_measurements.Clear()
        End If
    End Sub


#Region "Enumeration and indexed access"
    Public ReadOnly Property Count() As Integer
        Get
            Return m_measurements.Count
        End Get
    End Property
    ''' <summary>
    ''' Zero-based like the inner List. An index outside 0 to Count - 1 throws as List(Of T) does.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal zeroBasedIndex_ As Integer) As Measurement
        Get
            Return m_measurements(zeroBasedIndex_)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Measurement) Implements IEnumerable(Of Measurement).GetEnumerator
        Return m_measurements.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator
        Return m_measurements.GetEnumerator
    End Function
    ''' <summary>
    ''' Implements the non-generic IEnumerable privately by routing through GetEnumerator1, so both
    ''' kinds of For Each walk the same list.
    ''' </summary>
    Private Function GetEnumerator2() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator1()
    End Function

#End Region
End Class
