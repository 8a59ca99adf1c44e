''' <summary>
''' Represents a job phase.
''' </summary>
Public Class JobPhase
    Inherits JTObject

    Private m_jobPhaseId As Integer
    Private m_jobPhaseName As String
    Private m_seqNum As Integer
    Private m_jobId As Integer

    Public Sub New(ByVal jobId_ As Integer, ByVal name_ As String)
        MyBase.New()
        SetJobId(jobId_)
        ' Assigns through the property so the name flag is set and the new phase's name is saved.
        ' JobPhaseId stays 0.
        JobPhaseName = name_
    End Sub

    Public Sub New(ByVal jobPhaseId_ As Integer)
        MyBase.New()
        ' The name stays Nothing and unflagged, so no name change is sent for this phase.
        SetJobPhaseId(jobPhaseId_)
    End Sub

    Private Enum JobPhaseConditionalFieldUpdateFlags_Enum As Integer
        cfufJobPhaseName = 1
    End Enum

    Public ReadOnly Property SeqNum As Integer
        Get
            Return m_seqNum
        End Get
    End Property
    ''' <summary>
    ''' SeqNum, JobId and JobPhaseId are set without update flags, so they are never reported as
    ''' changes.
    ''' </summary>
    Friend Sub SetSeqNum(ByVal value As Integer)
        m_seqNum = value
    End Sub

    ''' <summary>
    ''' Gets the Id of the job that this phase is attached to.
    ''' </summary>
    Public ReadOnly Property JobId As Integer
        Get
            Return m_jobId
        End Get
    End Property
    Friend Sub SetJobId(ByVal value As Integer)
        m_jobId = value
    End Sub

    ''' <summary>
    ''' Gets the Id of the job phase.
    ''' </summary>
    Public ReadOnly Property JobPhaseId As Integer
        Get
            Return m_jobPhaseId
        End Get
    End Property
    ''' <summary>
    ''' Changing the id of a phase that is already in a container's built map leaves it keyed by the
    ''' old id.
    ''' </summary>
    Friend Sub SetJobPhaseId(ByVal id_ As Integer)
        m_jobPhaseId = id_
    End Sub

    ''' <summary>
    ''' Gets or sets the name of this phase.
    ''' </summary>
    Public Property JobPhaseName As String
        Get
            Return m_jobPhaseName
        End Get
        Set(ByVal value As String)
            Me.UpdateFlags.AddUpdateFlag(JobPhaseConditionalFieldUpdateFlags_Enum.cfufJobPhaseName)
            m_jobPhaseName = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedJobPhaseName As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(JobPhaseConditionalFieldUpdateFlags_Enum.cfufJobPhaseName)
        End Get
    End Property
End Class
