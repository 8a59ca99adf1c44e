''' <summary>
''' A variant of a purchase product.
''' </summary>
Public Class PurchaseProductVariant
    Inherits ProductVariant

    ''' <summary>
    ''' Refers to an existing variant by its id.
    ''' </summary>
    Public Sub New(ByVal variantId_ As Integer)
        MyBase.New(variantId_, Nothing, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Names a variant by its product and attribute values, for a lookup by values.
    ''' </summary>
    Public Sub New(ByVal productId_ As Integer, ByVal productAttributeValues_ As IEnumerable(Of ProductAttributeValue))
        MyBase.New(productId_, productAttributeValues_)
    End Sub

    Friend Sub New(ByVal variantId_ As Integer, ByVal variantName_ As String, ByVal productId_ As Integer, ByVal productName_ As String)
        MyBase.New(variantId_, variantName_, productId_, productName_)
    End Sub

End Class
