' Describes a job activity status: its name, abbreviation, sequence number, status category,
' display colour string, and the ConfirmTimeChange and ValidForAppointments switches. The Friend
' constructor fixes every value, and only the id can be changed afterwards, through
' SetJobActivityStatusId. No update flags are recorded, so other code has nothing to query about
' changes to a status.
Option Strict On


Public Class JobActivityStatus
    Inherits JTObject

    Private m_jobActivityStatusId As Integer
    Private m_jobActivityStatusName As String
Private m_abbreviation As String
    Private m_isInactive As Boolean
    Private m_seqNum As Integer
    Private m_jobActivityStatusType As JobActivityStatusType_Enum
    ''' <summary>
    ''' Kept as a string and returned unchanged; its format is not interpreted here.
    ''' </summary>
    Private m_displayColor As String
    Private m_confirmTimeChange As Boolean
    Private m_validForAppointments As Boolean

    ''' <summary>
    ''' AutoSchedule is 0, so it is also the value an unassigned field of this type holds.
    ''' </summary>
    Public Enum JobActivityStatusType_Enum
        AutoSchedule = 0
        Active = 1
        Complete = 2
        Canceled = 3
    End Enum

    ''' <summary>
    ''' Every field is set directly rather than through a property, which is why the class needs no
    ''' setters.
    ''' </summary>
    Friend Sub New(ByVal id_ As Integer, ByVal name_ As String, ByVal abbreviation_ As String, ByVal isInactive_ As Boolean, ByVal seqNum_ As Integer, ByVal jobActivityStatusType_ As JobActivityStatusType_Enum, ByVal displayColor_ As String, ByVal confirmTimeChange_ As Boolean, ByVal validForAppointments_ As Boolean)
        m_jobActivityStatusId = id_
        m_jobActivityStatusName = name_
        m_isInactive = isInactive_
        m_seqNum = seqNum_
        m_jobActivityStatusType = jobActivityStatusType_
        m_displayColor = displayColor_
        m_confirmTimeChange = confirmTimeChange_
        m_validForAppointments = validForAppointments_
m_abbreviation = abbreviation_
    End Sub

    Public ReadOnly Property Abbreviation() As String
        Get
            Return m_abbreviation
        End Get
    End Property
    Public ReadOnly Property IsInactive() As Boolean
        Get
            Return m_isInactive
        End Get
    End Property

    Public ReadOnly Property SeqNum() As Integer
        Get
            Return m_seqNum
        End Get
    End Property

    Public ReadOnly Property JobActivityStatusType() As JobActivityStatusType_Enum
        Get
            Return m_jobActivityStatusType
        End Get
    End Property

    Public ReadOnly Property DisplayColor() As String
        Get
            Return m_displayColor
        End Get
    End Property

    Public ReadOnly Property ConfirmTimeChange() As Boolean
        Get
            Return m_confirmTimeChange
        End Get
    End Property

    Public ReadOnly Property ValidForAppointments() As Boolean
        Get
            Return m_validForAppointments
        End Get
    End Property

    Public ReadOnly Property JobActivityStatusId() As Integer
        Get
            Return m_jobActivityStatusId
        End Get
    End Property

    Friend Sub SetJobActivityStatusId(ByVal id_ As Integer)
        m_jobActivityStatusId = id_
    End Sub

    Public ReadOnly Property JobActivityStatusName() As String
        Get
            Return m_jobActivityStatusName
        End Get
    End Property

End Class
