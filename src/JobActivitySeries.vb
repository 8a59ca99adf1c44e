' Describes a recurring series of job activities: the days of the week it repeats on, its length,
' activity type, scheduled time and job. WorkDays is a bit set, and DisplayableWorkDays turns one
' into a list of day names using AddStringIfFlagSet and Connection.AreAllFlagsSet. The Friend
' constructor masks the stored day bits, sends the scheduled time through its validating setter
' and then clears the flags, so a loaded series starts out unmodified. The id-only constructor
' leaves every other field at its default and sets the name to an empty string.
Option Strict On

Imports System.Text

Public Class JobActivitySeries
	Inherits JTObject

	Private m_jobActivitySeriesId As Integer
	Private m_jobActivitySeriesName As String
	Private m_workDays As WorkDays_Enum
	Private m_length As Integer
	Private m_activityTypeId As Integer
	Private m_activityTypeName As String
	Private m_scheduledTime As Nullable(Of DateTime)
	Private m_jobId As Integer
	Private m_jobName As String

       ''' <summary>
       ''' The separator goes only between entries: it is added when the builder already holds text,
       ''' never before the first name.
       ''' </summary>
       Private Shared Sub AddStringIfFlagSet(ByVal flagsToTestFor_ As Integer, ByVal flagsToTest_ As Integer, ByVal stringBuilder_ As StringBuilder, ByVal string_ As String, Optional ByVal listSeparator_ As String = ", ")
           If Connection.AreAllFlagsSet(flagsToTestFor_, flagsToTest_) Then
               If stringBuilder_.Length > 0 Then stringBuilder_.Append(listSeparator_)
               stringBuilder_.Append(string_)
           End If
       End Sub

       ''' <summary>
       ''' Days always appear in Monday-to-Sunday order. For example, 21 (1 + 4 + 16) gives "Monday,
       ''' Wednesday, Friday", WeekDays gives five names, and None gives an empty string.
       ''' </summary>
       Public Shared Function DisplayableWorkDays(ByVal workDays_ As WorkDays_Enum, Optional ByVal listSeparator_ As String = ", ") As String
           Dim sb As New StringBuilder

		AddStringIfFlagSet(WorkDays_Enum.Monday, workDays_, sb, "Monday", listSeparator_)
		AddStringIfFlagSet(WorkDays_Enum.Tuesday, workDays_, sb, "Tuesday", listSeparator_)
		AddStringIfFlagSet(WorkDays_Enum.Wednesday, workDays_, sb, "Wednesday", listSeparator_)
		AddStringIfFlagSet(WorkDays_Enum.Thursday, workDays_, sb, "Thursday", listSeparator_)
		AddStringIfFlagSet(WorkDays_Enum.Friday, workDays_, sb, "Friday", listSeparator_)
		AddStringIfFlagSet(WorkDays_Enum.Saturday, workDays_, sb, "Saturday", listSeparator_)
		AddStringIfFlagSet(WorkDays_Enum.Sunday, workDays_, sb, "Sunday", listSeparator_)

           Return sb.ToString
       End Function


	Friend Sub New(ByVal id_ As Integer, ByVal name_ As String, ByVal jobId_ As Integer, ByVal jobName_ As String, ByVal activityTypeId_ As Integer, ByVal activityTypeName_ As String, ByVal workDays_ As Integer, ByVal length_ As Integer, ByVal scheduledTime_ As Nullable(Of DateTime))
		MyBase.New()

		m_jobActivitySeriesId = id_
		m_jobActivitySeriesName = name_
		' Masking with All (127) drops any bit above Sunday, so an input of 129 becomes 1, which
		' is Monday.
		WorkDays = CType(WorkDays_Enum.All And workDays_, WorkDays_Enum)
		m_length = length_
		m_activityTypeId = activityTypeId_
		m_activityTypeName = activityTypeName_
		' Going through the setter means stored times get the same minute and earliest-hour check
		' as times set by callers.
		ScheduledTime = scheduledTime_
		m_jobId = jobId_
		m_jobName = jobName_
		' Removes the WorkDays and ScheduledTime flags that the two setter calls above just
		' raised.
		ClearUpdateFlags()
	End Sub

	Public Sub New(ByVal id_ As Integer)
		MyBase.New()

		m_jobActivitySeriesId = id_
		m_jobActivitySeriesName = ""
	End Sub

