''' <summary>
''' Holds a product line's id and name together with the id and name of its product family. All four
''' values are set once by the Friend constructor and then only read. ModifiedName reports the
''' cfufName bit from the inherited UpdateFlags.
''' </summary>
Public Class ProductLine
    Inherits JTObject

    Private m_productLineId As Integer
    Private m_productLineName As String
    ''' <summary>
    ''' Family id and name are stored here as given and are not checked against any ProductFamily
    ''' object.
    ''' </summary>
    Private m_productFamilyId As Integer
    Private m_productFamilyName As String

    Friend Enum ProductLineConditionalFieldUpdateFlags_Enum
        cfufName = 1
        ''' <summary>
        ''' Value 2 is the bit right after cfufName, matching the pattern used in ProductFamily.
        ''' </summary>
        cfufPostUltimate_ProductLine = 2
    End Enum

    Friend Sub New(
        ByVal productLineId_ As Integer, _
        ByVal productLineName_ As String, _
        ByVal productFamilyId_ As Integer, _
        ByVal productFamilyName_ As String)
        m_productLineId = productLineId_
        m_productLineName = productLineName_
        m_productFamilyId = productFamilyId_
        m_productFamilyName = productFamilyName_
    End Sub

    Public ReadOnly Property ProductLineName() As String
        Get
            Return m_productLineName
        End Get
    End Property

    Public ReadOnly Property ProductLineId() As Integer
        Get
            Return m_productLineId
        End Get
    End Property

    Public ReadOnly Property ProductFamilyName() As String
        Get
            Return m_productFamilyName
        End Get
    End Property

    Public ReadOnly Property ProductFamilyId() As Integer
        Get
            Return m_productFamilyId
        End Get
    End Property

    Friend ReadOnly Property ModifiedName() As Boolean
        Get
            Return UpdateFlags.AreFlagsSet(ProductLineConditionalFieldUpdateFlags_Enum.cfufName)
        End Get
    End Property
End Class
