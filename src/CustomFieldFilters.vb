''' <summary>
''' Models custom fields and the filters on them. CustomFieldFilters keeps CustomFieldFilter
''' entries, each pairing a field id, a filter and a CustomFieldType_Enum kind. CustomFieldType
''' holds a field definition and turns server data type names into an enum, a conversion that
''' CustomFieldValue reuses. A CustomFieldValue belongs to a CustomFieldValueContainer. Its setters
''' raise its own cfufFieldValue flag and mark the container modified. They also keep the text value
''' and the value id exclusive, except through SetFieldIdAndValue, which sets both.
''' </summary>
Friend Class CustomFieldFilters
    Inherits JTObject

    Private m_customFieldFilters As New List(Of CustomFieldFilter)


    Public Sub New()
    End Sub

    ''' <summary>
    ''' A Nothing filter is skipped without error. Entries are appended in call order, and a second
    ''' filter for the same field id is kept alongside the first.
    ''' </summary>
    Public Sub AddCustomFieldFilter(ByVal customFieldId_ As Integer, _
        ByVal filter_ As ICustomFieldFilter, _
        ByVal customFieldType_ As CustomFieldType.CustomFieldType_Enum)

        If (filter_ IsNot Nothing) Then
            m_customFieldFilters.Add(New CustomFieldFilter(customFieldId_, filter_, customFieldType_))
        End If
    End Sub

    ''' <summary>
    ''' Returns the internal list itself, so callers see later additions and any change they make
    ''' affects this collection.
    ''' </summary>
    Friend ReadOnly Property CustomFieldFiltersRead() As List(Of CustomFieldFilter)
        Get
            Return m_customFieldFilters
        End Get
    End Property
End Class

Friend Class CustomFieldFilter

    ''' <summary>
    ''' Stores the three values as given; unlike AddCustomFieldFilter, it does not skip a Nothing
    ''' filter.
    ''' </summary>
    Public Sub New(ByVal customFieldId_ As Integer, _
            ByVal filter_ As ICustomFieldFilter, _
            ByVal customFieldType_ As CustomFieldType.CustomFieldType_Enum)
        Filter = filter_
        CustomFieldId = customFieldId_
        CustomFieldType = customFieldType_
    End Sub

    Public ReadOnly Property CustomFieldId() As Integer

    Public ReadOnly Property Filter() As ICustomFieldFilter

    Public ReadOnly Property CustomFieldType() As CustomFieldType.CustomFieldType_Enum

    ''' <summary>
    ''' This property and the next three narrow Filter to one concrete class at run time. A caller
    ''' must pick the one that matches the stored filter, because a mismatch throws
    ''' InvalidCastException; a Nothing filter gives Nothing.
    ''' </summary>
    Public ReadOnly Property NumberFilter() As NumberFilter
        Get
            Return Filter
        End Get
    End Property
    Public ReadOnly Property TextFilter() As TextFilter
        Get
            Return Filter
        End Get
    End Property
    Public ReadOnly Property DateFilter() As DateFilter
        Get
            Return Filter
        End Get
    End Property
    Public ReadOnly Property ListOfValuesFilter() As ListOfValuesFilter
        Get
            Return Filter
        End Get
    End Property

End Class

''' <summary>
''' The CustomFieldType defines a field type that can be used with the custom field value. (Happens inside the Job object and other objects.)
''' </summary>
Public MustInherit Class CustomFieldType
    Inherits JTObject

