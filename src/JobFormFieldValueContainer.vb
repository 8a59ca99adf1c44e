Imports System
Imports System.Collections.Generic

''' <summary>
''' Represents a collection of JobFormFieldValue objects.
''' </summary>
Public Class JobFormFieldValueContainer
    Implements IEnumerable(Of JobFormFieldValue)

    ''' <summary>
    ''' Built lazily on the first lookup by id; Nothing means it has not been built yet. Add keeps
    ''' it in step once it exists, and Clear drops it.
    ''' </summary>
    Private m_mapById As Dictionary(Of Integer, JobFormFieldValue)
    Private m_list As New List(Of JobFormFieldValue)
    Private m_modified As Boolean

    ''' <summary>
    ''' Unlike JobPhaseContainer.Clear, this does not mark the container as modified.
    ''' </summary>
    Friend Sub Clear()
        m_list.Clear()
        If m_mapById IsNot Nothing Then
            m_mapById = Nothing
        End If
    End Sub

    Friend Property Modified As Boolean
        Get
            Return m_modified
        End Get
        Set(value As Boolean)
            m_modified = value
        End Set
    End Property

    Friend Sub ClearUpdateFlags()
        Modified = False
        For Each jobFormFieldValue As JobFormFieldValue In Me
            jobFormFieldValue.ClearUpdateFlags()
        Next
    End Sub

    Friend ReadOnly Property MapById As Dictionary(Of Integer, JobFormFieldValue)
        Get
            ' Rebuilt from the list. If two items share a JobFormFieldId, Dictionary.Add throws
            ' ArgumentException here.
            If m_mapById Is Nothing Then
                m_mapById = New Dictionary(Of Integer, JobFormFieldValue)
                For Each jobFormFieldValue As JobFormFieldValue In m_list
                    m_mapById.Add(jobFormFieldValue.JobFormFieldId, jobFormFieldValue)
                Next
            End If
            Return m_mapById
        End Get
    End Property

    ''' <summary>
    ''' Throws ArgumentOutOfRangeException unless 0 &lt;= index &lt; Count.
    ''' </summary>
    Public Function ItemAt(ByVal zeroBasedIndex_ As Integer) As JobFormFieldValue
        Return m_list(zeroBasedIndex_)
    End Function

    ''' <summary>
    ''' Returns the item with the given Id, or Nothing if there is no item with that Id.
    ''' </summary>
    ''' <param name="id_">The Id of the desired object.</param>
    Public Function Item(ByVal id_ As Integer) As JobFormFieldValue
        If MapById.ContainsKey(id_) Then
            Return MapById(id_)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the item with the given field name.
    ''' If there is no item with that name, it will either throw an exception or return Nothing depending on the value passed for exceptionIfNotThere_. The default is to return Nothing.
    ''' </summary>
    ''' <param name="name_">The name of the desired field value.</param>
    ''' <param name="exceptionIfNotThere_">Pass True to throw an exception if no such object exists, False to simply return Nothing. The default is False.</param>
    Public Function Item(ByVal name_ As String, Optional ByVal exceptionIfNotThere_ As Boolean = False) As JobFormFieldValue
        ' Linear scan that returns the first match. VB's = treats Nothing as equal to "", so
        ' passing "" matches the first item that has no name, such as those added by
        ' SetFieldValue.
        For Each fieldValue As JobFormFieldValue In Me
            If name_ = fieldValue.JobFormFieldName Then Return fieldValue
        Next
        If exceptionIfNotThere_ Then Throw New APIException(Nothing, "No such item (name=""" & name_ & """).", APIException.APIErrorCodes_Enum.NonExistentObject)
        Return Nothing
    End Function

    ''' <summary>
    ''' When the map exists, a duplicate id throws before the list is touched, which keeps the list
    ''' and map consistent. Without the map, the duplicate goes into the list and the throw comes
    ''' later, when the map is built.
    ''' </summary>
    Friend Function Add(ByVal t_ As JobFormFieldValue) As JobFormFieldValue
        If m_mapById IsNot Nothing Then
            m_mapById.Add(t_.JobFormFieldId, t_)
        End If
        m_list.Add(t_)
        ' Newly added values count as changes to be saved.
        Modified = True
        Return t_
    End Function

    Public Function ContainsItemWithId(ByVal id_ As Integer) As Boolean
        Return MapById.ContainsKey(id_)
    End Function

    ''' <summary>
    ''' Returns the number of items in the collection.
    ''' </summary>
    Public Function Count() As Integer
        Return m_list.Count
    End Function

#Region "IEnumerable"
    ''' <summary>
    ''' Enumerates the live list. Adding an item during enumeration throws
    ''' InvalidOperationException.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of JobFormFieldValue) Implements System.Collections.Generic.IEnumerable(Of JobFormFieldValue).GetEnumerator
        Return m_list.GetEnumerator
    End Function
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_list.GetEnumerator
    End Function
