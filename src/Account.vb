' Models an account whose setters record a bit in the inherited UpdateFlags, and whose Friend
' Modified* properties read those bits back; the nested Address and the default job template
' container keep flags of their own, which ClearUpdateFlags resets along with the account's.
' AccountFilter collects status, text, list-of-values and account custom field criteria for a
' search, and AccountCustomFieldType adds nothing to CustomFieldType beyond its place in the type
' hierarchy.
Option Strict On

Imports System.Collections.Generic

''' <summary>
''' Extension of <see cref="CustomFieldType">CustomFieldType</see> for account custom field types.  Used with <see cref="CustomFieldType.CustomFieldType_Enum.Account">CustomFieldType.CustomFieldType_Enum.Account</see> <see cref="CustomFieldValue">CustomFieldValue</see>s.
''' </summary>
''' <remarks>
''' No additional fields are needed at this time.
''' </remarks>
Public Class AccountCustomFieldType
   Inherits CustomFieldType
   ''' <summary>
   ''' Every argument goes unchanged to the CustomFieldType constructor; being Friend, instances can
   ''' only be created inside this assembly.
   ''' </summary>
   Friend Sub New(id_ As Int32, name_ As String, isInactive_ As Boolean, isCustomSort_ As Boolean, customFieldDataTypeName_ As String)
      MyBase.New(id_, name_, isInactive_, isCustomSort_, customFieldDataTypeName_)
   End Sub
End Class

