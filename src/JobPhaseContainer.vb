Imports System
Imports System.Collections.Generic

''' <summary>
''' Represents a set of job phases.
''' </summary>
Public Class JobPhaseContainer
    Implements IEnumerable(Of JobPhase)

    Private m_mapById As Dictionary(Of Integer, JobPhase)
    Private m_list As New List(Of JobPhase)
    Private m_modified As Boolean
    ''' <summary>
    ''' All and an explicit list are exclusive. Setting All to True empties the list, and Add or
    ''' Clear set All back to False.
    ''' </summary>
    Private m_all As Boolean

    ''' <summary>
    ''' Clears out the collection. If it was set to All, it will no longer be All. Setting All will also Clear it.
    ''' </summary>
    Public Sub Clear()
        ' Always marks the container as modified, even when it was already empty.
        Modified = True
        If All Then
            ' Safe from recursion: the All setter calls Clear only when the new value is True.
            All = False
        End If
        If m_list.Count > 0 Then
            m_list.Clear()
            If m_mapById IsNot Nothing Then
                m_mapById = Nothing
            End If
        End If
    End Sub

    Friend Property Modified As Boolean
        Get
            Return m_modified
        End Get
        Set(value As Boolean)
            m_modified = value
        End Set
    End Property

    Friend Sub ClearUpdateFlags()
        Modified = False
        For Each jobPhase As JobPhase In Me
            jobPhase.ClearUpdateFlags()
        Next
    End Sub

    Friend ReadOnly Property MapById As Dictionary(Of Integer, JobPhase)
        Get
            If m_mapById Is Nothing Then
                m_mapById = New Dictionary(Of Integer, JobPhase)
                For Each jobPhase As JobPhase In m_list
                    ' Phases made with New(jobId, name) all have JobPhaseId 0, so a repeated id
                    ' takes the later phase instead of throwing, both here and in Add.
                    m_mapById(jobPhase.JobPhaseId) = jobPhase
                Next
            End If
            Return m_mapById
        End Get
    End Property

    Public Function ItemAt(ByVal zeroBasedIndex_ As Integer) As JobPhase
        Return m_list(zeroBasedIndex_)
    End Function

    ''' <summary>
    ''' Returns the item with the given Id, or Nothing if there is no item with that Id.
    ''' </summary>
    ''' <param name="id_">The Id of the desired object.</param>
    Public Function Item(ByVal id_ As Integer) As JobPhase
        If MapById.ContainsKey(id_) Then
            Return MapById(id_)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the item with the given name.
    ''' If there is no item with that name, it will either throw an exception or return Nothing depending on the value passed for exceptionIfNotThere_. The default is to return Nothing.
    ''' </summary>
    ''' <param name="name_">The name of the desired object.</param>
    ''' <param name="exceptionIfNotThere_">Pass True to throw an exception if no such object exists, False to simply return Nothing. The default is False.</param>
    Public Function Item(ByVal name_ As String, Optional ByVal exceptionIfNotThere_ As Boolean = False) As JobPhase
        For Each jobPhase As JobPhase In Me
            ' The first match wins. Nothing compares equal to "", so passing "" matches an unnamed
            ' phase.
            If name_ = jobPhase.JobPhaseName Then Return jobPhase
        Next
        If exceptionIfNotThere_ Then Throw New APIException(Nothing, "No such item (name=""" & name_ & """).", APIException.APIErrorCodes_Enum.NonExistentObject)
        Return Nothing
    End Function

    Public Function ContainsItemWithId(ByVal id_ As Integer) As Boolean
        Return MapById.ContainsKey(id_)
    End Function

    ''' <summary>
    ''' Returns the number of items in the collection.
    ''' </summary>
    Public Function Count() As Integer
        Return m_list.Count
    End Function

#Region "IEnumerable"
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of JobPhase) Implements System.Collections.Generic.IEnumerable(Of JobPhase).GetEnumerator
        Return m_list.GetEnumerator
    End Function
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_list.GetEnumerator
    End Function
#End Region

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Gets or sets the indication of whether this collection represents all phases for a job.
    ''' By default, this is False.
    ''' If it is set to True, then at the time the object is applied to a job during the PutJobs call, the job will be given all phases both existing and created since the time the original GetJobs call was made.
    ''' </summary>
    Public Property All As Boolean
        Get
            Return m_all
        End Get
        Set(value As Boolean)
            ' Any assignment marks the container as modified, including assigning the current
            ' value.
            Modified = True
            If value Then
                Clear()
            End If
            ' Assigned after Clear, because Clear resets All to False.
            m_all = value
        End Set
    End Property

    Public Sub Add(ByVal jobPhase_ As JobPhase)
        Modified = True
        ' Adding an explicit phase cancels All.
        All = False
        If m_mapById IsNot Nothing Then
            m_mapById(jobPhase_.JobPhaseId) = jobPhase_
        End If
        m_list.Add(jobPhase_)
        Modified = True
    End Sub

End Class
