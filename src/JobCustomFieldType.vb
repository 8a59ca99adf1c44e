' Describes a job custom field type. Beyond what CustomFieldType holds, it keeps a list of integer
' process ids that are copied in at construction and exposed through Processes.
Imports System.ComponentModel

''' <summary>
''' Represents a job custom field type.
''' </summary>
Public Class JobCustomFieldType
    Inherits CustomFieldType


    Private m_processes As List(Of Integer)

    Friend Sub New(ByVal id_ As Integer, ByVal name_ As String, ByVal isInactive_ As Boolean, ByVal isCustomSort_ As Boolean, ByVal customFieldDataTypeName_ As String, ByVal processes_ As IEnumerable(Of Integer))
        MyBase.New(id_, name_, isInactive_, isCustomSort_, customFieldDataTypeName_)
        m_processes = New List(Of Integer)
        ' A Nothing argument leaves the list empty rather than null, so Processes never returns
        ' Nothing.
        If processes_ IsNot Nothing Then
            m_processes.AddRange(processes_)
        End If
    End Sub

    Public ReadOnly Property Processes As IEnumerable(Of Integer)
        Get
            Return m_processes
        End Get
    End Property

End Class
