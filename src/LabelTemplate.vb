''' <summary>
''' Represents a label template.
''' </summary>
Public Class LabelTemplate
    Inherits JTObject

    ''' <summary>
    ''' None of the properties in this class set an update flag, so no change to a label template is
    ''' ever reported. Values arrive only through the constructor and the Friend setters.
    ''' </summary>
    Private m_labelTemplateId As Integer
    Private m_labelTemplateName As String
    Private m_isInactive As Boolean
    Private m_seqNum As Integer
    ''' <summary>
    ''' All measurements are inches as Decimal. The setters store any value, including zero or
    ''' negative ones, without checking that labels and margins fit the page.
    ''' </summary>
    Private m_pageWidthInches As Decimal
    Private m_pageHeightInches As Decimal
    Private m_marginTopInches As Decimal
    Private m_marginBottomInches As Decimal
    Private m_marginLeftInches As Decimal
    Private m_marginRightInches As Decimal
    Private m_labelHeightInches As Decimal
    Private m_labelWidthInches As Decimal
    Private m_rowsPerPage As Integer
    Private m_columnsPerPage As Integer
    Private m_printRowsThenColumns As Boolean
    Private m_drawBorder As Boolean

    Friend Sub New(ByVal id_ As Integer, ByVal name_ As String, ByVal isInactive_ As Boolean, ByVal seqNum_ As Integer)
        MyBase.New()
        m_labelTemplateId = id_
        m_labelTemplateName = name_
        m_seqNum = seqNum_
        ' Assigned through the property, which only stores the value. Constructing the object
        ' flags nothing.
        IsInactive = isInactive_
    End Sub

    ''' <summary>
    ''' Gets or sets whether this object represents a label template that has been marked as inactive in JobTracker.
    ''' Inactive label templates are considered deleted and will usually not show up in the GUI. However, they can still be used to create label printouts.
    ''' </summary>
    Public Property IsInactive As Boolean
        Get
            Return m_isInactive
        End Get
        Set(value As Boolean)
            m_isInactive = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the label template Id.
    ''' </summary>
    Public ReadOnly Property LabelTemplateId As Integer
        Get
            Return m_labelTemplateId
        End Get
    End Property
    Friend Sub SetLabelTemplateId(ByVal id_ As Integer)
        m_labelTemplateId = id_
    End Sub

    ''' <summary>
    ''' Gets the label template name.
    ''' </summary>
    Public ReadOnly Property LabelTemplateName As String
        Get
            Return m_labelTemplateName
        End Get
    End Property

    ''' <summary>
    ''' Get the sequence number. This is an essentially arbitrary number
    ''' that is used as the primary sort key when listing label templates
    ''' in the app's GUI. Ties are broken by sorting on name.
    ''' </summary>
    Public ReadOnly Property SeqNum As Integer
        Get
            Return m_seqNum
        End Get
    End Property
    ''' <summary>
    ''' SeqNum is the primary sort key, with ties broken by name. Equal numbers are therefore
    ''' expected and are not an error.
    ''' </summary>
    Friend Sub SetSeqNum(ByVal value As Integer)
        m_seqNum = value
    End Sub

    ' Printing parameters

    ''' <summary>
    ''' Gets the page width.
    ''' </summary>
    Public ReadOnly Property PageWidthInches As Decimal
        Get
            Return m_pageWidthInches
        End Get
    End Property
    Friend Sub SetPageWidthInches(ByVal value As Decimal)
        m_pageWidthInches = value
    End Sub

    ''' <summary>
    ''' Gets the page height.
    ''' </summary>
    Public ReadOnly Property PageHeightInches As Decimal
        Get
            Return m_pageHeightInches
        End Get
    End Property
    Friend Sub SetPageHeightInches(ByVal value As Decimal)
        m_pageHeightInches = value
    End Sub

    ''' <summary>
    ''' Gets the margin at the top of the page.
    ''' </summary>
    Public ReadOnly Property MarginTopInches As Decimal
        Get
            Return m_marginTopInches
        End Get
    End Property
    Friend Sub SetMarginTopInches(ByVal value As Decimal)
        m_marginTopInches = value
    End Sub

    ''' <summary>
    ''' Gets the margin at the bottom of the page.
    ''' </summary>
    Public ReadOnly Property MarginBottomInches As Decimal
        Get
            Return m_marginBottomInches
        End Get
    End Property
    Friend Sub SetMarginBottomInches(ByVal value As Decimal)
        m_marginBottomInches = value
    End Sub

    ''' <summary>
    ''' Gets the margin at the left of the page.
    ''' </summary>
    Public ReadOnly Property MarginLeftInches As Decimal
        Get
            Return m_marginLeftInches
        End Get
    End Property
    Friend Sub SetMarginLeftInches(ByVal value As Decimal)
        m_marginLeftInches = value
    End Sub

    ''' <summary>
    ''' Gets the margin at the right of the page.
    ''' </summary>
    Public ReadOnly Property MarginRightInches As Decimal
        Get
            Return m_marginRightInches
        End Get
    End Property
    Friend Sub SetMarginRightInches(ByVal value As Decimal)
        m_marginRightInches = value
    End Sub

    ''' <summary>
    ''' Gets the label height. This does not include the spacing between labels.
    ''' </summary>
    Public ReadOnly Property LabelHeightInches As Decimal
        Get
            Return m_labelHeightInches
        End Get
    End Property
    Friend Sub SetLabelHeightInches(ByVal value As Decimal)
        m_labelHeightInches = value
    End Sub

    ''' <summary>
    ''' Gets the label width. This does not include the spacing between labels.
    ''' </summary>
    Public ReadOnly Property LabelWidthInches As Decimal
        Get
            Return m_labelWidthInches
        End Get
    End Property
    Friend Sub SetLabelWidthInches(ByVal value As Decimal)
        m_labelWidthInches = value
    End Sub

    ''' <summary>
    ''' Gets the number of rows of labels per page.
    ''' </summary>
    Public ReadOnly Property RowsPerPage As Integer
        Get
            Return m_rowsPerPage
        End Get
    End Property
    ''' <summary>
    ''' Rows and columns are stored independently of label size. Nothing here checks that rows times
    ''' label height fits between the top and bottom margins.
    ''' </summary>
    Friend Sub SetRowsPerPage(ByVal value As Integer)
        m_rowsPerPage = value
    End Sub

    ''' <summary>
    ''' Gets the number of columns of labels per page.
    ''' </summary>
    Public ReadOnly Property ColumnsPerPage As Integer
        Get
            Return m_columnsPerPage
        End Get
    End Property
    Friend Sub SetColumnsPerPage(ByVal value As Integer)
        m_columnsPerPage = value
    End Sub

    ''' <summary>
    ''' Gets the indication of the direction labels flow on a page. True means to print rows 1 then 2, then 3, etc. False means to print columns 1 then 2, etc.
    ''' </summary>
    Public ReadOnly Property PrintRowsThenColumns As Boolean
        Get
            Return m_printRowsThenColumns
        End Get
    End Property
    ''' <summary>
    ''' For example, with 2 rows and 3 columns, True puts label 4 at row 2, column 1. False fills
    ''' columns first, so label 3 goes to row 1, column 2.
    ''' </summary>
    Friend Sub SetPrintRowsThenColumns(ByVal value As Boolean)
        m_printRowsThenColumns = value
    End Sub

    ''' <summary>
    ''' Gets an indication of whether to draw a border around each label when printing them.
    ''' </summary>
    Public ReadOnly Property DrawBorder As Boolean
        Get
            Return m_drawBorder
        End Get
    End Property
    Friend Sub SetDrawBorder(ByVal value As Boolean)
        m_drawBorder = value
    End Sub
End Class
