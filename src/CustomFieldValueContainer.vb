''' <summary>
''' Holds one object's custom field values in insertion order, with an id-keyed dictionary built
''' lazily for lookups. The list is the source of truth: MapById rebuilds the map from it on first
''' access after Clear, and Add keeps an already built map in step. Each Add sets Modified, and
''' ClearUpdateFlags resets it together with each value's own flags. Lookup by name scans the list
''' rather than the map. The Set methods create a value with no type name or data type name when the
''' id is absent.
''' </summary>
Public Class CustomFieldValueContainer
    Implements IEnumerable(Of CustomFieldValue)

    ''' <summary>
    ''' Nothing means not built yet, which is why Clear only drops the reference instead of emptying
    ''' it.
    ''' </summary>
    Private m_mapById As Dictionary(Of Integer, CustomFieldValue)

    Private m_list As New List(Of CustomFieldValue)

    ''' <summary>
    ''' Modified is left as it was, so clearing does not count as a change here.
    ''' </summary>
    Friend Sub Clear()
        m_list.Clear()
        If m_mapById IsNot Nothing Then
            m_mapById = Nothing
        End If
    End Sub

    Private m_modified As Boolean

    Friend Property Modified() As Boolean
        Get
            Return m_modified
        End Get
        Set(ByVal value As Boolean)
            m_modified = value
        End Set
    End Property

    Friend Sub ClearUpdateFlags()
        Modified = False
        For Each cfv In Me
            cfv.ClearUpdateFlags()
        Next
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException if two list entries share a CustomFieldTypeId, so
    ''' ids must be unique for the map to build.
    ''' </summary>
    Friend ReadOnly Property MapById As Dictionary(Of Integer, CustomFieldValue)
        Get
            If m_mapById Is Nothing Then
                m_mapById = New Dictionary(Of Integer, CustomFieldValue)()
                For Each cfv As CustomFieldValue In m_list
                    m_mapById.Add(cfv.CustomFieldTypeId, cfv)
                Next
            End If
            Return m_mapById
        End Get
    End Property

    ''' <summary>
    ''' Indexes the list directly, so an index outside 0 to Count-1 throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Function ItemAt(ByVal zeroBasedIndex_ As Integer) As CustomFieldValue
        Return m_list(zeroBasedIndex_)
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown id; the first call builds the map if needed.
    ''' </summary>
    Public Function Item(ByVal customFieldTypeId_ As Integer) As CustomFieldValue
        'this does have another overload
        If MapById.ContainsKey(customFieldTypeId_) Then
            Return MapById(customFieldTypeId_)
        Else
            Return Nothing
        End If
    End Function

    Public Function Item(ByVal customFieldName_ As String, _
                            Optional ByVal exceptionIfNotThere_ As Boolean = False) As CustomFieldValue
        'this does have another overload
        For Each t As CustomFieldValue In Me
            If customFieldName_ = t.CustomFieldTypeName Then
                Return t
            End If
        Next
        If exceptionIfNotThere_ Then
            Throw New APIException("No such item (name=""" & customFieldName_ & """).", _
                                   APIException.APIErrorCodes_Enum.NonExistentObject)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A built map is updated first, so a duplicate id throws before the list changes; without a
    ''' built map, a duplicate goes into the list and makes the next MapById build throw.
    ''' </summary>
    Friend Function Add(ByVal t_ As CustomFieldValue) As CustomFieldValue
        If m_mapById IsNot Nothing Then
            m_mapById.Add(t_.CustomFieldTypeId, t_)
        End If
        m_list.Add(t_)
        Modified = True
        Return t_
    End Function

    Public Function ContainsItemWithId(ByVal id_ As Integer) As Boolean
        Return MapById.ContainsKey(id_)
    End Function

    Public Function Count() As Integer
        Return m_list.Count
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of CustomFieldValue) Implements System.Collections.Generic.IEnumerable(Of CustomFieldValue).GetEnumerator
        Return m_list.GetEnumerator()
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_list.GetEnumerator()
    End Function
    Friend Function AddCustomFieldValue(ByVal customFieldTypeId_ As Integer, _
                                        ByVal customFieldTypeName_ As String, _
                                        ByVal customFieldDataTypeName_ As String) _
 As CustomFieldValue
        Return Add(New CustomFieldValue(Me, customFieldTypeId_, _
                                        customFieldTypeName_, _
                                        customFieldDataTypeName_))
    End Function

    'Begin-type method to set field value.
    Public Sub SetFieldValue(ByVal customFieldTypeId_ As Integer, _
                             ByVal fieldValue_ As String)
        ' Reuses the value for this id, or adds a new one with Nothing name and data type name,
        ' which also sets Modified.
        Dim cfv As CustomFieldValue
        If Me.ContainsItemWithId(customFieldTypeId_) Then
            cfv = Me.Item(customFieldTypeId_)
        Else
            cfv = New CustomFieldValue(Me, customFieldTypeId_, Nothing, Nothing)
            cfv = Me.Add(cfv)
        End If
        cfv.FieldValue = fieldValue_
    End Sub

    'Begin-type method to set id if LOV.
    Public Sub SetFieldValueId(ByVal customFieldTypeId_ As Integer, _
                               ByVal fieldValueId_ As Integer?)
        ' Same lookup-or-create step as SetFieldValue, but assigns the list-of-values id instead
        ' of the text.
        Dim cfv As CustomFieldValue
        If Me.ContainsItemWithId(customFieldTypeId_) Then
            cfv = Me.Item(customFieldTypeId_)
        Else
            cfv = New CustomFieldValue(Me, customFieldTypeId_, Nothing, Nothing)
            cfv = Me.Add(cfv)
        End If
        cfv.FieldValueId = fieldValueId_
    End Sub

    'Begin-type method to get field value.
    'Returns empty string if there's no such custom field type.
    Public Function GetFieldValue(ByVal customFieldTypeId_ As Integer) As String
        Dim cfv As CustomFieldValue = Me.Item(customFieldTypeId_)
        ' An existing value whose FieldValue is Nothing is returned as is, so callers can still
        ' get Nothing.
        If cfv Is Nothing Then
            Return ""
        Else
            Return cfv.FieldValue
        End If
    End Function

    'Begin-type method to get field value.
    'Returns empty string if there's no such custom field type.
    Public Function GetFieldValue(ByVal customFieldName_ As String) As String
        ' Uses the first value with this name, via the linear scan in Item.
        Dim cfv As CustomFieldValue = Me.Item(customFieldName_)
        If cfv Is Nothing Then
            Return ""
        Else
            Return cfv.FieldValue
        End If
    End Function

End Class
