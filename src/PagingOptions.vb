''' <summary>
''' Holds the window of records to fetch, given as a start offset and a page size, plus an optional
''' total count that is filled in later.
''' </summary>
Public Class PagingOptions

#Region " Member variables "

  Private m_firstRecord As Int32
  Private m_pageSize As Int32
  Private m_totalRecords As Int32? = Nothing

#End Region

  ''' <summary>
  ''' The defaults give records from offset 0, in pages of 30, with no total.
  ''' </summary>
  Public Sub New(Optional ByVal firstRecord_ As Int32 = 0, _
                 Optional ByVal pageSize_ As Int32 = 30, _
                 Optional ByVal calculateTotalRecords_ As Boolean = False)
    m_firstRecord = firstRecord_
    m_pageSize = pageSize_
    ' A requested total starts at 0 rather than Nothing. TotalRecords is therefore non-Nothing
    ' exactly when a count was asked for, until SetTotalRecords replaces it.
    If calculateTotalRecords_ Then
      m_totalRecords = 0
    Else
      m_totalRecords = Nothing
    End If
  End Sub

  Public Property FirstRecord() As Int32

    Get
      Return m_firstRecord
    End Get
    Set(ByVal Value As Int32)
      m_firstRecord = Value
    End Set
  End Property

  Public Property PageSize() As Int32
    Get
      Return m_pageSize
    End Get
    Set(ByVal Value As Int32)
      m_pageSize = Value
    End Set
  End Property

  Public ReadOnly Property TotalRecords() As Int32?
    Get
      Return m_totalRecords
    End Get
  End Property

  Friend Sub SetTotalRecords(ByVal totalRecords_ As Int32?)
    m_totalRecords = totalRecords_
  End Sub

End Class
