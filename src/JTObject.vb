''' <summary>
''' Classes derived from this represent objects in JobTracker (such as customer and item).
''' </summary>
Public Class JTObject
    ''' <summary>
    ''' Each object owns its own flags; derived classes record their changed fields here.
    ''' </summary>
    Private m_updateFlags As New UpdateFlags()

    ''' <summary>
    ''' This is not overridable. Derived classes shadow it to also clear their containers, so the
    ''' derived version runs only when called through the derived type.
    ''' </summary>
    Friend Sub ClearUpdateFlags()
        Me.UpdateFlags.ClearUpdateFlags()
    End Sub

    Friend ReadOnly Property UpdateFlags As UpdateFlags
        Get
            Return m_updateFlags
        End Get
    End Property

End Class
