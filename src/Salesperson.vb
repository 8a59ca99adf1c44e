''' <summary>
''' Holds a salesperson's id, name, accounting id and inactive state. The name, accounting id and
''' inactive setters each record a bit in the inherited UpdateFlags, which the matching Modified
''' property reads back. The id constructor sets the id without a flag. The name constructor goes
''' through the SalespersonName setter, so a salesperson created by name starts with its name marked
''' modified.
''' </summary>
Public Class Salesperson
    Inherits JTObject

    '  Conditional fields
    Friend Enum SalespersonConditionalFieldUpdateFlags_Enum
        ''' <summary>
        ''' Distinct powers of two (1, 2, 4, 8), one bit per tracked field.
        ''' </summary>
        cfufSalespersonName = 1
        cfufAccountingId = 2
        cfufIsInactive = 4
        cfufPostUltimate_Salesperson = 8
    End Enum


    '  Properties
    Friend ReadOnly Property ModifiedAccountingId() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(SalespersonConditionalFieldUpdateFlags_Enum.cfufAccountingId)
        End Get
    End Property

    Friend ReadOnly Property ModifiedIsInactive() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(SalespersonConditionalFieldUpdateFlags_Enum.cfufIsInactive)
        End Get
    End Property


    '  Fields
    Private m_salespersonId As Integer
    Private m_salespersonName As String
    Private m_accountingId As String
    Private m_isInactive As Boolean


    'Constructor
    Public Sub New(ByVal salespersonId_ As Integer)
        ' Uses the Friend setter, so no flag is raised and the name stays Nothing.
        SetSalespersonId(salespersonId_)
    End Sub
    Public Sub New(ByVal salespersonName_ As String)
        ' Assigns through the property rather than the field, which is why ModifiedSalespersonName
        ' is True right after this constructor.
        SalespersonName = salespersonName_
    End Sub
    Public Property IsInactive() As Boolean
        Get
            Return m_isInactive
        End Get
        Set(ByVal value As Boolean)
            ' The flag is added even if the value is unchanged, so any assignment counts as a
            ' modification.
            UpdateFlags.AddUpdateFlag(SalespersonConditionalFieldUpdateFlags_Enum.cfufIsInactive)
            m_isInactive = value
        End Set
    End Property
    Public Property AccountingId() As String
        Get
            Return m_accountingId
        End Get
        Set(ByVal value As String)
            UpdateFlags.AddUpdateFlag(SalespersonConditionalFieldUpdateFlags_Enum.cfufAccountingId)
            m_accountingId = value
        End Set
    End Property

    Public ReadOnly Property SalespersonId() As Integer
        Get
            Return m_salespersonId
        End Get
    End Property

    ''' <summary>
    ''' Friend and unflagged, so changing the id is never tracked as a modification.
    ''' </summary>
    Friend Sub SetSalespersonId(ByVal id_ As Integer)
        m_salespersonId = id_
    End Sub
    Public Property SalespersonName() As String
        Get
            Return m_salespersonName
        End Get
        Set(ByVal value As String)
            UpdateFlags.AddUpdateFlag(SalespersonConditionalFieldUpdateFlags_Enum.cfufSalespersonName)
            m_salespersonName = value
        End Set
    End Property

    Friend ReadOnly Property ModifiedSalespersonName() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(SalespersonConditionalFieldUpdateFlags_Enum.cfufSalespersonName)
        End Get
    End Property

End Class
