' Holds a job template's id and name. The name setter records an update flag so
' ModifiedJobTemplateName can tell whether the name was assigned since flags were last cleared.
' The constructor stores the name directly, so a newly built template starts unflagged.
Imports System.ComponentModel

''' <summary>
''' Represents a job template.
''' </summary>
Public Class JobTemplate
    Inherits JTObject

    Private m_jobTemplateId As Integer
    Private m_jobTemplateName As String

    Public Sub New(ByVal id_ As Integer, ByVal name_ As String)
        MyBase.New()
        SetJobTemplateId(id_)
        ' Writes the field instead of the property so construction does not set the name's update
        ' flag.
        m_jobTemplateName = name_
    End Sub

    Private Enum JobTemplateConditionalFieldUpdateFlags_Enum As Integer
        cfufJobTemplateName = 1
    End Enum

    Public Overrides Function ToString() As String
        Return JobTemplateName & " (Id=" & JobTemplateId & ")"
    End Function

    Public ReadOnly Property JobTemplateId As Integer
        Get
            Return m_jobTemplateId
        End Get
    End Property
    Friend Sub SetJobTemplateId(ByVal id_ As Integer)
        m_jobTemplateId = id_
    End Sub

    Public Property JobTemplateName As String
        Get
            Return m_jobTemplateName
        End Get
        Set(ByVal value As String)
            Me.UpdateFlags.AddUpdateFlag(JobTemplateConditionalFieldUpdateFlags_Enum.cfufJobTemplateName)
            m_jobTemplateName = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedJobTemplateName As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(JobTemplateConditionalFieldUpdateFlags_Enum.cfufJobTemplateName)
        End Get
    End Property
End Class
