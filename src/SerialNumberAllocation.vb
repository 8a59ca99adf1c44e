''' <summary>
''' Allocates a quantity of one serial number to a job activity, identifying the serial number
''' either by a nullable id or by name. Every public constructor passes through the Friend one. That
''' constructor hands the variant, job and activity data to PurchaseProductVariantAllocation with
''' Nothing as the first argument and keeps the serial number id and name in this class.
''' </summary>
Public Class SerialNumberAllocation
    Inherits PurchaseProductVariantAllocation

    Private m_serialNumberId As Integer?
    Private m_serialNumberName As String

    Friend Sub New(ByVal snId_ As Integer?, ByVal snName_ As String, ByVal pvId_ As Integer, ByVal pvName_ As String, _
                   ByVal jobId_ As Integer, ByVal jobName_ As String, ByVal jaId_ As Integer, ByVal atId_ As Integer, ByVal atName_ As String, _
                   ByVal quantity_ As Decimal)
        MyBase.New(Nothing, pvId_, pvName_, jobId_, jobName_, jaId_, atId_, atName_, quantity_)
        m_serialNumberId = snId_
        m_serialNumberName = snName_
    End Sub
    Public Sub New(ByVal jobActivityId_ As Integer, ByVal serialNumberId_ As Integer, ByVal quantity_ As Decimal)
        ' The variant, job and activity-type ids are given as 0 and their names as Nothing; only
        ' the activity id, serial number id and quantity are filled.
        Me.New(serialNumberId_, Nothing, 0, Nothing, 0, Nothing, jobActivityId_, 0, Nothing, quantity_)
    End Sub
    Public Sub New(ByVal jobActivityId_ As Integer, ByVal serialNumberName_ As String, ByVal quantity_ As Decimal)
        ' Names the serial number instead of giving its id, which stays Nothing.
        Me.New(Nothing, serialNumberName_, 0, Nothing, 0, Nothing, jobActivityId_, 0, Nothing, quantity_)
    End Sub
    Public Sub New(ByVal jobActivityId_ As Integer, ByVal serialNumberId_ As Integer)
        ' Same as the id-and-quantity constructor, with the quantity fixed at 0.
        Me.New(serialNumberId_, Nothing, 0, Nothing, 0, Nothing, jobActivityId_, 0, Nothing, 0)
    End Sub

    Friend Function GetNullableSerialNumberId() As Integer?
        Return m_serialNumberId
    End Function

    ''' <summary>
    ''' Turns a missing id into 0. Example: an allocation built by name reads SerialNumberId 0,
    ''' while GetNullableSerialNumberId returns Nothing, so use the latter to tell the two cases
    ''' apart.
    ''' </summary>
    Public ReadOnly Property SerialNumberId() As Integer
        Get
            Return m_serialNumberId.GetValueOrDefault(0)
        End Get
    End Property

    Public ReadOnly Property SerialNumberName() As String
        Get
            Return m_serialNumberName
        End Get
    End Property
End Class