#End Region

    Friend Function AddJobFormFieldValue(ByVal jobFormFieldId_ As Integer, ByVal jobFormFieldName_ As String, ByVal formFIeldDataTypeName_ As String) As JobFormFieldValue
        Return Add(New JobFormFieldValue(Me, jobFormFieldId_, jobFormFieldName_, formFIeldDataTypeName_))
    End Function

    ''' <summary>
    ''' Sets the value in the job form field to be saved to the job when PutJobs is called.
    ''' </summary>
    ''' <param name="jobFormFieldId_">the Id of the job form field</param>
    ''' <param name="fieldValue_">the value to set in the field</param>
    Public Sub SetFieldValue(ByVal jobFormFieldId_ As Integer, ByVal fieldValue_ As String)
        Dim jobFormFieldValue As JobFormFieldValue = Item(jobFormFieldId_)
        If jobFormFieldValue Is Nothing Then
            ' An unknown id gets a bare entry with no name or data type, so the value can still be
            ' saved but cannot be found by name.
            jobFormFieldValue = Add(New JobFormFieldValue(Me, jobFormFieldId_, Nothing, Nothing))
        End If
        jobFormFieldValue.FieldValue = fieldValue_
    End Sub

    ''' <summary>
    ''' Sets the value in the job form to be saved to the job when PutJobs is called.
    ''' </summary>
    ''' <param name="jobFormFieldId_">the Id of the job form field</param>
    ''' <param name="fieldValueId_">the Id of the value to set in the field</param>
    Public Sub SetFieldValueId(ByVal jobFormFieldId_ As Integer, ByVal fieldValueId_ As Integer?)
        Dim jobFormFieldValue As JobFormFieldValue = Item(jobFormFieldId_)
        If jobFormFieldValue Is Nothing Then
            jobFormFieldValue = Add(New JobFormFieldValue(Me, jobFormFieldId_, Nothing, Nothing))
        End If
        jobFormFieldValue.FieldValueId = fieldValueId_
    End Sub

    ''' <summary>
    ''' Gets the current field value in the job form.
    ''' </summary>
    ''' <param name="jobFormFieldId_">the Id of the job form field to be retrieved</param>
    ''' <returns>The name of the item with the given Id, or the empty string if there is no item with that Id or if the value is not set.</returns>
    Public Function GetFieldValue(ByVal jobFormFieldId_ As Integer) As String
        Dim jobFormFieldValue As JobFormFieldValue = Item(jobFormFieldId_)
        If jobFormFieldValue Is Nothing Then
            ' Only a missing field yields "". A present field whose value is unset returns
            ' Nothing, which VB's = treats as equal to "".
            Return ""
        End If
        Return jobFormFieldValue.FieldValue
    End Function

    ''' <summary>
    ''' Gets the current field value in the job form.
    ''' </summary>
    ''' <param name="jobFormFieldName_">The name of the job form field to be retrieved.</param>
    ''' <returns>The name of the item with the given name, or the empty string if there is no such item or if the value is not set.</returns>
    Public Function GetFieldValue(ByVal jobFormFieldName_ As String) As String
        Dim jobFormFieldValue As JobFormFieldValue = Item(jobFormFieldName_)
        If jobFormFieldValue Is Nothing Then
            Return ""
        End If
        Return jobFormFieldValue.FieldValue
    End Function

End Class
