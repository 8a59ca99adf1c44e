''' <summary>
''' Describes one field on a form template by its id, name, custom sort flag and data type. The
''' constructor receives the data type as display text and maps it through
''' FormFieldDataTypeFromFormFieldDataTypeName to FormFieldDataType_Enum, keeping only the enum.
''' Only code in the same assembly can reset the id.
''' </summary>
Public Class FormTemplateField
    Inherits JTObject

#Region " Construction "

    ''' <summary>
    ''' Matches whole strings in Select Case; e.g. "Date" gives DateField and "List of Values" gives
    ''' SelectFromList, while "Dates", any other text or Nothing falls through to Unknown.
    ''' </summary>
    Friend Shared Function FormFieldDataTypeFromFormFieldDataTypeName(ByVal formFieldDataTypeName_ As String) As FormFieldDataType_Enum
        Select Case formFieldDataTypeName_
            Case "Auto-number"
                Return FormFieldDataType_Enum.AutoNumber
            Case "Checkbox"
                Return FormFieldDataType_Enum.CheckBox
            Case "Currency"
                Return FormFieldDataType_Enum.Currency
            Case "Date"
                Return FormFieldDataType_Enum.DateField
            Case "Link"
                Return FormFieldDataType_Enum.Link
            Case "List of Values"
                Return FormFieldDataType_Enum.SelectFromList
            Case "Multi-line Text"
                Return FormFieldDataType_Enum.MultilineText
            Case "Number"
                Return FormFieldDataType_Enum.Number
            Case "Text"
                Return FormFieldDataType_Enum.Text
            Case "Separator"
                Return FormFieldDataType_Enum.Separator
            Case Else
                Return FormFieldDataType_Enum.Unknown
        End Select
    End Function

    Friend Sub New(ByVal id_ As Integer, _
                   ByVal name_ As String, _
                   ByVal isCustomSort_ As Boolean, _
                   ByVal formFieldDataTypeName_ As String)
        m_formTemplateFieldId = id_
        m_formTemplateFieldName = name_
        m_isCustomSort = isCustomSort_
        ' Only the mapped enum is stored, so the original type text cannot be read back.
        m_formFieldDataType = FormFieldDataTypeFromFormFieldDataTypeName(formFieldDataTypeName_)
    End Sub

#End Region

    Private m_formTemplateFieldId As Integer
    Private m_formTemplateFieldName As String

    Private m_isCustomSort As Boolean
    Public ReadOnly Property IsCustomSort() As Boolean
        Get
            Return m_isCustomSort
        End Get
    End Property

    ''' <summary>
    ''' Unknown is the first member and so has the value 0, which is also the default for an unset
    ''' field of this type.
    ''' </summary>
    Public Enum FormFieldDataType_Enum
        Unknown
        AutoNumber
        CheckBox
        Currency
        DateField
        Link
        SelectFromList
        MultilineText
        Number
        Text
        Separator
    End Enum

    Private m_formFieldDataType As FormFieldDataType_Enum
    Public ReadOnly Property FormFieldDataType() As FormFieldDataType_Enum
        Get
            Return m_formFieldDataType
        End Get
    End Property


    Public ReadOnly Property FormTemplateFieldId() As Integer
        Get
            Return m_formTemplateFieldId
        End Get
    End Property

    Friend Sub SetFormTemplateFieldId(ByVal id_ As Integer)
        m_formTemplateFieldId = id_
    End Sub

    Public ReadOnly Property FormTemplateFieldName() As String
        Get
            Return m_formTemplateFieldName
        End Get
    End Property


End Class
