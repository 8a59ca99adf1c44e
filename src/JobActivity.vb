' Holds a scheduled activity on a job: its status, type, start date, scheduled time and duration,
' notes, assignees, phases and optional series membership, with custom field values from
' HasCustomFieldValues. Public setters record change flags in UpdateFlags, and the Modified
' properties report them; ModifiedAssignees also checks the assignee container's own Modified
' state. The id-only constructor builds an object to be loaded. The job/type/status constructor
' prepares an insert and assigns the status through its setter, so the status flag starts set.
' Values such as names, type and series membership come in through Friend setters that record no
' flag.
Option Strict On


Public Class JobActivity
       Inherits HasCustomFieldValues

	Private m_jobActivityId As Integer
	Private m_jobActivityStatusId As Integer
	Private m_jobActivityStatusName As String = ""
	Private m_startDate As Nullable(Of DateTime)
	Private m_scheduledDuration As Nullable(Of DateTime)
	Private m_scheduledTime As Nullable(Of DateTime)
	Private m_jobActivityTypeName As String
	Private m_jobActivityTypeId As Integer
	Private m_notes As String
	Private m_jobId As Integer
	''' <summary>
	''' Created with the object and has no setter, so the same container is kept for the object's
	''' whole lifetime.
	''' </summary>
	Private m_jobPhases As New JobPhaseContainer
       ''' <summary>
       ''' Stays Nothing unless SetJobActivitySeriesMember is called, meaning the activity belongs
       ''' to no series.
       ''' </summary>
       Private m_jobActivitySeriesMember As JobActivitySeriesMember
	''' <summary>
	''' Created eagerly so that Assignees is usable without first assigning a container.
	''' </summary>
	Private m_assignees As New AssigneeContainer

	Friend ReadOnly Property ModifiedAssignees() As Boolean
		Get
			' A replaced container is reported through the flag, and edits inside the current one
			' through its Modified property, so either kind of change counts.
			If UpdateFlags.AreFlagsSet(JobActivityConditionalFieldUpdateFlags_Enum.cfufAssignees) Then Return True
			If Assignees Is Nothing Then Return False
			Return Assignees.Modified
		End Get
	End Property

	Friend ReadOnly Property ModifiedJobActivityStatus() As Boolean
		Get
			Return UpdateFlags.AreFlagsSet(JobActivityConditionalFieldUpdateFlags_Enum.cfufJobActivityStatus)
		End Get
	End Property

	Friend ReadOnly Property ModifiedNotes() As Boolean
		Get
			Return UpdateFlags.AreFlagsSet(JobActivityConditionalFieldUpdateFlags_Enum.cfufNotes)
		End Get
	End Property

	Friend ReadOnly Property ModifiedScheduledDuration() As Boolean
		Get
			Return UpdateFlags.AreFlagsSet(JobActivityConditionalFieldUpdateFlags_Enum.cfufScheduledDuration)
		End Get
	End Property

	Friend ReadOnly Property ModifiedScheduledTime() As Boolean
		Get
			Return UpdateFlags.AreFlagsSet(JobActivityConditionalFieldUpdateFlags_Enum.cfufScheduledTime)
		End Get
	End Property

	Friend ReadOnly Property ModifiedStartDate() As Boolean
		Get
			Return UpdateFlags.AreFlagsSet(JobActivityConditionalFieldUpdateFlags_Enum.cfufStartDate)
		End Get
	End Property

	''' <summary>
	''' we can hydrate based on this
	''' </summary>
	''' <param name="jobActivityId_"></param>
	''' <remarks></remarks>
	Public Sub New(ByVal jobActivityId_ As Integer)
		MyBase.New()
		m_jobActivityId = jobActivityId_
	End Sub

	''' <summary>
	''' these 3 elements are significant only to insert
	''' </summary>
	''' <param name="jobId_"></param>
	''' <param name="jobActivityTypeId_"></param>
	''' <param name="jobActivityStatusId_"></param>
	''' <remarks></remarks>
	Public Sub New(ByVal jobId_ As Integer, ByVal jobActivityTypeId_ As Integer, ByVal jobActivityStatusId_ As Integer)
		MyBase.New()

		m_jobId = jobId_
		m_jobActivityTypeId = jobActivityTypeId_
		' Only the status goes through a flagged setter; the job and type ids are written straight
		' to their fields and mark nothing.
		JobActivityStatusId = jobActivityStatusId_ 
	End Sub

       Public Property JobActivityStatusId() As Integer
           Get
               Return m_jobActivityStatusId
           End Get
		Set(ByVal Value As Integer)
			' Changes only the id, so JobActivityStatusName keeps its previous text until
			' SetJobActivityStatusIdAndName is called.
			UpdateFlags.AddUpdateFlag(JobActivityConditionalFieldUpdateFlags_Enum.cfufJobActivityStatus)
			m_jobActivityStatusId = Value
		End Set
       End Property

       Public ReadOnly Property JobActivityStatusName() As String
           Get
               Return m_jobActivityStatusName
           End Get
       End Property

       ''' <summary>
       ''' Sets the id and name together without a flag, which keeps the pair matching when loaded
       ''' data is applied.
       ''' </summary>
       Friend Sub SetJobActivityStatusIdAndName(ByVal jobActivityStatusId_ As Integer, ByVal jobActivityStatusName_ As String)
           m_jobActivityStatusId = jobActivityStatusId_
		m_jobActivityStatusName = jobActivityStatusName_
       End Sub

	Public Property StartDate() As Nullable(Of DateTime)
		Get
			Return m_startDate
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			' The flag is set even when Nothing is assigned, so clearing a date counts as a
			' change.
			UpdateFlags.AddUpdateFlag(JobActivityConditionalFieldUpdateFlags_Enum.cfufStartDate)
			m_startDate = Value
		End Set
	End Property

       Public ReadOnly Property JobActivityTypeId() As Integer
           Get
               Return m_jobActivityTypeId
           End Get
       End Property

       Friend Sub SetActivityTypeId(ByVal jobActivityTypeId_ As Integer)
           m_jobActivityTypeId = jobActivityTypeId_
       End Sub

	Public Property Assignees() As AssigneeContainer
		Get
			Return m_assignees
		End Get
		Set(ByVal Value As AssigneeContainer)
			' Replacing the container raises this flag; changes made within the new container are
			' tracked by the container itself.
			UpdateFlags.AddUpdateFlag(JobActivityConditionalFieldUpdateFlags_Enum.cfufAssignees)
			m_assignees = Value
		End Set
	End Property

	Public Property ScheduledTime() As Nullable(Of DateTime)
		Get
			Return m_scheduledTime
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			UpdateFlags.AddUpdateFlag(JobActivityConditionalFieldUpdateFlags_Enum.cfufScheduledTime)
			m_scheduledTime = Value
		End Set
	End Property

	Public Property ScheduledDuration() As Nullable(Of DateTime)
		Get
			Return m_scheduledDuration
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			UpdateFlags.AddUpdateFlag(JobActivityConditionalFieldUpdateFlags_Enum.cfufScheduledDuration)
			m_scheduledDuration = Value
		End Set
	End Property

	Public Property Notes() As String
		Get
			Return m_notes
		End Get
		Set(ByVal Value As String)
			UpdateFlags.AddUpdateFlag(JobActivityConditionalFieldUpdateFlags_Enum.cfufNotes)
			m_notes = Value
		End Set
	End Property

	Public ReadOnly Property JobPhases() As JobPhaseContainer
		Get
			Return m_jobPhases
		End Get
	End Property

       Public ReadOnly Property JobActivitySeriesMember() As JobActivitySeriesMember
           Get
               Return m_jobActivitySeriesMember
           End Get
       End Property

       Friend Sub SetJobActivitySeriesMember(ByVal jobActivitySeriesMemeber_ As JobActivitySeriesMember)
           m_jobActivitySeriesMember = jobActivitySeriesMemeber_
       End Sub

       Public ReadOnly Property JobId() As Integer
           Get
               Return m_jobId
           End Get
       End Property

       Friend Sub SetJobId(ByVal jobId_ As Integer)
           m_jobId = jobId_
       End Sub

       Public ReadOnly Property JobActivityId() As Integer
           Get
               Return m_jobActivityId
           End Get
       End Property

       Friend Sub SetJobActivityId(ByVal id_ As Integer)
           m_jobActivityId = id_
       End Sub

       Public ReadOnly Property JobActivityTypeName() As String
           Get
               Return m_jobActivityTypeName
           End Get
       End Property

       Friend Sub SetJobActivityTypeName(ByVal name_ As String)
           m_jobActivityTypeName = name_
       End Sub

	''' <summary>
	''' Distinct powers of two so several changed fields can be combined in one flag set.
	''' </summary>
	Friend Enum JobActivityConditionalFieldUpdateFlags_Enum As Integer
		cfufStartDate = 1
		cfufScheduledDuration = 2
		cfufScheduledTime = 4
		cfufJobActivityStatus = 8
		cfufNotes = 16
		cfufAssignees = 32
		cfufPostUltimate_JobActivity = 64
	End Enum

End Class
