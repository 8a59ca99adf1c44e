''' <summary>
''' Holds a single decimal measurement and records when its value is changed, and collects such
''' measurements in a list-backed container. The container's Modified answer combines its own
''' add/clear flag with each measurement's value flag. Changing any contained value therefore also
''' marks the container as modified.
''' </summary>
Public Class Measurement
  Inherits JTObject

#Region " Enumerations "

  Friend Enum MeasureUpdateFlags_Enum As Int32
    ''' <summary>
    ''' The flag values are distinct bits, so they can be combined and tested together.
    ''' </summary>
    cfufValue = 1

    cfufPostUltimate_Measure = 2
  End Enum

#End Region


#Region " Member variables "

  Private m_value As Decimal

#End Region


  Sub New(ByVal value_ As Decimal)
    MyBase.New()
    ' The value is assigned directly rather than through Value, so a newly built measurement
    ' starts with no value flag set.
    m_value = value_
  End Sub

#Region " Public properties "

  Public Property Value() As Decimal
    Get
      Return m_value
    End Get
    Set(ByVal value As Decimal)
      m_value = value
      UpdateFlags.AddUpdateFlag(MeasureUpdateFlags_Enum.cfufValue)
    End Set
  End Property

  Friend ReadOnly Property ModifiedValue() As Boolean
    Get
      Return UpdateFlags.AreAnyFlagsSet(MeasureUpdateFlags_Enum.cfufValue)
    End Get
  End Property


#End Region

  Public Overrides Function ToString() As String
    Return Value.ToString
  End Function

End Class

Public Class MeasurementContainer
  Implements IEnumerable(Of Measurement)

#Region " Member variables "

  Private m_measurements As List(Of Measurement)
  Private m_modified As Boolean

#End Region

  Sub New()
    m_measurements = New List(Of Measurement)
  End Sub

#Region " Update flags handling "

  ''' <summary>
  ''' Resets only the container's own flag; each Measurement keeps its flag, so Modified can still
  ''' return True afterwards.
  ''' </summary>
  Friend Sub ClearUpdateFlags()
    m_modified = False
  End Sub

  Friend ReadOnly Property Modified() As Boolean
    Get
      If m_modified Then
        Return True
      End If
      For Each m As Measurement In m_measurements
        If m.ModifiedValue Then Return True
      Next
      Return False
    End Get
  End Property

#End Region

  Public Sub AddMeasurement(ByVal measurement_ As Measurement)
    m_modified = True
    m_measurements.Add(measurement_)
  End Sub

  Public Sub Clear()
    ' Clearing an already empty container leaves m_modified unchanged.
    If Count > 0 Then
      m_modified = True
      m_measurements.Clear()
    End If
  End Sub

  Public ReadOnly Property Count() As Integer
    Get
      Return m_measurements.Count
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal zeroBasedIndex_ As Integer) As Measurement
    Get
      ' An out-of-range index throws from List; for example, index 2 throws when Count is 2.
      Return m_measurements(zeroBasedIndex_)
    End Get
  End Property

#Region " IEnumerable implementation "

  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Measurement) Implements System.Collections.Generic.IEnumerable(Of Measurement).GetEnumerator
    Return m_measurements.GetEnumerator
  End Function

  Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return m_measurements.GetEnumerator
  End Function

#End Region

End Class
