''' <summary>
''' Represents a file that is attached to a job.
''' </summary>
Public Class JobFile
    Inherits AttachedFile

    Private m_jobPhases As New JobPhaseContainer()

    ''' <summary>
    ''' Shadows, not Overrides: calls made through a JTObject-typed reference run only the base
    ''' method and leave the phase container's flags set.
    ''' </summary>
    Friend Shadows Sub ClearUpdateFlags()
        MyBase.ClearUpdateFlags()
        ' The JobPhases setter accepts Nothing, hence the check.
        If JobPhases IsNot Nothing Then
            JobPhases.ClearUpdateFlags()
        End If
    End Sub

    Public Sub New(ByVal id_ As Integer)
        MyBase.New(id_)
    End Sub

    Public Sub New(ByVal jobId_ As Integer, ByVal name_ As String)
        MyBase.New(jobId_, name_)
    End Sub

    Friend Sub New(ByVal id_ As Integer, ByVal jobId_ As Integer, ByVal name_ As String, ByVal description_ As String, ByVal size_? As Integer)
        MyBase.New(id_, jobId_, name_, description_, size_)

    End Sub

    Private Enum JobFileConditionalFieldUpdateFlags_Enum As Integer
        cfuf_JobPhases = 4
    End Enum

    ''' <summary>
    ''' Gets or sets the phases that the file is attached to.
    ''' To find the phases that the file is currently attached to, get the object and look at its JobPhases property.
    ''' To attach the file to phases, get the object and set its JobPhases property to the collection of phases that it should be attached to.
    ''' To detach the file from all phases, set its JobPhases property to an empty JobPhaseContainer.
    ''' </summary>
    Public Property JobPhases As JobPhaseContainer
        Get
            Return m_jobPhases
        End Get
        Set(value As JobPhaseContainer)
            ' Replacing the container is recorded here, so the change is reported even when the
            ' new container's own Modified is False.
            Me.UpdateFlags.AddUpdateFlag(JobFileConditionalFieldUpdateFlags_Enum.cfuf_JobPhases)
            m_jobPhases = value
        End Set
    End Property

    Friend ReadOnly Property ModifiedJobPhases As Boolean
        Get
            ' A replaced container always counts as modified; otherwise only changes made inside
            ' the current container count.
            If Me.UpdateFlags.AreAnyFlagsSet(JobFileConditionalFieldUpdateFlags_Enum.cfuf_JobPhases) Then Return True
            If JobPhases Is Nothing Then Return False
            Return JobPhases.Modified
        End Get
    End Property

    ''' <summary>
    ''' Gets the Id of the job that the file is attached to.
    ''' </summary>
    Public ReadOnly Property JobId As Integer
        Get
            Return ParentObjectId
        End Get
    End Property

End Class
