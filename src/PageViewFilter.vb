''' <summary>
''' Carries optional view ids, pages and view types for selecting page views. Public code can set
''' pages and view types, while ids can only be supplied through the Friend constructor.
''' </summary>
Public Class PageViewFilter

#Region " Member variables "

  Private m_pageViewIds As IEnumerable(Of Int32)
  Private m_pages As IEnumerable(Of PageView.Page_Enum)
  Private m_pageViewTypes As IEnumerable(Of PageView.PageViewType_Enum)

#End Region


  Friend Sub New(ByVal pageViewIds_ As IEnumerable(Of Int32), _
              ByVal pages_ As IEnumerable(Of PageView.Page_Enum), _
              ByVal pageViewTypes_ As IEnumerable(Of PageView.PageViewType_Enum))
    m_pageViewIds = pageViewIds_
    m_pages = pages_
    m_pageViewTypes = pageViewTypes_
  End Sub
  ''' <summary>
  ''' Leaves all three sequences Nothing.
  ''' </summary>
  Public Sub New()
  End Sub

  Public Sub New(ByVal pages_ As IEnumerable(Of PageView.Page_Enum), _
              ByVal pageViewTypes_ As IEnumerable(Of PageView.PageViewType_Enum))
    ' Ids stay Nothing here, and pages_ and pageViewTypes_ are stored as given, even if they are
    ' Nothing.
    Me.New(Nothing, pages_, pageViewTypes_)
  End Sub

#Region " Properties "

  Friend ReadOnly Property PageViewIds() As IEnumerable(Of Int32)
    Get
      Return m_pageViewIds
    End Get
  End Property

  Public Property PageViewTypes() As IEnumerable(Of PageView.PageViewType_Enum)
    Get
      Return m_pageViewTypes
    End Get
    Set(ByVal Value As IEnumerable(Of PageView.PageViewType_Enum))
      ' The setter turns Nothing into an empty array, so only the constructors can leave this
      ' property Nothing.
      If Value Is Nothing Then Value = {}
      m_pageViewTypes = Value
    End Set
  End Property

  Public Property Pages() As IEnumerable(Of PageView.Page_Enum)
    Get
      Return m_pages
    End Get
    Set(ByVal Value As IEnumerable(Of PageView.Page_Enum))
      If Value Is Nothing Then Value = {}
      m_pages = Value
    End Set
  End Property

#End Region

End Class
