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
   ''' Only code inside this library can create an account custom field type.
   ''' </summary>
   Friend Sub New(id_ As Int32, name_ As String, isInactive_ As Boolean, isCustomSort_ As Boolean, customFieldDataTypeName_ As String)
      MyBase.New(id_, name_, isInactive_, isCustomSort_, customFieldDataTypeName_)
   End Sub
End Class

''' <summary>
''' Specifies criteria for a search of <see cref="Account">accounts</see>
''' </summary>
Public Class AccountFilter

   Public Sub New()
   End Sub

   ''' <summary>
   ''' Only Active and Inactive are accepted; each adds one status filter built with False as its
   ''' first argument.
   ''' </summary>
   Public Sub New(accountStatusType_ As Account.AccountStatusType_Enum)
      Select Case accountStatusType_
         Case Account.AccountStatusType_Enum.Active
            AddAccountStatusFilter(New AccountStatusFilter(False, Account.AccountStatusType_Enum.Active))
         Case Account.AccountStatusType_Enum.Inactive
            AddAccountStatusFilter(New AccountStatusFilter(False, Account.AccountStatusType_Enum.Inactive))
         Case Else
            ' Any other status value stops construction with a general Exception.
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

   ''' <summary>
   ''' The filters are tagged with the Account custom field type when added, so account searches
   ''' only carry account custom fields.
   ''' </summary>
   Private m_customFieldFilters As New CustomFieldFilters()
   Friend ReadOnly Property CustomFieldFilters As List(Of CustomFieldFilter)
      Get
         Return m_customFieldFilters.Filters
      End Get
   End Property

   Public Sub AddAccountCustomFieldFilter(customFieldId_ As Int32, filter_ As ICustomFieldFilter)
      Me.m_customFieldFilters.AddCustomFieldFilter(customFieldId_, filter_, CustomFieldType.CustomFieldType_Enum.Account)
   End Sub


   Private m_accountStatusFilters As New List(Of AccountStatusFilter)
   Public Sub AddAccountStatusFilter(accountStatusFilter_ As AccountStatusFilter)
      m_accountStatusFilters.Add(accountStatusFilter_)
   End Sub

   ''' <summary>
   ''' Same as passing New AccountStatusFilter(False, accountStatusType_) to the other overload.
   ''' </summary>
   Public Sub AddAccountStatusFilter(accountStatusType_ As Account.AccountStatusType_Enum)
      m_accountStatusFilters.Add(New AccountStatusFilter(False, accountStatusType_))
   End Sub

   ''' <summary>
   ''' The filter list itself is returned, not a copy, so changes made through it reach this
   ''' filter.
   ''' </summary>
   Friend ReadOnly Property AccountStatusFilters As List(Of AccountStatusFilter)
      Get
         Return m_accountStatusFilters
      End Get
   End Property

   Private m_textFilters As List(Of BuiltInTextFilter(Of AccountTextFilterFields_Enum)) = New List(Of BuiltInTextFilter(Of AccountTextFilterFields_Enum))
   Public Sub AddTextFilter(field_ As AccountTextFilterFields_Enum, textFilter_ As TextFilter)
      ' A Nothing text filter is silently skipped, so nothing is recorded for that field.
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
      ' A Nothing list-of-values filter is silently skipped, as with text filters.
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
