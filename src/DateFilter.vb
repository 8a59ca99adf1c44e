''' <summary>
''' Date criterion with a lower and an upper bound, each given in one of three mutually exclusive
''' forms: a fixed date, a count of days ago, or a count of days from today. Setting a non-Nothing
''' value on one form clears the other two forms on the same side and clears Empty, while setting
''' Empty to True clears all six bounds. BuildDescription turns the resulting state into an English
''' phrase, Clone copies all seven fields, and FilterType reports Dates.
''' </summary>
Public Class DateFilter
    Inherits Filter
    Implements ICustomFieldFilter

    ''' <summary>
    ''' True selects the "is empty" case; the setters keep it exclusive of every bound.
    ''' </summary>
    Private m_empty As Boolean

    ''' <summary>
    ''' Used only by Clone; it writes the fields directly, skipping the setters' clearing rules, so
    ''' the copy matches the source exactly.
    ''' </summary>
    Private Sub New(ByVal empty_ As Boolean,
                    ByVal atLeastDaysAgo_ As Integer?,
                    ByVal atLeastDaysFromToday_ As Integer?,
                    ByVal atLeastDate_ As Date?,
                    ByVal atMostDaysAgo_ As Integer?,
                    ByVal atMostDaysFromToday_ As Integer?,
                    ByVal atMostDate_ As Date?)
        m_empty = empty_
        m_atLeastDate = atLeastDate_
        m_atLeastDaysAgo = atLeastDaysAgo_
        m_atLeastDaysFromToday = atLeastDaysFromToday_
        m_atMostDate = atMostDate_
        m_atMostDaysAgo = atMostDaysAgo_
        m_atMostDaysFromToday = atMostDaysFromToday_
    End Sub

    ''' <summary>
    ''' Starts with no bounds, matching any date; set Empty or the bounds afterwards.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property AtLeastDate() As Date?
        Get
            Return m_atLeastDate
        End Get
        Set(ByVal value As Date?)
            m_atLeastDate = value
            ' Only a non-Nothing value clears the alternatives; assigning Nothing leaves the other
            ' lower-bound forms and Empty untouched.
            If value IsNot Nothing Then
                m_empty = False
                m_atLeastDaysAgo = Nothing
                m_atLeastDaysFromToday = Nothing
            End If
        End Set
    End Property

    Public Property AtLeastDaysAgo() As Integer?
        Get
            Return m_atLeastDaysAgo
        End Get
        Set(ByVal value As Integer?)
            m_atLeastDaysAgo = value
            If value IsNot Nothing Then
                m_empty = False
                m_atLeastDate = Nothing
                m_atLeastDaysFromToday = Nothing
            End If
        End Set
    End Property

    Public Property AtLeastDaysFromToday() As Integer?
        Get
            Return m_atLeastDaysFromToday
        End Get
        Set(ByVal value As Integer?)
            m_atLeastDaysFromToday = value
            If value IsNot Nothing Then
                m_empty = False
                m_atLeastDate = Nothing
                m_atLeastDaysAgo = Nothing
            End If
        End Set
    End Property

    Public Property AtMostDaysAgo() As Integer?
        Get
            Return m_atMostDaysAgo
        End Get
        Set(ByVal value As Integer?)
            m_atMostDaysAgo = value
            ' Same rule as the lower bound: the upper side keeps at most one form set, and
            ' assigning Nothing clears nothing else.
            If value IsNot Nothing Then
                m_empty = False
                m_atMostDate = Nothing
                m_atMostDaysFromToday = Nothing
            End If
        End Set
    End Property

    Public Property AtMostDaysFromToday() As Integer?
        Get
            Return m_atMostDaysFromToday
        End Get
        Set(ByVal value As Integer?)
            m_atMostDaysFromToday = value
            If value IsNot Nothing Then
                m_empty = False
                m_atMostDate = Nothing
                m_atMostDaysAgo = Nothing
            End If
        End Set
    End Property

    Private m_atLeastDaysAgo As Integer?
    Private m_atLeastDaysFromToday As Integer?
    Private m_atLeastDate As Date?
    Private m_atMostDaysAgo As Integer?
    Private m_atMostDaysFromToday As Integer?
    Private m_atMostDate As Date?

    Public Property AtMostDate() As Date?
        Get
            Return m_atMostDate
        End Get
        Set(ByVal value As Date?)
            m_atMostDate = value
            If value IsNot Nothing Then
                m_empty = False
                m_atMostDaysAgo = Nothing
                m_atMostDaysFromToday = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting False only lowers the flag; with every bound already cleared, the filter then
    ''' matches any date.
    ''' </summary>
    Public Property Empty() As Boolean
        Get
            Return m_empty
        End Get
        Set(ByVal value As Boolean)
            m_empty = value
            If value Then
                m_atLeastDate = Nothing
                m_atLeastDaysAgo = Nothing
                m_atLeastDaysFromToday = Nothing
                m_atMostDate = Nothing
                m_atMostDaysAgo = Nothing
                m_atMostDaysFromToday = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Example: field "Due" with AtLeastDaysAgo 7 and AtMostDaysFromToday 3 gives "Due occurs no
    ''' earlier than 7 days ago and no later than 3 days from today"; dateFormat_ is used only for
    ''' fixed dates, through VB Format.
    ''' </summary>
    Public Function BuildDescription(ByVal fieldName_ As String, ByVal dateFormat_ As String) _
     As String
        Dim desc As String = fieldName_
        If Empty Then
            desc &= " is empty"
        ElseIf AtLeastDate IsNot Nothing Or _
         AtLeastDaysAgo IsNot Nothing Or _
          AtLeastDaysFromToday IsNot Nothing Or _
           AtMostDate IsNot Nothing Or _
            AtMostDaysAgo IsNot Nothing Or _
             AtMostDaysFromToday IsNot Nothing Then
            desc &= " occurs"
            ' The setters leave at most one form set per side, so only one branch of each ElseIf
            ' chain can apply.
            If AtLeastDate IsNot Nothing Then
                desc &= " no earlier than " & Format(AtLeastDate.Value, dateFormat_)
            ElseIf AtLeastDaysAgo IsNot Nothing Then
                desc &= " no earlier than " & AtLeastDaysAgo.ToString() & " days ago"
            ElseIf AtLeastDaysFromToday IsNot Nothing Then
                desc &= " no earlier than " & AtLeastDaysFromToday.ToString() & " days from today"
            End If
            ' Adds "and" only when both sides are bounded, so a one-sided filter reads e.g. "Due
            ' occurs no later than 3 days ago".
            If (AtLeastDate IsNot Nothing _
                Or AtLeastDaysAgo IsNot Nothing _
                Or AtLeastDaysFromToday IsNot Nothing) _
             And _
             (AtMostDate IsNot Nothing _
              Or AtMostDaysAgo IsNot Nothing _
              Or AtMostDaysFromToday IsNot Nothing) _
             Then
                desc &= " and"
            End If
            If AtMostDate IsNot Nothing Then
                desc &= " no later than " & Format(AtMostDate.Value, dateFormat_)
            ElseIf AtMostDaysAgo IsNot Nothing Then
                desc &= " no later than " & AtMostDaysAgo.ToString() & " days ago"
            ElseIf AtMostDaysFromToday IsNot Nothing Then
                desc &= " no later than " & AtMostDaysFromToday.ToString() & " days from today"
            End If
        Else
            ' Reached when Empty is False and all six bounds are Nothing, which is the state a new
            ' DateFilter() starts in.
            desc &= " is any date"
        End If
        Return desc
    End Function

    Public Overrides Function Clone() As Object
        ' Arguments follow the private constructor's order (days ago, days from today, then date
        ' for each side), not the order the fields are declared in.
        Return New DateFilter(Me.Empty, Me.AtLeastDaysAgo, Me.AtLeastDaysFromToday, Me.AtLeastDate, _
                              Me.AtMostDaysAgo, Me.AtMostDaysFromToday, Me.AtMostDate)
    End Function

    Public ReadOnly Property FilterType() As ICustomFieldFilter.CustomFieldFilterType_Enum _
     Implements ICustomFieldFilter.FilterType
        Get
            Return ICustomFieldFilter.CustomFieldFilterType_Enum.Dates
        End Get
    End Property
End Class
