' Wraps a list of JobContact together with a modified flag, which Job reads through Contacts and
' resets through ClearUpdateFlags. Adding a contact always sets the flag, while Clear sets it only
' when there was something to remove. Both the generic and non-generic enumerators come from the
' underlying list.
Option Strict On

Imports System.Collections.Generic
Imports System.Collections

#If True Then

Public Class JobContactContainer
	Implements IEnumerable(Of JobContact)

	Public Sub New()
           m_contacts = New List(Of JobContact)
	End Sub

	Friend Sub ClearUpdateFlags()
		m_modified = False
	End Sub

	Private m_modified As Boolean

	Friend ReadOnly Property Modified() As Boolean
		Get
			Return m_modified
		End Get
	End Property

	Private m_contacts As List(Of JobContact)

	Public Sub AddJobContact(ByVal jobContact_ As JobContact)
		' Entries are appended exactly as given, so the same contact can appear more than once.
		m_modified = True
		m_contacts.Add(jobContact_)
	End Sub

	Public Sub Clear()
		' Clearing an empty container leaves Modified unchanged.
		If Me.Count > 0 Then
			m_modified = True
			m_contacts.Clear()
		End If
	End Sub

	Public ReadOnly Property Count() As Integer
		Get
			Return m_contacts.Count
		End Get
	End Property

	Public Function GetEnumerator() As IEnumerator(Of JobContact) Implements IEnumerable(Of JobContact).GetEnumerator
		Return m_contacts.GetEnumerator
	End Function

	Public Function GetEnumerator1() As Collections.IEnumerator Implements IEnumerable.GetEnumerator
		Return m_contacts.GetEnumerator
	End Function

End Class

#End If
