''' <summary>
''' Carries three version numbers: a minimum supported version, a current version, and an optional
''' prerelease version that is Nothing when there is none. The friend constructor sets all three.
''' Afterwards only the minimum can change, through a friend method, so code outside the assembly
''' sees every value as read-only.
''' </summary>
Public Class ServerAPIVersion
    Private m_minSupportedVersion As Integer
    Private m_currentVersion As Integer
    Private m_prereleaseVersion As Integer?

    Friend Sub New(minSupportedVersion_ As Integer,
                   currentVersion_ As Integer,
                   prereleaseVersion_ As Integer?)
        m_minSupportedVersion = minSupportedVersion_
        m_currentVersion = currentVersion_
        m_prereleaseVersion = prereleaseVersion_
    End Sub

    Public ReadOnly Property MinSupportedVersion As Integer
        Get
            Return m_minSupportedVersion
        End Get
    End Property

    Friend Sub SetMinSupportedVersion(value As Integer)
        m_minSupportedVersion = value
    End Sub

    Public ReadOnly Property CurrentVersion As Integer
        Get
            Return m_currentVersion
        End Get
    End Property

    Public ReadOnly Property PrereleaseVersion As Integer?
        Get
            Return m_prereleaseVersion
        End Get
    End Property

End Class
