Option Strict On

Imports System.Collections.Generic
Imports System.Collections

''' <summary>
''' An account's default job template for one process.
''' </summary>
Public Class DefaultJobTemplate

    Private m_processId As Integer
    Private m_jobTemplate As JobTemplate
    Private m_modified As Boolean

    Friend Sub New(ByVal processId_ As Integer, ByVal jobTemplate_ As JobTemplate)
        m_processId = processId_
        ' Assigning through the property rather than the field marks a new entry as modified from
        ' the start.
        JobTemplate = jobTemplate_
    End Sub

    Public ReadOnly Property ProcessId() As Integer
        Get
            Return m_processId
        End Get
    End Property

    ''' <summary>
    ''' Nothing takes the default away.
    ''' </summary>
    Public Property JobTemplate() As JobTemplate
        Get
            Return m_jobTemplate
        End Get
        Set(ByVal value As JobTemplate)
            ' The flag is set on every assignment, even when the value is unchanged.
            m_modified = True
            m_jobTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' True from construction or any assignment until ClearUpdateFlags runs.
    ''' </summary>
    Friend ReadOnly Property Modified() As Boolean
        Get
            Return m_modified
        End Get
    End Property

    Friend Sub ClearUpdateFlags()
        m_modified = False
    End Sub

End Class

''' <summary>
''' An account's default job templates, one per process id.
''' </summary>
Public Class DefaultJobTemplateContainer
    Implements IEnumerable(Of DefaultJobTemplate)

    ''' <summary>
    ''' Keyed by process id, so each process has at most one entry, and that entry's ProcessId
    ''' equals its key.
    ''' </summary>
    Private m_defaultJobTemplates As New Dictionary(Of Integer, DefaultJobTemplate)

    ''' <summary>
    ''' Setting a process that has an entry replaces its template.
    ''' </summary>
    Default Public Property Item(ByVal processId_ As Integer) As JobTemplate
        Get
            Dim result As DefaultJobTemplate = Nothing
            ' A process with no entry gives Nothing, the same result as an entry that holds
            ' Nothing.
            If m_defaultJobTemplates.TryGetValue(processId_, result) Then Return result.JobTemplate
            Return Nothing
        End Get
        Set(ByVal value As JobTemplate)
            ' An existing entry keeps its object, and assigning to it flags it modified; assigning
            ' Nothing keeps the entry, so Count does not drop.
            If m_defaultJobTemplates.ContainsKey(processId_) Then
                m_defaultJobTemplates(processId_).JobTemplate = value
            Else
                ' For example, setting process 5 the first time adds a new entry, already flagged
                ' modified, and Count grows by one.
                m_defaultJobTemplates.Add(processId_, New DefaultJobTemplate(processId_, value))
            End If
        End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_defaultJobTemplates.Count
        End Get
    End Property

    Friend Sub ClearUpdateFlags()
        ' Clears every entry's flag, so Modified stays False until a template is next assigned.
        For Each defaultJobTemplate As DefaultJobTemplate In m_defaultJobTemplates.Values
            defaultJobTemplate.ClearUpdateFlags()
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of DefaultJobTemplate) Implements IEnumerable(Of DefaultJobTemplate).GetEnumerator
        ' Yields the entries themselves, with their process ids and flags, not just the templates.
        Return m_defaultJobTemplates.Values.GetEnumerator()
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_defaultJobTemplates.Values.GetEnumerator()
    End Function

End Class
