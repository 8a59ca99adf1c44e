''' <summary>
''' Holds one status choice (all, active only or inactive only), fixed by the public constructor and
''' readable only from code in the same assembly.
''' </summary>
Public Class FilterGetAccounts
    Public Enum GetAccountNamesStatusFilter_Enum
        All
        ActiveOnly
        InactiveOnly
    End Enum

    Private m_statusFilter As GetAccountNamesStatusFilter_Enum

    Public Sub New(ByVal statusFilter_ As GetAccountNamesStatusFilter_Enum)
        m_statusFilter = statusFilter_
    End Sub

    Friend ReadOnly Property StatusFilter As GetAccountNamesStatusFilter_Enum
        Get
            Return m_statusFilter
        End Get
    End Property
End Class
