''' <summary>
''' Holds a product family's id and name, set once by the Friend constructor and then only read.
''' ModifiedName reports whether the cfufName bit is set in the UpdateFlags inherited from JTObject.
''' </summary>
Public Class ProductFamily
    Inherits JTObject

    Private m_productFamilyId As Integer
    Private m_productFamilyName As String

    Friend Enum ProductFamilyConditionalFieldUpdateFlags_Enum
        cfufName = 1
        ''' <summary>
        ''' Value 2 is the bit right after cfufName.
        ''' </summary>
        cfufPostUltimate_ProductFamily = 2
    End Enum

    Friend Sub New(ByVal productFamilyId_ As Integer, ByVal productFamilyName_ As String)
        m_productFamilyId = productFamilyId_
        m_productFamilyName = productFamilyName_
    End Sub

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
            Return UpdateFlags.AreFlagsSet(ProductFamilyConditionalFieldUpdateFlags_Enum.cfufName)
        End Get
    End Property
End Class
