''' <summary>
''' Describes a text condition on a field: either "field is empty" or a match against SearchText
''' that is exact or partial. Each public constructor selects one of the two modes, and both pass
''' through the private constructor. BuildDescription turns the settings into readable text, and
''' Clone copies them. BuiltInTextFilter pairs a field of any type F with such a filter.
''' </summary>
Public Class TextFilter
    Inherits Filter
    Implements ICustomFieldFilter

#Region " CLASS GLOBALS VARS "

    Private m_exactMatch As Boolean
    Private m_empty As Boolean
    Private m_searchText As String

#End Region

#Region " PRIVATE CONSTRUCTOR "

    Private Sub New(ByVal empty_ As Boolean, searchText_ As String, exactMatch_ As Boolean)
        m_empty = empty_
        m_searchText = searchText_
        m_exactMatch = exactMatch_
    End Sub

#End Region

#Region " PUBLIC CONSTRUCTORS "

    Public Sub New(ByVal empty_ As Boolean)
        ' Empty-check mode: SearchText is Nothing and ExactMatch is False.
        Me.New(empty_, Nothing, False)
    End Sub

    Public Sub New(ByVal searchText_ As String, exactMatch_ As Boolean)
        ' Match mode always starts with Empty False.
        Me.New(False, searchText_, exactMatch_)
    End Sub

#End Region

#Region " PUBLIC PROPERTIES "

    Public Property SearchText() As String
        Get
            Return m_searchText
        End Get
        Set(value As String)
            m_searchText = value
        End Set
    End Property

    Public Property ExactMatch() As Boolean
        Get
            Return m_exactMatch
        End Get
        Set(value As Boolean)
            m_exactMatch = value
        End Set
    End Property

    Public Property Empty As Boolean
        Get
            Return m_empty
        End Get
        Set(value As Boolean)
            m_empty = value
        End Set
    End Property

#End Region

#Region " PUBLIC METHODS "

    Public Function BuildDescription(ByVal fieldName_ As String) As String
        ' Empty takes precedence over the search text. For field Name and text ab, ExactMatch True
        ' gives Name exactly matches "ab", and False gives Name is like "ab".
        If Me.Empty Then Return fieldName_ & " is empty"
        Return fieldName_ & _
            IIFG(Me.ExactMatch, " exactly matches ", " is like ") & _
            """" & Me.SearchText & """"
    End Function

    Public Overrides Function Clone() As Object
        ' Returns Object to match the base signature, so callers cast back to TextFilter, as
        ' BuiltInTextFilter.Clone does.
        Return New TextFilter(Me.Empty, Me.SearchText, Me.ExactMatch)
    End Function

#End Region

#Region " ICustomFieldFilter Members "

    Public ReadOnly Property FilterType As ICustomFieldFilter.CustomFieldFilterType_Enum Implements ICustomFieldFilter.FilterType
        Get
            ' Always reports Text, for callers that only see the ICustomFieldFilter interface.
            Return ICustomFieldFilter.CustomFieldFilterType_Enum.Text
        End Get
    End Property

#End Region

End Class

Friend Class BuiltInTextFilter(Of F)
    Inherits BuiltInFilter(Of F, TextFilter)

#Region " CONSTRUCTOR "

    Public Sub New(ByVal field_ As F, ByVal textFilter_ As TextFilter)
        MyBase.New(field_, textFilter_)
    End Sub

#End Region

#Region " COPY FUNCTION "

    ''' <summary>
    ''' Shadows rather than overrides, so this typed copy is used only when called through a
    ''' BuiltInTextFilter reference. The TextFilter is cloned, but the field value is passed along
    ''' as is.
    ''' </summary>
    Public Shadows Function Clone() As BuiltInTextFilter(Of F)
        Return New BuiltInTextFilter(Of F)(Me.Field, CType(Me.Filter.Clone, TextFilter))
    End Function

#End Region

End Class
