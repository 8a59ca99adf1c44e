''' <summary>
''' Represents a job under an account, with a process, salesperson, address, notes, contacts and
''' phases, and inherits its custom field values from HasCustomFieldValues. The public setters
''' record change flags in UpdateFlags. The Modified properties let other code ask which fields
''' changed, and ModifiedAddress also checks the Address object's own Modified state, so an edit
''' inside the address counts as well. ClearUpdateFlags resets the job's own flags together with
''' those of its Address and Contacts. Ids, account and process names come in through Friend setters
''' that record no flag. The account/name/process constructor assigns JobName through its setter, so
''' the name flag starts out set.
''' </summary>
Public Class Job
    Inherits HasCustomFieldValues

    Private m_processId As Integer
    Private m_processName As String

    Private m_jobId As Integer
    Private m_jobName As String
    Private m_creationDate As DateTime
    Private m_salespersonName As String
    Private m_salespersonId As Integer?
    Private m_address As Address
    Private m_accountId As Integer
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, until SetAccountName replaces it.
    ''' </summary>
    Private m_accountName As String = ""
    Private m_notes As String
    ''' <summary>
    ''' Created together with the job, so Contacts is not Nothing unless SetContacts is given
    ''' Nothing.
    ''' </summary>
    Private m_contacts As New JobContactContainer
    ''' <summary>
    ''' Starts as Nothing, and replacing it through JobPhases records no change flag.
    ''' </summary>
    Private m_jobPhases As List(Of JobPhase)

    ''' <summary>
    ''' Private, so code outside this class can only build a Job through the public constructors.
    ''' </summary>
    Private Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Shadows rather than overrides, so this version runs only when the call is made through a
    ''' Job-typed reference; a call through a base-typed reference clears only the base flags.
    ''' </summary>
    Friend Shadows Sub ClearUpdateFlags()
        MyBase.ClearUpdateFlags()

        ' Both checks are needed because Address starts as Nothing and SetContacts can replace
        ' Contacts with Nothing.
        If Address IsNot Nothing Then Address.ClearUpdateFlags()
        If Contacts IsNot Nothing Then Contacts.ClearUpdateFlags()

    End Sub

    Friend ReadOnly Property ModifiedCreationDate() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(JobConditionalFieldUpdateFlags_Enum.cfufCreationDate)
        End Get
    End Property

    Friend ReadOnly Property ModifiedAddress() As Boolean
        Get
            ' The job's own flag is checked first because it covers replacing the whole Address;
            ' the nested check covers edits made inside the existing one.
            If UpdateFlags.AreFlagsSet(JobConditionalFieldUpdateFlags_Enum.cfufAddress) Then Return True
            If Address Is Nothing Then Return False
            Return Address.Modified
        End Get
    End Property

    Friend ReadOnly Property ModifiedNotes() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(JobConditionalFieldUpdateFlags_Enum.cfufNotes)
        End Get
    End Property

    Friend ReadOnly Property ModifiedSalesperson() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(JobConditionalFieldUpdateFlags_Enum.cfufSalesperson)
        End Get
    End Property

    ''' <summary>
    ''' we can hydrate based on this
    ''' </summary>
    ''' <param name="jobId_"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal jobId_ As Integer)

        m_jobId = jobId_
    End Sub

    ''' <summary>
    ''' the job's create method requires an acct id, name, and process id
    ''' </summary>
    ''' <param name="accountId_"></param>
    ''' <param name="jobName_"></param>
    ''' <param name="processId_"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal accountId_ As Integer, ByVal jobName_ As String, ByVal processId_ As Integer)
        MyBase.New()

        ' SetAccountId records no flag, while the JobName setter on the next line does.
        SetAccountId(accountId_)
        JobName = jobName_
        m_processId = processId_
    End Sub

    Public Property SalespersonName() As String
        Get
            Return m_salespersonName
        End Get
        Set(ByVal value As String)
            ' Passing Nothing for the id means that setting the name clears the id, and
            ' SalespersonId does the reverse. For example, SalespersonId = 5 followed by
            ' SalespersonName = "X" leaves the id as Nothing.
            SetSalesperson(Nothing, value)
        End Set
    End Property

    Public Property SalespersonId() As Integer?
        Get
            Return m_salespersonId
        End Get
        Set(ByVal value As Integer?)
            SetSalesperson(value, Nothing)
        End Set
    End Property

    Friend Sub SetSalesperson(ByVal salespersonId_ As Integer?, ByVal salespersonName_ As String)
        ' The flag is recorded before either value changes and regardless of what the values are.
        UpdateFlags.AddUpdateFlag(JobConditionalFieldUpdateFlags_Enum.cfufSalesperson)

        m_salespersonId = salespersonId_
        m_salespersonName = salespersonName_
    End Sub

    Public Property CreationDate() As DateTime
        Get
            Return m_creationDate
        End Get
        Set(ByVal value As DateTime)
            UpdateFlags.AddUpdateFlag(JobConditionalFieldUpdateFlags_Enum.cfufCreationDate)
            m_creationDate = value
        End Set
    End Property

    Public Property Address() As Address
        Get
            Return m_address
        End Get
        Set(ByVal value As Address)
            ' This flag covers only replacing the Address object; changes made inside it are
            ' reported by Address.Modified.
            UpdateFlags.AddUpdateFlag(JobConditionalFieldUpdateFlags_Enum.cfufAddress)
            m_address = value
        End Set
    End Property

    Public ReadOnly Property AccountId() As Integer
        Get
            Return m_accountId
        End Get
    End Property

    Friend Sub SetAccountId(ByVal value As Integer)
        m_accountId = value
    End Sub

    Public ReadOnly Property AccountName() As String
        Get
            Return m_accountName
        End Get
    End Property

    Friend Sub SetAccountName(ByVal value As String)
        m_accountName = value
    End Sub

    Public Property Notes() As String
        Get
            Return m_notes
        End Get
        Set(ByVal value As String)
            UpdateFlags.AddUpdateFlag(JobConditionalFieldUpdateFlags_Enum.cfufNotes)
            m_notes = value
        End Set
    End Property

    Public ReadOnly Property Contacts() As JobContactContainer
        Get
            Return m_contacts
        End Get
    End Property

    Friend Sub SetContacts(ByVal contacts_ As JobContactContainer)
        m_contacts = contacts_
    End Sub

    Public Property JobPhases() As List(Of JobPhase)
        Get
            Return m_jobPhases
        End Get
        Set(ByVal value As List(Of JobPhase))
            m_jobPhases = value
        End Set
    End Property

    Public ReadOnly Property JobId() As Integer
        Get
            Return m_jobId
        End Get
    End Property

    Friend Sub SetJobId(ByVal id_ As Integer)
        m_jobId = id_
    End Sub

    Public Property JobName() As String
        Get
            Return m_jobName
        End Get
        Set(ByVal value As String)
            UpdateFlags.AddUpdateFlag(JobConditionalFieldUpdateFlags_Enum.cfufJobName)
            m_jobName = value
        End Set
    End Property

    Friend ReadOnly Property ModifiedJobName() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(JobConditionalFieldUpdateFlags_Enum.cfufJobName)
        End Get
    End Property

    Public ReadOnly Property ProcessId() As Integer
        Get
            Return m_processId
        End Get
    End Property


    Friend Sub SetProcessId(ByVal processId_ As Integer)
        m_processId = processId_
    End Sub

    Public ReadOnly Property ProcessName() As String
        Get
            Return m_processName
        End Get
    End Property

    Friend Sub SetProcessName(ByVal processName_ As String)
        m_processName = processName_
    End Sub

    ''' <summary>
    ''' Distinct powers of two so several changed fields can be combined in one flag set.
    ''' </summary>
    Friend Enum JobConditionalFieldUpdateFlags_Enum As Integer
        cfufJobName = 1
        cfufCreationDate = 2
        cfufSalesperson = 4
        cfufAddress = 8
        cfufNotes = 16
        cfufPostUltimate_Job = 32
    End Enum

End Class
