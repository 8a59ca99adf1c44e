''' <summary>
''' Represents a job form.
''' Note that JobForm objects returned by the method GetJobs have only the JobPhases, JobFormId, and JobFormName.
''' </summary>
Public Class JobForm
    Inherits JTObject

    Private m_jobFormId As Integer
    Private m_jobFormName As String
    Private m_fieldValues As New JobFormFieldValueContainer()
    Private m_formTemplateName As String
    Private m_formTemplateId As Integer
    Private m_jobId As Integer
    Private m_jobPhases As New JobPhaseContainer()

    ''' <summary>
    ''' Shadows rather than overrides the base method, so the nested containers are reset only when
    ''' the call is made through a JobForm reference. The form's flags are cleared, and so are the
    ''' field values' and phases' own flags and modified markers.
    ''' </summary>
    Friend Shadows Sub ClearUpdateFlags()
        MyBase.ClearUpdateFlags()
        ' FieldValues is created with the form and has no setter, so it needs no null check.
        ' JobPhases does need one, because SetJobPhases may replace it with Nothing.
        FieldValues.ClearUpdateFlags()
        If JobPhases IsNot Nothing Then
            JobPhases.ClearUpdateFlags()
        End If
    End Sub

    ''' <summary>
    ''' Refers to an existing form by id; JobId and FormTemplateId stay 0.
    ''' </summary>
    Public Sub New(ByVal jobFormId_ As Integer)
        SetJobFormId(jobFormId_)
    End Sub

    ''' <summary>
    ''' Builds a form for a job from a template, with JobFormId left at 0.
    ''' </summary>
    Public Sub New(ByVal jobId_ As Integer, ByVal formTemplateId_ As Integer)
        SetJobId(jobId_)
        SetFormTemplateId(formTemplateId_)
    End Sub

    Private Enum JobFormConditionalFieldUpdateFlags_Enum As Integer
        cfufJobFormName = 1
    End Enum

    Public ReadOnly Property FieldValues As JobFormFieldValueContainer
        Get
            Return m_fieldValues
        End Get
    End Property

    Public ReadOnly Property FormTemplateId As Integer
        Get
            Return m_formTemplateId
        End Get
    End Property
    Friend Sub SetFormTemplateId(ByVal value As Integer)
        m_formTemplateId = value
    End Sub

    Public ReadOnly Property FormTemplateName As String
        Get
            Return m_formTemplateName
        End Get
    End Property
    Friend Sub SetFormTemplateName(ByVal value As String)
        m_formTemplateName = value
    End Sub

    Public ReadOnly Property JobPhases As JobPhaseContainer
        Get
            Return m_jobPhases
        End Get
    End Property
    Friend Sub SetJobPhases(ByVal jobPhases_ As JobPhaseContainer)
        m_jobPhases = jobPhases_
    End Sub

    Public ReadOnly Property JobId As Integer
        Get
            Return m_jobId
        End Get
    End Property
    Friend Sub SetJobId(ByVal value As Integer)
        m_jobId = value
    End Sub

    Public ReadOnly Property JobFormId As Integer
        Get
            Return m_jobFormId
        End Get
    End Property
    Friend Sub SetJobFormId(ByVal id_ As Integer)
        m_jobFormId = id_
    End Sub

    Public Property JobFormName As String
        Get
            Return m_jobFormName
        End Get
        Set(ByVal value As String)
            ' The flag is set on every assignment, so ModifiedJobFormName reports True even when
            ' the new name equals the old one.
            Me.UpdateFlags.AddUpdateFlag(JobFormConditionalFieldUpdateFlags_Enum.cfufJobFormName)
            m_jobFormName = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedJobFormName As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(JobFormConditionalFieldUpdateFlags_Enum.cfufJobFormName)
        End Get
    End Property
End Class
