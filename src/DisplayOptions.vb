''' <summary>
''' Read-only pair of a currency symbol and a date format string, fixed at construction by code in
''' the same assembly and exposed to callers only through getters.
''' </summary>
Public Class DisplayOptions
    Friend Sub New(ByVal currencySymbol_ As String, _
                   ByVal dateFormat_ As String)
        m_currencySymbol = currencySymbol_
        m_dateFormat = dateFormat_
    End Sub
    Private m_currencySymbol As String
    Public ReadOnly Property CurrencySymbol() As String
        Get
            Return m_currencySymbol
        End Get
    End Property
    Private m_dateFormat As String
    Public ReadOnly Property DateFormat() As String
        Get
            Return m_dateFormat
        End Get
    End Property
End Class
