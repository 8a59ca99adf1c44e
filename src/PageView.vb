''' <summary>
''' Describes one saved page view: its id, its name, the page it belongs to, and whether it is a
''' personal, shared or external view. Four shared functions translate between the enumerations and
''' their display names. Each pair round-trips, so GetPageName(GetPageFromName("Purchase Orders"))
''' gives back "Purchase Orders". All fields are set once by the Friend constructor and exposed
''' read-only.
''' </summary>
Public Class PageView
  Inherits JTObject

#Region " Public enumerations "

  Public Enum PageViewType_Enum As Integer
    MyViews = 1
    SharedViews = 2
    ExternalViews = 3
  End Enum

  Public Enum Page_Enum As Integer
    PurchaseOrder = 1
    Jobs = 2
    Calendar = 3
    Accounts = 4
  End Enum

#End Region


#Region " Friend functions to convert between enumerations and names "

  Friend Shared Function GetViewTypeFromName(ByVal pageViewType_ As String) As PageViewType_Enum
    ' Matches only the exact display text; any other string, Nothing included, ends in the Case
    ' Else exception.
    Select Case pageViewType_
      Case "My Views"
        Return PageViewType_Enum.MyViews
      Case "Shared Views"
        Return PageViewType_Enum.SharedViews
      Case "External Views"
        Return PageViewType_Enum.ExternalViews
      Case Else
        Throw New System.Exception("Unknown page view type:  " & pageViewType_)
    End Select
  End Function

  Friend Shared Function GetViewTypeName(ByVal pageViewType_ As PageView.PageViewType_Enum) As String
    Select Case pageViewType_
      Case PageViewType_Enum.MyViews
        Return "My Views"
      Case PageViewType_Enum.SharedViews
        Return "Shared Views"
      Case PageViewType_Enum.ExternalViews
        Return "External Views"
      Case Else
        ' The numeric value goes into the message, so a cast value of 5 reports "Unknown page view
        ' type:  5".
        Throw New System.Exception("Unknown page view type:  " & CStr(CInt(pageViewType_)))
    End Select
  End Function

  ''' <summary>
  ''' Accepts only the four display names that GetPageName returns; anything else throws.
  ''' </summary>
  Friend Shared Function GetPageFromName(ByVal page_ As String) As Page_Enum
    Select Case page_
      Case "Accounts"
        Return Page_Enum.Accounts
      Case "Calendar"
        Return Page_Enum.Calendar
      Case "Jobs"
        Return Page_Enum.Jobs
      Case "Purchase Orders"
        ' The display name is plural while the enum member is singular.
        Return Page_Enum.PurchaseOrder
      Case Else
        Throw New System.Exception("Unknown page:  " & page_)
    End Select
  End Function

  Friend Shared Function GetPageName(ByVal page_ As PageView.Page_Enum) As String
    Select Case page_
      Case Page_Enum.Accounts
        Return "Accounts"
      Case Page_Enum.Calendar
        Return "Calendar"
      Case Page_Enum.Jobs
        Return "Jobs"
      Case Page_Enum.PurchaseOrder
        Return "Purchase Orders"
      Case Else
        Throw New System.Exception("Unknown page:  " & CStr(CInt(page_)))
    End Select
  End Function

#End Region


#Region " Member variables "

  Private m_pageViewId As Int32
  Private m_pageViewName As String
  Private m_page As Page_Enum
  Private m_pageViewType As PageViewType_Enum

#End Region

  ''' <summary>
  ''' Being Friend, the constructor lets only code inside this assembly create a PageView and supply
  ''' its id and name.
  ''' </summary>
  Friend Sub New(ByVal pageViewId_ As Int32, ByVal pageViewName_ As String, ByVal page_ As Page_Enum, ByVal pageViewType_ As PageView.PageViewType_Enum)
    MyBase.New()
    m_page = page_
    m_pageViewId = pageViewId_
    m_pageViewName = pageViewName_
    m_pageViewType = pageViewType_
  End Sub

#Region " Public properties "

  Public ReadOnly Property PageViewId() As Int32
    Get
      Return m_pageViewId
    End Get
  End Property

  Public ReadOnly Property Page() As Page_Enum
    Get
      Return m_page
    End Get
  End Property

  Public ReadOnly Property PageViewType() As PageViewType_Enum
    Get
      Return m_pageViewType
    End Get
  End Property

  Public ReadOnly Property PageViewName() As String
    Get
      Return m_pageViewName
    End Get
  End Property

#End Region

  Public Overrides Function ToString() As String
    ' Returns the view name, so converting a PageView to a string shows that name.
    Return PageViewName
  End Function


End Class
