''' <summary>
''' Form template with an id, a name, an inactive flag, a list of process ids and a replaceable list
''' of fields. The constructor copies the given process ids into its own list, so later changes to
''' the caller's sequence do not show, and Nothing gives an empty list. FormFields is replaced as a
''' whole through its setter. Only code in the same assembly can change the id.
''' </summary>
Public Class FormTemplate
    Inherits JTObject

#Region " Construction "

    Friend Sub New(ByVal id_ As Integer, _
                   ByVal name_ As String, _
                   ByVal isInactive_ As Boolean, _
                   ByVal processes_ As IEnumerable(Of Integer))
        m_formTemplateId = id_
        m_formTemplateName = name_
        Me.IsInactive = isInactive_
        m_processes = New List(Of Integer)
        If processes_ IsNot Nothing Then
            m_processes.AddRange(processes_)
        End If
    End Sub

#End Region

    Private m_formTemplateId As Integer
    Private m_formTemplateName As String

#Region " Processes "

    Private m_processes As List(Of Integer)

    Public ReadOnly Property Processes As IEnumerable(Of Integer)
        Get
            Return m_processes
        End Get
    End Property

#End Region

#Region " Read-Only Properties "

    Private m_isInactive As Boolean

    Public Property IsInactive As Boolean
        Get
            Return m_isInactive
        End Get
        Set(ByVal value As Boolean)
            m_isInactive = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until the setter is called, because the constructor does not create it.
    ''' </summary>
    Private m_formFields As List(Of FormTemplateField)

    Public Property FormFields() As List(Of FormTemplateField)
        Get
            Return m_formFields
        End Get
        Set(ByVal value As List(Of FormTemplateField))
            m_formFields = value
        End Set
    End Property


    Public ReadOnly Property FormTemplateId() As Integer
        Get
            Return m_formTemplateId
        End Get
    End Property

    Friend Sub SetFormTemplateId(ByVal id_ As Integer)
        m_formTemplateId = id_
    End Sub

    Public ReadOnly Property FormTemplateName() As String
        Get
            Return m_formTemplateName
        End Get
    End Property

#End Region


End Class
