''' <summary>
''' Represents a value for a field on a job form.
''' </summary>
Public Class JobFormFieldValue
    Inherits JTObject

    Private m_jobFormFieldId As Integer
    Private m_jobFormFieldName As String
    Private m_fieldValue As String
    Private m_fieldValueId? As Integer
    ''' <summary>
    ''' Must not be Nothing, because every setter marks this container as modified. This lets the
    ''' container report changes without scanning its items.
    ''' </summary>
    Private m_jobFormFieldValueContainer As JobFormFieldValueContainer
    Private m_formFieldDataType As FormTemplateField.FormFieldDataType_Enum

    Friend Sub New(ByVal jobFormFieldValueContainer_ As JobFormFieldValueContainer, ByVal jobFormFieldId_ As Integer, ByVal jobFormFieldName_ As String, ByVal formFieldDataTypeName_ As String)
        m_jobFormFieldId = jobFormFieldId_
        m_jobFormFieldName = jobFormFieldName_
        m_jobFormFieldValueContainer = jobFormFieldValueContainer_
        m_formFieldDataType = FormTemplateField.FormFieldDataTypeFromFormFieldDataTypeName(formFieldDataTypeName_)
    End Sub

    Friend Enum JobFormFieldValueConditionalFieldUpdateFlags_Enum As Integer
        cfufValue = 1
    End Enum

    Friend ReadOnly Property ModifiedValue As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(JobFormFieldValueConditionalFieldUpdateFlags_Enum.cfufValue)
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the value of a field in a job form.
    ''' </summary>

    Public Property FieldValue() As String
        Get
            Return m_fieldValue
        End Get
        Set(ByVal value As String)
            ' Text and id are kept exclusive. Setting the text clears the id, so a previously
            ' selected item's id is never saved together with new text.
            m_jobFormFieldValueContainer.Modified = True
            Me.UpdateFlags.AddUpdateFlag(JobFormFieldValueConditionalFieldUpdateFlags_Enum.cfufValue)
            m_fieldValue = value
            m_fieldValueId = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Id of the value of a field in a job form.
    ''' This can be used to retrieve the Id of a selected item in a list of values.
    ''' </summary>
    Public Property FieldValueId() As Integer?
        Get
            Return m_fieldValueId
        End Get
        Set(value As Integer?)
            ' Setting the id clears the text. FieldValue then returns Nothing until the value is
            ' read back or set again.
            m_jobFormFieldValueContainer.Modified = True
            Me.UpdateFlags.AddUpdateFlag(JobFormFieldValueConditionalFieldUpdateFlags_Enum.cfufValue)
            m_fieldValueId = value
            m_fieldValue = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Sets the FieldValueId and FieldValue properties at the same time.
    ''' </summary>
    Public Sub SetFieldIdAndValue(ByVal fieldValueId_ As Integer?, ByVal fieldValue_ As String)
        ' Neither part is cleared here. Use this when both the id and its text are known, for
        ' example after choosing an item from a list of values.
        m_jobFormFieldValueContainer.Modified = True
        Me.UpdateFlags.AddUpdateFlag(JobFormFieldValueConditionalFieldUpdateFlags_Enum.cfufValue)
        m_fieldValue = fieldValue_
        m_fieldValueId = fieldValueId_
    End Sub

    ''' <summary>
    ''' Gets the data type of the job form field.
    ''' </summary>
    Public ReadOnly Property FormFieldDataType As FormTemplateField.FormFieldDataType_Enum
        Get
            Return m_formFieldDataType
        End Get
    End Property

    ''' <summary>
    ''' Gets the Id of the job form field.
    ''' </summary>
    Public ReadOnly Property JobFormFieldId As Integer
        Get
            Return m_jobFormFieldId
        End Get
    End Property
    ''' <summary>
    ''' If the container's id map has already been built, the item stays keyed by its old id.
    ''' </summary>
    Friend Sub SetJobFormFieldId(ByVal id_ As Integer)
        m_jobFormFieldId = id_
    End Sub

    ''' <summary>
    ''' Gets the name of the field in the job form.
    ''' May be Nothing if it was not queried.
    ''' </summary>
    Public ReadOnly Property JobFormFieldName As String
        Get
            Return m_jobFormFieldName
        End Get
    End Property
End Class
