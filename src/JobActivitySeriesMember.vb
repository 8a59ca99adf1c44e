' Records an activity's place in a series: the series id, name and length, and the activity's
' sequence number within that series. It is a plain value holder with no change tracking, unlike
' the JTObject-derived classes, and its constructor assigns every value through the public
' properties. No check ties SeqNum to SeriesLength, so callers must keep the two consistent.
Option Strict On

Public Class JobActivitySeriesMember

    Private m_seriesId As Integer
    Private m_seriesName As String
    Private m_seriesLength As Integer
    Private m_seqNum As Integer

    Public Sub New(ByVal seriesId_ As Integer, ByVal seqNum_ As Integer, ByVal seriesName_ As String, ByVal seriesLength_ As Integer)
        SeriesId = seriesId_
        SeqNum = seqNum_
        SeriesName = seriesName_
        SeriesLength = seriesLength_
    End Sub

    Public Property SeriesId() As Integer
        Get
            Return m_seriesId
        End Get
        Set(ByVal Value As Integer)
            m_seriesId = Value
        End Set
    End Property

    Public Property SeqNum() As Integer
        Get
            Return m_seqNum
        End Get
        Set(ByVal Value As Integer)
            m_seqNum = Value
        End Set
    End Property

    Public Property SeriesName() As String
        Get
            Return m_seriesName
        End Get
        Set(ByVal Value As String)
            m_seriesName = Value
        End Set
    End Property

    Public Property SeriesLength() As Integer
        Get
            Return m_seriesLength
        End Get
        Set(ByVal Value As Integer)
            m_seriesLength = Value
        End Set
    End Property

End Class
