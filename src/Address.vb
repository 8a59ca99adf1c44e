' Stores one set of contact and postal details as thirteen string fields, each with its own update
' bit so that only fields a caller assigned are reported as changed. Setters mark their bit before
' storing, the per-field Modified* properties test one bit each, and Modified tests all thirteen
' at once through the cfufAll mask. Objects that own an Address, such as Account and
' AccountContact, combine this Modified with their own flags and clear the address when they clear
' themselves.
Option Strict On
''' <summary>
''' Represents contact and address information
''' </summary>
Public Class Address
   Inherits JTObject

   ''' <summary>
   ''' Account.ModifiedAddress and AccountContact.Modified both fall back to this when their own
   ''' address bit is unset.
   ''' </summary>
   Friend ReadOnly Property Modified As Boolean
      Get
         ' True if any field bit is set: cfufAll is 8191, the sum 1 + 2 + ... + 4096 of all
         ' thirteen field bits, so it leaves out cfufPostUltimate_Address (8192).
         Return UpdateFlags.AreAnyFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufAll))
      End Get
   End Property

   ''' <summary>
   ''' Each per-field check tests exactly one bit; after setting City and Zip (bits 8 and 32)
   ''' ModifiedCity and ModifiedZip are True while ModifiedState stays False.
   ''' </summary>
   Friend ReadOnly Property ModifiedContactName As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufContactName))
      End Get
   End Property

   Friend ReadOnly Property ModifiedAddressLine1 As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufAddressLine1))
      End Get
   End Property

   Friend ReadOnly Property ModifiedAddressLine2 As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufAddressLine2))
      End Get
   End Property

   Friend ReadOnly Property ModifiedCity As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufCity))
      End Get
   End Property

   Friend ReadOnly Property ModifiedState As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufState))
      End Get
   End Property

   Friend ReadOnly Property ModifiedZip As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufZip))
      End Get
   End Property

   Friend ReadOnly Property ModifiedCountry As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufCountry))
      End Get
   End Property

   Friend ReadOnly Property ModifiedPhone As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufPhone))
      End Get
   End Property

   Friend ReadOnly Property ModifiedPhone2 As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufPhone2))
      End Get
   End Property

   Friend ReadOnly Property ModifiedCell As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufCell))
      End Get
   End Property

   Friend ReadOnly Property ModifiedFax As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufFax))
      End Get
   End Property

   Friend ReadOnly Property ModifiedEmail As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufEmail))
      End Get
   End Property

   Friend ReadOnly Property ModifiedNotes As Boolean
      Get
         Return UpdateFlags.AreFlagsSet(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufNotes))
      End Get
   End Property

   ''' <summary>
   ''' Assigns through the property setters rather than the fields, so all thirteen bits end up set
   ''' and a freshly built Address reports Modified, with every per-field check True, until
   ''' ClearUpdateFlags runs; passing Nothing for a field still flags it.
   ''' </summary>
   Friend Sub New(contactName_ As String, addressLine1_ As String, addressLine2_ As String, city_ As String, state_ As String, zip_ As String, country_ As String, phone_ As String, phone2_ As String, cell_ As String, fax_ As String, email_ As String, notes_ As String)
      ContactName = contactName_
      AddressLine1 = addressLine1_
      AddressLine2 = addressLine2_
      City = city_
      State = state_
      Zip = zip_
      Country = country_
      Phone = phone_
      Phone2 = phone2_
      Cell = cell_
      Fax = fax_
      Email = email_
      Notes = notes_
   End Sub

   ''' <summary>
   ''' Leaves every field Nothing and no bit set, so Modified is False until a property is assigned.
   ''' </summary>
   Public Sub New()
   End Sub

   ''' <summary>
   ''' Gets/sets the contact name for the address/contact information
   ''' </summary>
   Public Property ContactName As String
      Get
         Return m_contactName
      End Get
      Set(value As String)
         ' Flag first, then store: every setter here follows this order and flags even an
         ' unchanged or Nothing value, so any assignment marks the field for sending.
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufContactName))
         m_contactName = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets the street address of the address/contact information
   ''' </summary>
   Public Property AddressLine1 As String
      Get
         Return m_addressLine1
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufAddressLine1))
         m_addressLine1 = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets second line of the street address of the address/contact information
   ''' </summary>
   Public Property AddressLine2 As String
      Get
         Return m_addressLine2
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufAddressLine2))
         m_addressLine2 = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets the city of the address/contact information
   ''' </summary>
   Public Property City As String
      Get
         Return m_city
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufCity))
         m_city = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets the state of the address/contact information
   ''' </summary>
   Public Property State As String
      Get
         Return m_state
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufState))
         m_state = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets the zip code of the address/contact information
   ''' </summary>
   Public Property Zip As String
      Get
         Return m_zip
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufZip))
         m_zip = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets the country of the address/contact information
   ''' </summary>
   Public Property Country As String
      Get
         Return m_country
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufCountry))
         m_country = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets the phone number of the address/contact information
   ''' </summary>
   Public Property Phone As String
      Get
         Return m_phone
      End Get
      Set(value As String)
         ' Phone, Phone2, Cell and Fax are separate strings with independent bits 128, 256, 512
         ' and 1024, so replacing only the cell number marks 512 alone.
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufPhone))
         m_phone = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets the phone2 number of the address/contact information
   ''' </summary>
   Public Property Phone2 As String
      Get
         Return m_phone2
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufPhone2))
         m_phone2 = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets the cell number of the address/contact information
   ''' </summary>
   Public Property Cell As String
      Get
         Return m_cell
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufCell))
         m_cell = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets the fax number of the address/contact information
   ''' </summary>
   Public Property Fax As String
      Get
         Return m_fax
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufFax))
         m_fax = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets the email address of the address/contact information
   ''' </summary>
   Public Property Email As String
      Get
         Return m_email
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufEmail))
         m_email = value
      End Set
   End Property

   ''' <summary>
   ''' Gets/sets the notes for the address/contact information
   ''' </summary>
   Public Property Notes As String
      Get
         Return m_notes
      End Get
      Set(value As String)
         ' Address.Notes has its own bit, 4096, apart from Account.Notes; an account's
         ' ModifiedNotes ignores it, and it shows up only through the account's ModifiedAddress.
         UpdateFlags.AddUpdateFlag(CInt(AddressConditionalFieldUpdateFlags_Enum.cfufNotes))
         m_notes = value
      End Set
   End Property

   ''' <summary>
   ''' Backing fields hold Nothing until assigned; no setter trims, validates or limits length, so
   ''' the given string is stored exactly as passed.
   ''' </summary>
   Private m_contactName As String
   Private m_addressLine1 As String
   Private m_addressLine2 As String
   Private m_city As String
   Private m_state As String
   Private m_zip As String
   Private m_country As String
   Private m_phone As String
   Private m_phone2 As String
   Private m_cell As String
   Private m_fax As String
   Private m_email As String
   Private m_notes As String

   ''' <summary>
   ''' cfufAll equals the sum of the thirteen field bits (2^13 - 1 = 8191) and has to match them for
   ''' Modified to cover every field; cfufPostUltimate_Address is the next bit up and is outside
   ''' that mask.
   ''' </summary>
   Friend Enum AddressConditionalFieldUpdateFlags_Enum
      cfufContactName = 1
      cfufAddressLine1 = 2
      cfufAddressLine2 = 4
      cfufCity = 8
      cfufState = 16
      cfufZip = 32
      cfufCountry = 64
      cfufPhone = 128
      cfufPhone2 = 256
      cfufCell = 512
      cfufFax = 1024
      cfufEmail = 2048
      cfufNotes = 4096
      cfufAll = 8191
      cfufPostUltimate_Address = 8192
   End Enum

End Class
