''' <summary>
''' Accumulates integer bit flags for an update, starting at zero. AddUpdateFlag ORs bits in, so
''' repeating a flag changes nothing; adding 1 then 4 gives 5. ClearUpdateFlags resets to zero, and
''' the two test methods pass the stored value to Connection's all-flags and any-flags checks.
''' </summary>
Friend Class UpdateFlags

	Enum UpdateFlagsConditionalFieldUpdateFlags_Enum
		cfufNone = 0
		cfufPostUltimate_HasUpdateFlags = 1
	End Enum

#Region " Class Constants "
#End Region

#Region " Class Member Declarations "

	Private m_updateFlags As Integer = 0
#End Region

#Region " Constructors "
#End Region

#Region " Methods "

	Friend Sub AddUpdateFlag(ByVal flag_ As Integer)
		m_updateFlags = m_updateFlags Or flag_
	End Sub

	Friend ReadOnly Property UpdateFlags() As Integer
		Get
			Return m_updateFlags
		End Get
	End Property

	Friend Sub ClearUpdateFlags()
		m_updateFlags = 0
	End Sub

	Friend Function AreFlagsSet(ByVal flagsToTestFor_ As Integer) As Boolean
		AreFlagsSet = Connection.AreAllFlagsSet(flagsToTestFor_, m_updateFlags)
	End Function

	Friend Function AreAnyFlagsSet(ByVal flagstToTestFor_ As Integer) As Boolean
		AreAnyFlagsSet = Connection.AreAnyFlagsSet(flagstToTestFor_, m_updateFlags)
	End Function

#End Region

End Class
