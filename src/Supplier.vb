''' <summary>
''' Holds a supplier's name, address, optional tax rate, notes and inactive flag on top of
''' HasCustomFieldValues, and tracks which built-in fields the caller changed. Each public setter
''' adds a bit from SupplierConditionalFieldUpdateFlags_Enum to UpdateFlags, and the friend Modified
''' properties read those bits. ModifiedAddress also looks into the Address itself. The id is set
''' only by SetSupplierId, which raises no flag.
''' </summary>
Public Class Supplier
    Inherits HasCustomFieldValues

#Region " CLASS GLOBALS VAR "

    Private m_address As Address
    Private m_supplierId As Integer
    Private m_supplierName As String
    Private m_taxRate As Decimal?
    Private m_notes As String
    Private m_isInactive As Boolean

#End Region

#Region " FRIEND ENUMS "

    'These are the conditional fields for the builtInFieldValues.
    Friend Enum SupplierConditionalFieldUpdateFlags_Enum
        ''' <summary>
        ''' Distinct bits; changing the name and the notes together sets 1 Or 8 = 9.
        ''' </summary>
        cfufSupplierName = 1
        cfufAddress = 2
        cfufTaxRate = 4
        cfufNotes = 8
        cfufIsInactive = 16
    End Enum

#End Region

#Region " FRIEND READONLY PROPERTIES "

    Friend ReadOnly Property ModifiedAddress As Boolean
        Get
            ' A newly assigned Address counts as a change by itself. Otherwise the Address's own
            ' Modified decides, and with no Address the result is False.
            If Me.UpdateFlags.AreFlagsSet(SupplierConditionalFieldUpdateFlags_Enum.cfufAddress) Then Return True
            If Me.Address Is Nothing Then Return False
            Return Me.Address.Modified
        End Get
    End Property

    Friend ReadOnly Property ModifiedNotes As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(SupplierConditionalFieldUpdateFlags_Enum.cfufNotes)
        End Get
    End Property

#End Region

#Region " PUBLIC CONSTRUCTORS "
    Public Sub New(ByVal supplierName_ As String)
        ' Uses the setter, so a supplier built by name starts with its name flagged.
        Me.SupplierName = supplierName_
    End Sub

    Public Sub New(ByVal supplierId_ As Integer)
        ' Sets only the id, with no flags raised.
        Me.SetSupplierId(supplierId_)
    End Sub
#End Region

#Region " PUBLIC READONLY PROPERTIES "

    Public Property Address As Address
        Get
            Return m_address
        End Get
        Set(value As Address)
            Me.UpdateFlags.AddUpdateFlag(SupplierConditionalFieldUpdateFlags_Enum.cfufAddress)
            m_address = value
        End Set
    End Property

    Public Property Notes As String
        Get
            Return m_notes
        End Get
        Set(value As String)
            Me.UpdateFlags.AddUpdateFlag(SupplierConditionalFieldUpdateFlags_Enum.cfufNotes)
            m_notes = value
        End Set
    End Property

    Public ReadOnly Property SupplierId As Integer
        Get
            Return m_supplierId
        End Get
    End Property

    Friend Sub SetSupplierId(ByVal id_ As Integer)
        m_supplierId = id_
    End Sub

    Public Property SupplierName As String
        Get
            Return m_supplierName
        End Get
        Set(ByVal value As String)
            Me.UpdateFlags.AddUpdateFlag(SupplierConditionalFieldUpdateFlags_Enum.cfufSupplierName)
            m_supplierName = value
        End Set
    End Property

    Friend ReadOnly Property ModifiedSupplierName As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(SupplierConditionalFieldUpdateFlags_Enum.cfufSupplierName)
        End Get
    End Property

    Public Property TaxRate As Decimal?
        Get
            Return m_taxRate
        End Get
        Set(ByVal value As Decimal?)
            ' Assigning Nothing still raises the flag, so a cleared rate is reported as modified
            ' just like a new value.
            Me.UpdateFlags.AddUpdateFlag(SupplierConditionalFieldUpdateFlags_Enum.cfufTaxRate)
            m_taxRate = value
        End Set
    End Property

    Friend ReadOnly Property ModifiedTaxRate() As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(SupplierConditionalFieldUpdateFlags_Enum.cfufTaxRate)
        End Get
    End Property

    Public Property IsInactive As Boolean
        Get
            Return m_isInactive
        End Get
        Set(value As Boolean)
            Me.UpdateFlags.AddUpdateFlag(SupplierConditionalFieldUpdateFlags_Enum.cfufIsInactive)
            m_isInactive = value
        End Set
    End Property

    Friend ReadOnly Property ModifiedIsInactive() As Boolean
        Get
            Return Me.UpdateFlags.AreFlagsSet(SupplierConditionalFieldUpdateFlags_Enum.cfufIsInactive)
        End Get
    End Property

#End Region

#Region " PUBLIC FUNCTIONS "

    Public Overrides Function ToString() As String
        ' Returns Nothing for a supplier built by id and never named.
        Return Me.SupplierName
    End Function

#End Region

End Class