#Region "Properties"
    Private m_customFieldTypeId As Integer
    Private m_customFieldTypeName As String
    Private m_isInactive As Boolean
    Private m_isCustomSort As Boolean
    Private m_customFieldDataType As CustomFieldDataType_Enum
    ''' <summary>
    ''' Maps each of the seven CustomFieldType_Enum members to its name prefix, for example
    ''' JobActivity to "jobActivity". Any other value, such as 0, throws an APIException.
    ''' </summary>
    Friend Shared Function PrefixFromCustomFieldType(ByVal customFieldType_ As CustomFieldType_Enum) As String
        Select Case customFieldType_
            Case CustomFieldType_Enum.Account
                Return "account"
            Case CustomFieldType_Enum.File
                Return "file"
            Case CustomFieldType_Enum.Job
                Return "job"
            Case CustomFieldType_Enum.JobActivity
                Return "jobActivity"
            Case CustomFieldType_Enum.PurchaseOrder
                Return "purchaseOrder"
            Case CustomFieldType_Enum.SerialNumber
                Return "serialNumber"
            Case CustomFieldType_Enum.Supplier
                Return "supplier"
            Case Else
                Throw New APIException("Unknown custom field type:  " & customFieldType_.ToString, APIException.APIErrorCodes_Enum.GeneralException)
        End Select
    End Function

    ''' <summary>
    ''' Matches the server's display names, for example "Multi-line Text" to MultilineText. A name
    ''' matching none of the nine cases, including Nothing, gives Unknown instead of throwing.
    ''' </summary>
    Friend Shared Function CustomFieldDataTypeFromDataTypeName(ByVal customFieldDataTypeName_ As String) As CustomFieldDataType_Enum
        Select Case customFieldDataTypeName_
            Case "Auto-number"
                Return CustomFieldDataType_Enum.AutoNumber
            Case "Currency"
                Return CustomFieldDataType_Enum.Currency
            Case "Date"
                Return CustomFieldDataType_Enum.DateField
            Case "Number"
                Return CustomFieldDataType_Enum.Number
            Case "Text"
                Return CustomFieldDataType_Enum.Text
            Case "Link"
                Return CustomFieldDataType_Enum.Link
            Case "Multi-line Text"
                Return CustomFieldDataType_Enum.MultilineText
            Case "List of Values"
                Return CustomFieldDataType_Enum.ListOfValues
            Case "Separator"
                Return CustomFieldDataType_Enum.Separator
            Case Else
                Return CustomFieldDataType_Enum.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Only the enum form of the data type name is kept, so an unrecognised name is stored as
    ''' Unknown and the original text is not kept.
    ''' </summary>
    Friend Sub New(ByVal id_ As Integer, ByVal name_ As String, _
 ByVal isInactive_ As Boolean, ByVal isCustomSort_ As Boolean, _
 ByVal customFieldDataTypeName_ As String)
        m_customFieldTypeId = id_
        m_customFieldTypeName = name_
        m_isInactive = isInactive_
        m_isCustomSort = isCustomSort_
        m_customFieldDataType = CustomFieldDataTypeFromDataTypeName(customFieldDataTypeName_)
    End Sub

    Public ReadOnly Property IsInactive() As Boolean
        Get
            Return m_isInactive
        End Get
    End Property

    Public ReadOnly Property IsCustomSort() As Boolean
        Get
            Return m_isCustomSort
        End Get
    End Property


    Public Enum CustomFieldDataType_Enum
        Unknown = 0
        AutoNumber = 1
        Currency = 2
        DateField = 3
        Link = 4
        ListOfValues = 5
        MultilineText = 6
        Number = 7
        Separator = 8
        Text = 9
    End Enum
    Public ReadOnly Property CustomFieldDataType() As CustomFieldDataType_Enum
        Get
            Return m_customFieldDataType
        End Get
    End Property

#End Region

#Region "ConditionallyWrittenFields"
    Public ReadOnly Property CustomFieldTypeId() As Integer
        Get
            Return m_customFieldTypeId
        End Get
    End Property


    Public Property CustomFieldTypeName() As String
        Get
            Return m_customFieldTypeName
        End Get
        Set(ByVal value As String)
            ' Raised on every assignment, even one that repeats the current name;
            ' ModifiedCustomFieldTypeName reads it back.
            UpdateFlags.AddUpdateFlag(CustomFieldTypeConditionalFieldUpdateFlags_Enum.cfufCustomFieldTypeName)
            m_customFieldTypeName = value
        End Set
    End Property
    Friend ReadOnly Property ModifiedCustomFieldTypeName() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(CustomFieldTypeConditionalFieldUpdateFlags_Enum.cfufCustomFieldTypeName)
        End Get
    End Property
    Private Enum CustomFieldTypeConditionalFieldUpdateFlags_Enum
        cfufCustomFieldTypeName = 1
    End Enum

#End Region


#Region "For knowing which type the filter is relating to for the purposes of Xml Create"

    Friend Enum CustomFieldType_Enum
        'NOTE:  Do NOT renumber
        Account = 1
        Job = 2
        JobActivity = 3
        File = 4
        PurchaseOrder = 5
        Supplier = 6
        SerialNumber = 7
    End Enum