#Region " UpdateFlags "

	Private Enum JobActivitySeriesConditionalFieldUpdateFlags_Enum As Integer
		cfufJobActivitySeriesName = 1
		cfufWorkDays = 2
		cfufScheduledTime = 4
	End Enum

#End Region

	Public Enum WorkDays_Enum As Integer
		None = 0
		Monday = 1
		Tuesday = 2
		Wednesday = 4
		Thursday = 8
		Friday = 16
		Saturday = 32
		Sunday = 64
		''' <summary>
		''' WeekDays is Monday to Friday combined (1+2+4+8+16), and All is all seven days (127).
		''' </summary>
		WeekDays = 31
		All = 127
	End Enum

	Public Property WorkDays() As WorkDays_Enum
		Get
			Return m_workDays
		End Get
		Set(ByVal Value As WorkDays_Enum)
			UpdateFlags.AddUpdateFlag(JobActivitySeriesConditionalFieldUpdateFlags_Enum.cfufWorkDays)
			m_workDays = Value
		End Set
	End Property

	Friend ReadOnly Property ModifiedWorkDays() As Boolean
		Get
			Return UpdateFlags.AreFlagsSet(JobActivitySeriesConditionalFieldUpdateFlags_Enum.cfufWorkDays)
		End Get
	End Property
	
	Public ReadOnly Property Length() As Integer
		Get
			Return m_length
		End Get
	End Property

	Public ReadOnly Property ActivityTypeId() As Integer
		Get
			Return m_activityTypeId
		End Get
	End Property

	Public ReadOnly Property ActivityTypeName() As String
		Get
			Return m_activityTypeName
		End Get
	End Property

	Public Property ScheduledTime() As Nullable(Of DateTime)
		Get
			Return m_scheduledTime
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			If Value.HasValue Then
				' And binds tighter than Or, so this throws when the minute is neither 0 nor 30,
				' or when the time is before 06:00. Zero-padded "HH:mm" strings compare in time
				' order, so 07:15 and 05:30 are rejected while 06:00 and 18:30 pass.
				If Not (Value.Value.Minute = 0) And Not (Value.Value.Minute = 30) Or _
					(Format(Value.Value, "HH:mm") < "06:00") Then
					Throw New Exception("Invalid ScheduledTime for JobActivitySeries:  """ & Format(Value.Value, "HH:mm") & """.")
				End If
			End If

			' Nothing skips the check entirely and is still flagged as a change.
			UpdateFlags.AddUpdateFlag(JobActivitySeriesConditionalFieldUpdateFlags_Enum.cfufScheduledTime)
			m_scheduledTime = Value
		End Set
	End Property

	Friend ReadOnly Property ModifiedScheduledTime() As Boolean
		Get
			Return UpdateFlags.AreFlagsSet(JobActivitySeriesConditionalFieldUpdateFlags_Enum.cfufScheduledTime)
		End Get
	End Property
	
	Public ReadOnly Property JobId() As Integer
		Get
			Return m_jobId
		End Get
	End Property

	Public ReadOnly Property JobName() As String
		Get
			Return m_jobName
		End Get
	End Property

	Public ReadOnly Property JobActivitySeriesId() As Integer
		Get
			Return m_jobActivitySeriesId
		End Get
	End Property

       Friend Sub SetJobActivitySeriesId(ByVal id_ As Integer)
           m_jobActivitySeriesId = id_
       End Sub
	
       Public Property JobActivitySeriesName() As String
           Get
               Return m_jobActivitySeriesName
           End Get
           Set(ByVal Value As String)
               UpdateFlags.AddUpdateFlag(JobActivitySeriesConditionalFieldUpdateFlags_Enum.cfufJobActivitySeriesName)
               m_jobActivitySeriesName = Value
           End Set
       End Property

       Friend ReadOnly Property ModifiedJobActivitySeriesName() As Boolean
           Get
               Return UpdateFlags.AreFlagsSet(JobActivitySeriesConditionalFieldUpdateFlags_Enum.cfufJobActivitySeriesName)
           End Get
       End Property

End Class
