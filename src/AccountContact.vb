' Holds a contact belonging to an account, identified by a contact id and an account id, with its
' details kept in an Address object that tracks its own field changes. Change detection and flag
' clearing both reach into that address.
Option Strict On


''' <summary>
''' Represents a contact for a specific <see cref="Account">Account</see>
''' </summary>
Public Class AccountContact
   Inherits JTObject

   Friend ReadOnly Property Modified As Boolean
      Get
         ' True when the contact-level address bit is set; otherwise an absent address means no
         ' change, and a present one is asked whether any of its own fields changed.
         If UpdateFlags.AreAnyFlagsSet(CInt(AccountContactConditionalFieldUpdateFlags_Enum.cfufAddress)) Then
            Return True
         ElseIf m_address Is Nothing Then
            Return False
         Else
            Return Address.Modified
         End If
      End Get
   End Property

   Friend Sub ClearUpdateFlags()
      MyBase.ClearUpdateFlags()
      If Address IsNot Nothing Then
         Address.ClearUpdateFlags()
      End If
   End Sub

   ''' <summary>
   ''' Unlike the public constructors, takes the address as given, so Address is Nothing when
   ''' Nothing is passed here.
   ''' </summary>
   Friend Sub New(accountId_ As Int32, contactId_ As Int32, address_ As Address)
      m_accountId = accountId_
      m_contactId = contactId_
      m_address = address_
   End Sub

   Public Sub New(accountId_ As Int32)
      m_accountId = accountId_
      m_address = New Address()
   End Sub

   Public Sub New(contactId_ As Int32, accountId_ As Int32)
      m_contactId = contactId_
      m_accountId = accountId_
      m_address = New Address()
   End Sub

   Public Sub New()
      m_address = New Address()
   End Sub
   ''' <summary>
   ''' Returns the contact Id for the current <see cref="Account">Account</see>
   ''' </summary>
   Public ReadOnly Property ContactId As Int32
      Get
         Return m_contactId
      End Get
   End Property

   Friend Sub SetContactId(contactId_ As Int32)
      m_contactId = contactId_
   End Sub

   ''' <summary>
   ''' Returns the Address for the current <see cref="Account">Account</see>
   ''' </summary>
   Public ReadOnly Property Address As Address
      Get
         Return m_address
      End Get
   End Property

   Public ReadOnly Property AccountId() As Int32
      Get
         Return m_accountId
      End Get
   End Property

   Friend Sub SetAccountId(accountId_ As Int32)
      m_accountId = accountId_
   End Sub


   Private m_address As Address
   Private m_contactId As Int32
   Private m_accountId As Integer

   Friend Enum AccountContactConditionalFieldUpdateFlags_Enum
      cfufAddress = 1
   End Enum

End Class