#End Region
End Class

Public Class CustomFieldValue
    Inherits JTObject

    Private m_customFieldTypeId As Integer
    Private m_customFieldTypeName As String
    Private m_fieldValue As String
    Private m_fieldValueId As System.Nullable(Of Integer)


    Friend Enum CustomFieldValueConditionalFieldUpdateFlags_Enum
        cfufFieldValue = 1
        cfufPostUltimate_CustomFieldValue = 2
    End Enum

    ''' <summary>
    ''' Every value setter sets this container's Modified to True, so a CustomFieldValue must be
    ''' constructed with a container before any setter is used.
    ''' </summary>
    Private m_customFieldValueContainer As CustomFieldValueContainer
    Private m_customFieldDataType As CustomFieldType.CustomFieldDataType_Enum
    Friend Function ModifiedFieldValue() As Boolean
        Return UpdateFlags.AreFlagsSet(CustomFieldValueConditionalFieldUpdateFlags_Enum.cfufFieldValue)
    End Function
    Friend Sub New(ByVal customFieldValueContainer_ As CustomFieldValueContainer, _
      ByVal id_ As Integer, ByVal name_ As String, ByVal customFieldDataTypeName_ As String)
        Me.m_customFieldTypeId = id_
        Me.m_customFieldTypeName = name_
        m_customFieldValueContainer = customFieldValueContainer_
        m_customFieldDataType = CustomFieldType.CustomFieldDataTypeFromDataTypeName(customFieldDataTypeName_)
    End Sub

    ''' <summary>
    ''' Fixed at construction through CustomFieldType.CustomFieldDataTypeFromDataTypeName, so it
    ''' shares that method's Unknown fallback.
    ''' </summary>
    Public ReadOnly Property CustomFieldDataType() As CustomFieldType.CustomFieldDataType_Enum
        Get
            Return m_customFieldDataType
        End Get
    End Property
    Public Property FieldValue() As String
        Get
            Return Me.m_fieldValue
        End Get
        Set(ByVal value As String)
            ' Setting the text clears the id: after FieldValueId = 5 and then FieldValue = "Red",
            ' FieldValueId is Nothing. Both the container and this value are marked modified.
            m_customFieldValueContainer.Modified = True
            UpdateFlags.AddUpdateFlag(CustomFieldValueConditionalFieldUpdateFlags_Enum.cfufFieldValue)
            Me.m_fieldValue = value
            Me.m_fieldValueId = Nothing
        End Set
    End Property
    Public Property FieldValueId() As System.Nullable(Of Integer)
        Get
            Return Me.m_fieldValueId
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            ' The reverse of FieldValue: assigning an id clears the text, so only the last one
            ' assigned survives.
            m_customFieldValueContainer.Modified = True
            UpdateFlags.AddUpdateFlag(CustomFieldValueConditionalFieldUpdateFlags_Enum.cfufFieldValue)
            Me.m_fieldValueId = value
            Me.m_fieldValue = Nothing
        End Set
    End Property
    ''' <summary>
    ''' The one path that keeps both an id and its text, while raising the same flag and container
    ''' mark as the public setters.
    ''' </summary>
    Friend Sub SetFieldIdAndValue(ByVal fieldValueId_ As System.Nullable(Of Integer), ByVal fieldValue_ As String)
        m_customFieldValueContainer.Modified = True
        UpdateFlags.AddUpdateFlag(CustomFieldValueConditionalFieldUpdateFlags_Enum.cfufFieldValue)
        Me.m_fieldValue = fieldValue_
        Me.m_fieldValueId = fieldValueId_
    End Sub

    Public ReadOnly Property CustomFieldTypeId() As Integer
        Get
            Return Me.m_customFieldTypeId
        End Get
    End Property
    ''' <summary>
    ''' Changes the type id without raising any update flag or touching the container.
    ''' </summary>
    Friend Sub SetCustomFieldTypeId(ByVal id_ As Integer)
        Me.m_customFieldTypeId = id_
    End Sub
    Public ReadOnly Property CustomFieldTypeName() As String
        Get
            Return Me.m_customFieldTypeName
        End Get
    End Property


End Class