''' <summary>
''' An account: a customer with address, salesperson, notes, default job templates and custom
''' field values. Each setter marks its own bit so only changed fields are sent.
''' </summary>
Public Class Account
   Inherits HasCustomFieldValues

   ''' <summary>
   ''' Values 1 and 2 are the only ones AccountStatusStringFromId and the AccountFilter constructor
   ''' accept; any other integer cast to this enum makes both of them throw.
   ''' </summary>
   Public Enum AccountStatusType_Enum
      Active = 1
      Inactive = 2
   End Enum

   ''' <summary>
   ''' The status text the server uses in account status filters.
   ''' </summary>
   Friend Shared Function AccountStatusStringFromId(ByVal accountStatus_ As AccountStatusType_Enum) As String
      ' For example AccountStatusType_Enum.Inactive (2) returns "Inactive", while a value such as
      ' CType(3, AccountStatusType_Enum) reaches Case Else and throws a plain Exception naming the
      ' value.
      Select Case accountStatus_
         Case AccountStatusType_Enum.Active : Return "Active"
         Case AccountStatusType_Enum.Inactive : Return "Inactive"
         Case Else : Throw New Exception("Unknown Account Status, " & accountStatus_.ToString() & "!!!")
      End Select
   End Function

   ''' <summary>
   ''' Each value is a distinct power of two, so bits never overlap: changing Notes and Address
   ''' marks 4 and 8, together 12, and each can still be tested alone.
   ''' </summary>
   Friend Enum AccountConditionalFieldUpdateFlags_Enum
      cfufAccountName = 1
      cfufAccountingId = 2
      cfufNotes = 4
      cfufAddress = 8
      cfufIsInactive = 16
      cfufSalesperson = 32
   End Enum

   Private m_accountId As Integer
   Private m_accountName As String
   Private m_accountingId As String
   Private m_notes As String
   Private m_address As Address
   Private m_isInactive As Boolean
   Private m_salespersonId As Integer?
   Private m_salespersonName As String
   ''' <summary>
   ''' Created with the object, so DefaultJobTemplates never returns Nothing and ClearUpdateFlags
   ''' can call into it without a null check.
   ''' </summary>
   Private m_defaultJobTemplates As New DefaultJobTemplateContainer()

   ''' <summary>
   ''' Sets the id without flags, to refer to an existing account.
   ''' </summary>
   Public Sub New(ByVal accountId_ As Integer)
      ' Every other field stays Nothing or False and unflagged, so an update built from this
      ' object carries only the properties the caller assigns afterwards.
      SetAccountId(accountId_)
   End Sub

   ''' <summary>
   ''' Uses the setter, so a new account's name is flagged.
   ''' </summary>
   Public Sub New(ByVal accountName_ As String)
      ' The id stays 0 here until SetAccountId assigns one.
      AccountName = accountName_
   End Sub

   ''' <summary>
   ''' Shadows, like Job: also clears the address and the default job templates.
   ''' </summary>
   Friend Shadows Sub ClearUpdateFlags()
      ' All three steps are needed: without the last two an edited address or template set would
      ' still report changes after the account is cleared. Because this Shadows rather than
      ' Overrides, a call through a variable typed as the base class runs only the base version
      ' and leaves the address and templates flagged.
      MyBase.ClearUpdateFlags()
      ' Neither public constructor sets an address, so it is Nothing until assigned.
      If Address IsNot Nothing Then Address.ClearUpdateFlags()
      m_defaultJobTemplates.ClearUpdateFlags()
   End Sub

   Public ReadOnly Property AccountId As Integer
      Get
         Return m_accountId
      End Get
   End Property

   ''' <summary>
   ''' Friend and flag-free, so code in this assembly can record an id without AccountId ever
   ''' counting as a changed field.
   ''' </summary>
   Friend Sub SetAccountId(ByVal id_ As Integer)
      m_accountId = id_
   End Sub

   Public Property AccountName As String
      Get
         Return m_accountName
      End Get
      Set(value As String)
         ' The bit is set even when the new value equals the old one or is Nothing, so any
         ' assignment counts as a change; every setter in this class behaves the same way.
         UpdateFlags.AddUpdateFlag(AccountConditionalFieldUpdateFlags_Enum.cfufAccountName)
         m_accountName = value
      End Set
   End Property

   ''' <summary>
   ''' Tests only the cfufAccountName bit; the other single-field Modified* properties here follow
   ''' the same pattern with their own bits.
   ''' </summary>
   Friend ReadOnly Property ModifiedAccountName As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(AccountConditionalFieldUpdateFlags_Enum.cfufAccountName)
      End Get
   End Property

   Public Property AccountingId As String
      Get
         Return m_accountingId
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(AccountConditionalFieldUpdateFlags_Enum.cfufAccountingId)
         m_accountingId = value
      End Set
   End Property

   Friend ReadOnly Property ModifiedAccountingId As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(AccountConditionalFieldUpdateFlags_Enum.cfufAccountingId)
      End Get
   End Property

   Public Property Notes As String
      Get
         Return m_notes
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(AccountConditionalFieldUpdateFlags_Enum.cfufNotes)
         m_notes = value
      End Set
   End Property

   Friend ReadOnly Property ModifiedNotes As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(AccountConditionalFieldUpdateFlags_Enum.cfufNotes)
      End Get
   End Property

   Public Property Address As Address
      Get
         Return m_address
      End Get
      Set(value As Address)
         UpdateFlags.AddUpdateFlag(AccountConditionalFieldUpdateFlags_Enum.cfufAddress)
         m_address = value
      End Set
   End Property

   Friend ReadOnly Property ModifiedAddress As Boolean
      Get
         ' This bit means the Address reference itself was replaced through the setter.
         If UpdateFlags.AreFlagsSet(AccountConditionalFieldUpdateFlags_Enum.cfufAddress) Then Return True
         ' With no address there is nothing nested to inspect, so an unset, unreplaced address
         ' reports no change.
         If Address Is Nothing Then Return False
         ' Covers edits made in place: acct.Address.City = "X" sets the address's city bit, so
         ' Address.Modified is True and this returns True though the account's own cfufAddress bit
         ' was never set.
         Return Address.Modified
      End Get
   End Property

   Public Property IsInactive As Boolean
      Get
         Return m_isInactive
      End Get
      Set(value As Boolean)
         UpdateFlags.AddUpdateFlag(AccountConditionalFieldUpdateFlags_Enum.cfufIsInactive)
         m_isInactive = value
      End Set
   End Property

   Friend ReadOnly Property ModifiedIsInactive As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(AccountConditionalFieldUpdateFlags_Enum.cfufIsInactive)
      End Get
   End Property

   ''' <summary>
   ''' Setting the name also sets the id to Nothing, as on Job.
   ''' </summary>
   Public Property SalespersonName As String
      Get
         Return m_salespersonName
      End Get
      Set(value As String)
         SetSalesperson(Nothing, value)
      End Set
   End Property

   Public Property SalespersonId As Integer?
      Get
         Return m_salespersonId
      End Get
      Set(value As Integer?)
         ' Setting the id discards any stored name, mirroring SalespersonName, so after either
         ' public setter at most one of the two is non-Nothing.
         SetSalesperson(value, Nothing)
      End Set
   End Property

   ''' <summary>
   ''' Friend entry point that can store an id and a name together; in every case the single
   ''' cfufSalesperson bit covers both fields, so the flags cannot tell which of the two was
   ''' assigned.
   ''' </summary>
   Friend Sub SetSalesperson(ByVal salespersonId_ As Integer?, ByVal salespersonName_ As String)
      UpdateFlags.AddUpdateFlag(AccountConditionalFieldUpdateFlags_Enum.cfufSalesperson)
      m_salespersonId = salespersonId_
      m_salespersonName = salespersonName_
   End Sub

   Friend ReadOnly Property ModifiedSalesperson As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(AccountConditionalFieldUpdateFlags_Enum.cfufSalesperson)
      End Get
   End Property

   Public ReadOnly Property DefaultJobTemplates As DefaultJobTemplateContainer
      Get
         Return m_defaultJobTemplates
      End Get
   End Property

   ''' <summary>
   ''' The default job template of a process; Nothing when the account has none for it.
   ''' </summary>
   Default Public Property Item(ByVal processId_ As Integer) As JobTemplate
      Get
         ' Delegates to the container's default indexer, so lookups and assignments by process id
         ' follow DefaultJobTemplateContainer's rules; no bit is set on the account itself.
         Return m_defaultJobTemplates(processId_)
      End Get
      Set(value As JobTemplate)
         m_defaultJobTemplates(processId_) = value
      End Set
   End Property

End Class

''' <summary>
''' Specifies criteria for a search of <see cref="Account">accounts</see>
''' </summary>
Public Class AccountFilter

   ''' <summary>
   ''' Starts with no criteria of any kind, and ViewId stays Nothing.
   ''' </summary>
   Public Sub New()
   End Sub

   Public Sub New(accountStatusType_ As Account.AccountStatusType_Enum)
      ' Adds exactly one status filter, built with the same False first argument the
      ' AddAccountStatusFilter(status) overload uses, so both routes produce identical filters.
      Select Case accountStatusType_
         Case Account.AccountStatusType_Enum.Active
            AddAccountStatusFilter(New AccountStatusFilter(False, Account.AccountStatusType_Enum.Active))
         Case Account.AccountStatusType_Enum.Inactive
            AddAccountStatusFilter(New AccountStatusFilter(False, Account.AccountStatusType_Enum.Inactive))
         Case Else
            Throw New Exception("Unsupported AccountStatusType:  " & accountStatusType_.ToString())
      End Select
   End Sub

   Public Enum AccountTextFilterFields_Enum
      Name = 1
      Notes = 2
   End Enum

   Public Enum AccountListOfValuesFilterFields_Enum
      Salesperson = 1
   End Enum

   Private m_viewId As Int32?

   Public Property ViewId As Int32?
      Get
         Return m_viewId
      End Get
      Set(value As Int32?)
         m_viewId = value
      End Set
   End Property

   Private m_customFieldFilters As New CustomFieldFilters()
   ''' <summary>
   ''' Returns the filters held by the CustomFieldFilters object; in this class only
   ''' AddAccountCustomFieldFilter adds to it.
   ''' </summary>
   Friend ReadOnly Property CustomFieldFilters As List(Of CustomFieldFilter)
      Get
         Return m_customFieldFilters.CustomFieldFiltersRead
      End Get
   End Property

   Public Sub AddAccountCustomFieldFilter(customFieldId_ As Int32, filter_ As ICustomFieldFilter)
      ' Always passes CustomFieldType_Enum.Account, so every custom field filter added through
      ' this class is recorded as an account custom field.
      Me.m_customFieldFilters.AddCustomFieldFilter(customFieldId_, filter_, CustomFieldType.CustomFieldType_Enum.Account)
   End Sub


   Private m_accountStatusFilters As New List(Of AccountStatusFilter)
   ''' <summary>
   ''' No duplicate check: adding the same status twice stores two entries.
   ''' </summary>
   Public Sub AddAccountStatusFilter(accountStatusFilter_ As AccountStatusFilter)
      m_accountStatusFilters.Add(accountStatusFilter_)
   End Sub

   Public Sub AddAccountStatusFilter(accountStatusType_ As Account.AccountStatusType_Enum)
      m_accountStatusFilters.Add(New AccountStatusFilter(False, accountStatusType_))
   End Sub

   ''' <summary>
   ''' Returns the live list, not a copy, so code in the assembly that changes it changes this
   ''' filter; TextFilters and ListOfValuesFilters behave the same.
   ''' </summary>
   Friend ReadOnly Property AccountStatusFilters As List(Of AccountStatusFilter)
      Get
         Return m_accountStatusFilters
      End Get
   End Property

   Private m_textFilters As List(Of BuiltInTextFilter(Of AccountTextFilterFields_Enum)) = New List(Of BuiltInTextFilter(Of AccountTextFilterFields_Enum))
   Public Sub AddTextFilter(field_ As AccountTextFilterFields_Enum, textFilter_ As TextFilter)
      ' A Nothing filter is skipped without error, so optional criteria can be passed straight
      ' through and that field simply gets no text filter.
      If textFilter_ IsNot Nothing Then
         m_textFilters.Add(New BuiltInTextFilter(Of AccountTextFilterFields_Enum)(field_, textFilter_))
      End If
   End Sub
   Friend ReadOnly Property TextFilters As List(Of BuiltInTextFilter(Of AccountTextFilterFields_Enum))
      Get
         Return m_textFilters
      End Get
   End Property

   Private m_lovFilters As List(Of BuiltInListOfValuesFilter(Of AccountListOfValuesFilterFields_Enum)) = New List(Of BuiltInListOfValuesFilter(Of AccountListOfValuesFilterFields_Enum))
   Public Sub AddListOfValuesFilter(field_ As AccountListOfValuesFilterFields_Enum, listOfValuesFilter_ As ListOfValuesFilter)
      ' Same rule as text filters: Nothing adds nothing.
      If listOfValuesFilter_ IsNot Nothing Then
         m_lovFilters.Add(New BuiltInListOfValuesFilter(Of AccountListOfValuesFilterFields_Enum)(field_, listOfValuesFilter_))
      End If
   End Sub
   Friend ReadOnly Property ListOfValuesFilters As List(Of BuiltInListOfValuesFilter(Of AccountListOfValuesFilterFields_Enum))
      Get
         Return m_lovFilters
      End Get
   End Property


End Class
