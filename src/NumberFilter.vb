''' <summary>
''' Represents a filter on a Measure, Cost, or Number custom field that lets you specify whether it is empty, or whether it is within a certain numeric range.
''' Default NumberFilter() is to include only non-empty results (with empty results excluded).  You can change this by setting .Empty = True.
''' </summary>
Public Class NumberFilter
  Inherits Filter
  Implements ICustomFieldFilter
  ''' <summary>
  ''' The setters keep a rule: Empty is True only while both bounds are Nothing.
  ''' </summary>
  Private m_empty As Boolean
  Private m_minValue As Decimal?
  Private m_maxValue As Decimal?

  ''' <summary>
  ''' Takes all three values as given, without the setters' side effects. Clone only passes values
  ''' that already keep the rule.
  ''' </summary>
  Private Sub New(ByVal empty_ As Boolean, ByVal minValue_ As Decimal?, ByVal maxValue_ As Decimal?)
    MyBase.New()
    m_empty = empty_
    m_minValue = minValue_
    m_maxValue = maxValue_
  End Sub

  ''' <summary>
  ''' A Nothing bound leaves that side open. New(Nothing, Nothing) matches any non-empty value.
  ''' </summary>
  Public Sub New(ByVal minValue_ As Decimal?, ByVal maxValue_ As Decimal?)
    Me.New(False, minValue_, maxValue_)
  End Sub


  ''' <summary>
  ''' If supplied, the field is compared with a value that is greater than or equal to MinValue.
  ''' </summary>
  ''' <value>A Decimal? indicating a minimum value for which the field should be considered between.  If supplied, .Empty is automatically set to False.</value>
  Public Property MinValue() As Decimal?
    Get
      Return m_minValue
    End Get
    Set(ByVal value As Decimal?)
      m_minValue = value
      If value IsNot Nothing Then
        ' Goes through Empty, which leaves the bounds alone when set to False. The bound just
        ' assigned therefore survives.
        Empty = False
      End If
    End Set
  End Property


  ''' <summary>
  ''' If supplied, the field is compared with a value that is less than or equal to MaxValue.
  ''' </summary>
  ''' <value>A Decimal? indicating a maximum value for which the field should be considered between.  If supplied, .Empty is automatically set to False.</value>
  Public Property MaxValue() As Decimal?
    Get
      Return m_maxValue
    End Get
    Set(ByVal value As Decimal?)
      m_maxValue = value
      If value IsNot Nothing Then
        Empty = False
      End If
    End Set
  End Property


  ''' <summary>
  ''' By default NumberFitler() includes only non-empty results (where Empty = False).  Calling .Empty = True automatically clears
  ''' MinValue and MaxValue and results include only empty values (excluding non-empty values).
  ''' </summary>
  ''' <value>If False, this filter includes only non-empty values.  If .Empty = True, only empty values are returned.  Setting .Empty = True sets MinValue and
  ''' MaxValue to nothing.</value>
  Public Property Empty() As Boolean
    Get
      Return m_empty
    End Get
    Set(ByVal value As Boolean)
      m_empty = value
      If value Then
        ' Writes the fields directly, so clearing the bounds does not go through their setters.
        m_maxValue = Nothing
        m_minValue = Nothing
      End If
    End Set
  End Property


  Public Function BuildDescription(ByVal fieldName_ As String) As String
    If Empty Then
      Return fieldName_ & " is empty"
    Else
      ' IIFG evaluates both arguments, so ToString runs on an unset Decimal?. That returns an
      ' empty string rather than throwing. Example: Min 5, Max Nothing gives "Price is between 5
      ' and any number."
      Return fieldName_ & " is between " & IIFG(Of String)(MinValue IsNot Nothing, MinValue.ToString, "any number") & _
        " and " & IIFG(Of String)(MaxValue IsNot Nothing, MaxValue.ToString, "any number") & "."
    End If
  End Function

  Public Overrides Function Clone() As Object
    Return New NumberFilter(Empty, MinValue, MaxValue)
  End Function

  ''' <summary>
  ''' Measure, Cost and Number fields all report Numbers.
  ''' </summary>
  Public ReadOnly Property FilterType() As ICustomFieldFilter.CustomFieldFilterType_Enum Implements ICustomFieldFilter.FilterType
    Get
      Return ICustomFieldFilter.CustomFieldFilterType_Enum.Numbers
    End Get
  End Property

End Class
