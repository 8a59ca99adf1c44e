' Pairs a contact id with an optional Address for a job's contact list. It has no change tracking,
' so JobContactContainer reports a change only when contacts are added or cleared, not when a
' contact inside it is edited.
Option Strict On

#If True Then
Public Class JobContact
	Private m_address As Address
	Private m_contactId As Integer

	Friend Sub New(ByVal contactId_ As Integer, ByVal address_ As Address)
		Me.ContactId = contactId_
		Me.Address = address_
	End Sub

       Public Sub New(ByVal contactId_ As Integer)
           m_contactId = contactId_
       End Sub

       Public Property ContactId() As Integer
           Get
               Return m_contactId
           End Get
           Set(ByVal Value As Integer)
               m_contactId = Value
           End Set
       End Property

       Public Property Address() As Address
           Get
               Return m_address
           End Get
           Set(ByVal Value As Address)
               m_address = Value
           End Set
       End Property
       
   End Class
#End If
