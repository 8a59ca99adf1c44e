' Reports a file transfer's progress as bytes so far, expected bytes and a status, and the choice
' of constructor fixes that status. The two-integer constructor gives TransferInProgress, the
' Boolean overload gives Cancelled when True, the Exception overload gives CompletedWithException,
' and the single-integer one sets both counts equal and gives CompletedSuccessfully. Status has no
' setter, while the byte counts and the exception can be changed later by Friend setters. A
' receiver can call Halt to set Halted for the transferring code to read.
Option Explicit On
Option Strict On

Public Class FileTransferProgressEvent

    Private m_halted As Boolean = False

    Private m_exception As Exception = Nothing 'not just cancelled for some other reason

    Private m_status As FileTransferEventProgressStatus_Enum = FileTransferEventProgressStatus_Enum.TransferInProgress


    Public Enum FileTransferEventProgressStatus_Enum
        TransferInProgress
        CompletedWithException
        CompletedSuccessfully
        Cancelled
    End Enum

    Friend Sub New(ByVal bytesSoFar_ As Integer, ByVal expectedBytes_ As Integer)
        m_bytesSoFar = bytesSoFar_
        m_expectedBytes = expectedBytes_
    End Sub
    Private m_expectedBytes As Integer
    Public ReadOnly Property ExpectedBytes() As Integer
        Get
            Return m_expectedBytes
        End Get
    End Property
    Friend Sub SetExpectedBytes(ByVal value As Integer)
        m_expectedBytes = value
    End Sub

    Private m_bytesSoFar As Integer
    Public ReadOnly Property BytesSoFar() As Integer
        Get
            Return m_bytesSoFar
        End Get
    End Property
    Friend Sub SetBytesSoFar(ByVal value As Integer)
        m_bytesSoFar = value
    End Sub

    Public ReadOnly Property Status() As FileTransferEventProgressStatus_Enum
        Get
            Return m_status
        End Get
    End Property


    Friend Sub SetException(ByVal exception_ As Exception)
        m_exception = exception_
    End Sub

    Public ReadOnly Property ExceptionObject() As Exception
        Get
            Return m_exception
        End Get
    End Property

    ''' <summary>
    ''' Only raises a flag; nothing here stops the transfer, so the code raising the event has to
    ''' check Halted.
    ''' </summary>
    Public Sub Halt()
        m_halted = True
    End Sub

    Public ReadOnly Property Halted() As Boolean
        Get
            Return m_halted
        End Get
    End Property
    Friend Sub New(ByVal bytesSoFar_ As Integer, ByVal expectedBytes_ As Integer, _
                   ByVal cancelled_ As Boolean)
        Me.New(bytesSoFar_, expectedBytes_)
        ' Passing False leaves the status at TransferInProgress.
        If cancelled_ Then
            m_status = FileTransferEventProgressStatus_Enum.Cancelled
        End If
    End Sub

    Friend Sub New(ByVal bytesSoFar_ As Integer, ByVal expectedBytes_ As Integer, _
                   ByVal exception_ As Exception)
        Me.New(bytesSoFar_, expectedBytes_)
        Me.m_exception = exception_
        m_status = FileTransferEventProgressStatus_Enum.CompletedWithException
    End Sub

    ''' <summary>
    ''' Example: New(500) gives BytesSoFar 500, ExpectedBytes 500 and CompletedSuccessfully.
    ''' </summary>
    Friend Sub New(ByVal totalBytes_ As Integer)
        Me.New(totalBytes_, totalBytes_)
        m_status = FileTransferEventProgressStatus_Enum.CompletedSuccessfully
    End Sub

End Class
