''' <summary>
''' JTObject that also carries a custom field value container. CustomFieldValues creates the
''' container on first read, or SetCustomFieldValues replaces it. ClearUpdateFlags resets the base
''' flags, then the container's flags only if a container exists.
''' </summary>
Public Class HasCustomFieldValues
    Inherits JTObject

#Region " Custom Fields "

    Private m_customFieldValues As CustomFieldValueContainer

    Public ReadOnly Property CustomFieldValues() As CustomFieldValueContainer
        Get
            If m_customFieldValues Is Nothing Then
                m_customFieldValues = New CustomFieldValueContainer
            End If
            Return m_customFieldValues
        End Get
    End Property

    Friend Sub SetCustomFieldValues(ByVal customFieldValues_ As CustomFieldValueContainer)
        m_customFieldValues = customFieldValues_
    End Sub
#End Region

    Friend Sub ClearUpdateFlags()
        MyBase.ClearUpdateFlags()
        If m_customFieldValues IsNot Nothing Then
            m_customFieldValues.ClearUpdateFlags()
        End If
    End Sub
End Class
