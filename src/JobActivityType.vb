' Describes a job activity type: its name, description, inactive switch and a list of process ids.
' The constructor copies the process ids into a list the object owns, so later changes to the
' caller's sequence are not seen. The Description and IsInactive setters record no update flag.
Option Strict On


Public Class JobActivityType
	Inherits JTObject

	Private m_jobActivityTypeId As Integer
	Private m_jobActivityTypeName As String
	Private m_description As String
	Private m_isInactive As Boolean
	Private m_processes As List(Of Integer)

	Friend Sub New(ByVal id_ As Integer, ByVal name_ As String, ByVal description_ As String, ByVal isInactive_ As Boolean, ByVal processes_ As IEnumerable(Of Integer))
		MyBase.New()
		Me.SetJobActivityTypeId(id_)
		m_jobActivityTypeName = name_
		Me.Description = description_
		Me.IsInactive = isInactive_
		m_processes = New List(Of Integer)
		' Nothing is treated as no processes, leaving an empty list rather than a null one.
		If processes_ IsNot Nothing Then m_processes.AddRange(processes_)
	End Sub

	Public Property Description() As String
		Get
			Return m_description
		End Get
		Set(ByVal Value As String)
               m_description = Value
		End Set
	End Property

	Public Property IsInactive() As Boolean
		Get
			Return m_isInactive
		End Get
		Set(ByVal Value As Boolean)
               m_isInactive = Value
		End Set
	End Property

	Public ReadOnly Property JobActivityTypeId() As Integer
		Get
			Return m_jobActivityTypeId
		End Get
	End Property

	Friend Sub SetJobActivityTypeId(ByVal id_ As Integer)
		m_jobActivityTypeId = id_
	End Sub

	Public ReadOnly Property JobActivityTypeName() As String
		Get
			Return m_jobActivityTypeName
		End Get
	End Property

	Public ReadOnly Property Processes() As IEnumerable(Of Integer)
		Get
			Return m_processes
		End Get
	End Property

End Class
