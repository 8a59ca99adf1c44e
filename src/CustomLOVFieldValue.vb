''' <summary>
''' Immutable record of one list-of-values entry for a custom field, holding an id, its text, an
''' inactive flag, a display colour string and an optional sequence number. The Friend constructor
''' fixes all five, so only code in the same assembly creates entries and callers can only read
''' them.
''' </summary>
Public Class CustomLOVFieldValue
    Private m_id As Integer
    Private m_value As String
    Private m_isInactive As Boolean
    Private m_displayColor As String
    ''' <summary>
    ''' Nothing when the entry has no sequence number.
    ''' </summary>
    Private m_seqNum As Integer?

    Friend Sub New(ByVal id_ As Integer,
                   ByVal value_ As String,
                   ByVal isInactive_ As Boolean,
                   ByVal displayColor_ As String,
                   ByVal seqNum_ As Integer?)
        m_id = id_
        m_value = value_
        m_isInactive = isInactive_
        m_displayColor = displayColor_
        m_seqNum = seqNum_
    End Sub

    Public ReadOnly Property Id() As Integer
        Get
            Return m_id
        End Get
    End Property

    Public ReadOnly Property Value() As String
        Get
            Return m_value
        End Get
    End Property

    Public ReadOnly Property IsInactive() As Boolean
        Get
            Return m_isInactive
        End Get
    End Property

    Public ReadOnly Property DisplayColor() As String
        Get
            Return m_displayColor
        End Get
    End Property

    Public ReadOnly Property SeqNum() As Integer?
        Get
            Return m_seqNum
        End Get
    End Property

End Class
