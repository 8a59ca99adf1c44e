''' <summary>
''' A product as it is sold. Fields are assigned directly, so a product read from the server
''' starts out unmodified.
''' </summary>
Public Class SellProduct
    Inherits Product

    ''' <summary>
    ''' These four flags are set only by the constructor and have no setters, so they stay fixed for
    ''' the object's life.
    ''' </summary>
    Private m_printBarcode As Boolean
    Private m_isInventoried As Boolean
    Private m_isSerializable As Boolean
    Private m_isTaxable As Boolean

    Friend Sub New(ByVal productId_ As Integer, ByVal productName_ As String, ByVal productLineId_ As Integer, ByVal productLineName_ As String, _
                   ByVal productFamilyId_ As Integer, ByVal productFamilyName_ As String, ByVal isInventoried_ As Boolean, ByVal isSerialized_ As Boolean, _
                   ByVal isTaxable_ As Boolean, ByVal printBarcode_ As Boolean, ByVal variantCount_ As Integer, ByVal unitOfMeasureId_ As Integer, _
                   ByVal unitOfMeasureName_ As String, ByVal isInactive_ As Boolean)

        ' The base class takes the shared product values, including the variant count, unit of
        ' measure and inactive state; the four sell flags are kept here instead.
        MyBase.New(productId_, productName_, productLineId_, productLineName_, productFamilyId_, productFamilyName_, variantCount_, _
                    unitOfMeasureId_, unitOfMeasureName_, isInactive_)

        m_isInventoried = isInventoried_
        ' The isSerialized_ argument is what IsSerializable later returns.
        m_isSerializable = isSerialized_
        m_isTaxable = isTaxable_
        m_printBarcode = printBarcode_
    End Sub

    ''' <summary>
    ''' Like the three flags below, this is read-only, so a different value needs a new SellProduct.
    ''' </summary>
    Public ReadOnly Property PrintBarcode() As Boolean
        Get
            Return m_printBarcode
        End Get
    End Property

    Public ReadOnly Property IsSerializable() As Boolean
        Get
            Return m_isSerializable
        End Get
    End Property

    Public ReadOnly Property IsTaxable() As Boolean
        Get
            Return m_isTaxable
        End Get
    End Property

    Public ReadOnly Property IsInventoried() As Boolean
        Get
            Return m_isInventoried
        End Get
    End Property
End Class
