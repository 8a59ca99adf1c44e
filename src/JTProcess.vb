''' <summary>
''' Represents a process.
''' </summary>
Public Class JTProcess
    ''' <summary>
    ''' Read-only and not a JTObject, so there is no change tracking. All values come from the
    ''' constructor.
    ''' </summary>
    Private m_processId As Integer
    Private m_isInactive As Boolean
    Private m_seqNum As Integer
    Private m_processName As String
    Private m_processPluralName As String

    Friend Sub New(ByVal processId_ As Integer, ByVal processName_ As String, ByVal processPluralName_ As String, ByVal isInactive_ As Boolean, ByVal seqNum_ As Integer)
        m_processId = processId_
        m_processName = processName_
        m_processPluralName = processPluralName_
        m_isInactive = isInactive_
        m_seqNum = seqNum_
    End Sub

    ''' <summary>
    ''' Gets the Id of the process.
    ''' </summary>
    Public ReadOnly Property ProcessId As Integer
        Get
            Return m_processId
        End Get
    End Property

    ''' <summary>
    ''' Gets the name of the process.
    ''' </summary>
    Public ReadOnly Property ProcessName As String
        Get
            Return m_processName
        End Get
    End Property

    ''' <summary>
    ''' Get the plural name of the process.
    ''' </summary>
    Public ReadOnly Property ProcessPluralName As String
        Get
            Return m_processPluralName
        End Get
    End Property

    ''' <summary>
    ''' Get an integer specifying the order of processes in pull-down lists.
    ''' </summary>
    Public ReadOnly Property SeqNum As Integer
        Get
            Return m_seqNum
        End Get
    End Property

    ''' <summary>
    ''' Gets an indication of whether the process is inactive (deleted).
    ''' </summary>
    Public ReadOnly Property IsInactive As Boolean
        Get
            Return m_isInactive
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim result As String
        ' Only Nothing falls back to the id: Id 7, inactive gives "[Process Id=7] [Inactive]". An
        ' empty name gives "" or " [Inactive]".
        If ProcessName Is Nothing Then
            result = "[Process Id=" & ProcessId & "]"
        Else
            result = ProcessName
        End If
        If IsInactive Then
            result &= " [Inactive]"
        End If
        Return result
    End Function

End Class
