''' <summary>
''' Describes a product variant that can be built in two ways. One constructor takes a product id
''' and a set of attribute values, which it copies into its own container. The other takes a variant
''' id and name with the owning product's id and name. ClearUpdateFlags resets the inherited flags
''' and then the container's Modified flag, so both report no change afterward.
''' </summary>
Public Class ProductVariant
    Inherits JTObject

    Private m_productVariantId As Integer
    Private m_productVariantName As String
    Friend m_productId As Integer
    Private m_productName As String

    ''' <summary>
    ''' Created with the object, so ProductAttributeValues is not Nothing unless this Friend field
    ''' is replaced.
    ''' </summary>
    Friend m_productAttributeValues As New ProductAttributeValueContainer

    Friend Enum ProductVariantConditionalFieldUpdateFlags_Enum
        cfufName = 1
        cfufPostUltimate_ProductAttributeVariant = 2
    End Enum

    ''' <summary>
    ''' Base flags are cleared first, then the container's Modified flag, which the constructor's
    ''' adds would otherwise leave set.
    ''' </summary>
    Friend Overloads Sub ClearUpdateFlags()
        MyBase.ClearUpdateFlags()
        If Not Me.ProductAttributeValues Is Nothing Then
            Me.ProductAttributeValues.ClearUpdateFlags()
        End If
    End Sub

    Friend Sub New(ByVal productId_ As Integer, ByVal productAttributeValues_ As IEnumerable(Of ProductAttributeValue))
        m_productId = productId_
        ' A Nothing sequence leaves the container empty. Each copied value goes through
        ' AddProductAttributeValue, so a variant built from a non-empty sequence starts with
        ' Modified set until ClearUpdateFlags runs. In this form the variant id stays 0 and both
        ' names stay Nothing.
        If Not productAttributeValues_ Is Nothing Then
            Dim productAttributeValue As ProductAttributeValue
            For Each productAttributeValue In productAttributeValues_
                Me.ProductAttributeValues.AddProductAttributeValue(productAttributeValue)
            Next
        End If
    End Sub

    Friend Sub New(ByVal productVariantId_ As Integer, ByVal productVariantName_ As String, ByVal productId_ As Integer, ByVal productName_ As String)
        m_productVariantId = productVariantId_
        m_productVariantName = productVariantName_
        m_productId = productId_
        m_productName = productName_
    End Sub

    Public ReadOnly Property ProductVariantId() As Integer
        Get
            ProductVariantId = m_productVariantId
        End Get
    End Property

    Public ReadOnly Property ProductId() As Integer
        Get
            Return m_productId
        End Get
    End Property

    Public ReadOnly Property ProductName() As String
        Get
            Return m_productName
        End Get
    End Property

    Public ReadOnly Property ProductVariantName() As String
        Get
            Return m_productVariantName
        End Get
    End Property

    Public ReadOnly Property ProductAttributeValues() As ProductAttributeValueContainer
        Get
            Return m_productAttributeValues
        End Get
    End Property
End Class
