''' <summary>
''' Extends Product with four purchase switches: print barcode, serializable, taxable and
''' inventoried. The Friend constructor passes the shared product data to the Product base and sets
''' the four switches directly, with no update flags. Each Friend Set method changes one switch and
''' records that switch's bit in the inherited UpdateFlags. The public properties are read-only, so
''' code outside the assembly can read the switches but cannot change them.
''' </summary>
Public Class PurchaseProduct
    Inherits Product


    '  Conditional fields
    Friend Enum PurchaseProductConditionalFieldUpdateFlags_Enum
        ''' <summary>
        ''' Values start at 4, so this enum does not use bits 1 or 2. Each member is a distinct
        ''' power of two.
        ''' </summary>
        cfufPrintBarcode = 4
        cfufIsSerializable = 8
        cfufIsTaxable = 16
        cfufIsInventoried = 32
        cfufPostUltimate_Product = 64
    End Enum


    Private m_printBarcode As Boolean
    Private m_isInventoried As Boolean
    Private m_isSerializable As Boolean
    Private m_isTaxable As Boolean

    Friend Sub New(ByVal productId_ As Integer, ByVal productName_ As String, ByVal productLineId_ As Integer, ByVal productLineName_ As String, _
                   ByVal productFamilyId_ As Integer, ByVal productFamilyName_ As String, ByVal isInventoried_ As Boolean, ByVal isSerialized_ As Boolean, _
                   ByVal isTaxable_ As Boolean, ByVal printBarcode_ As Boolean, ByVal variantCount_ As Integer, ByVal unitOfMeasureId_ As Integer, _
                   ByVal unitOfMeasureName_ As String, ByVal isInactive_ As Boolean)

        MyBase.New(productId_, productName_, productLineId_, productLineName_, productFamilyId_, productFamilyName_, variantCount_, _
                    unitOfMeasureId_, unitOfMeasureName_, isInactive_)

        m_isInventoried = isInventoried_
        ' The isSerialized_ argument is stored as IsSerializable.
        m_isSerializable = isSerialized_
        m_isTaxable = isTaxable_
        m_printBarcode = printBarcode_
    End Sub
    Public ReadOnly Property PrintBarcode() As Boolean
        Get
            Return m_printBarcode
        End Get
    End Property
    ''' <summary>
    ''' The flag is added without comparing against the current value, so setting the same value
    ''' still marks it modified. The other Set methods here work the same way.
    ''' </summary>
    Friend Sub SetPrintBarcode(ByVal value_ As Boolean)
        UpdateFlags.AddUpdateFlag(PurchaseProductConditionalFieldUpdateFlags_Enum.cfufPrintBarcode)
        m_printBarcode = value_
    End Sub
    Public ReadOnly Property IsSerializable() As Boolean
        Get
            Return m_isSerializable
        End Get
    End Property
    Friend Sub SetIsSerializable(ByVal value As Boolean)
        UpdateFlags.AddUpdateFlag(PurchaseProductConditionalFieldUpdateFlags_Enum.cfufIsSerializable)
        m_isSerializable = value
    End Sub
    Public ReadOnly Property IsTaxable() As Boolean
        Get
            Return m_isTaxable
        End Get
    End Property
    Friend Sub SetIsTaxable(ByVal value As Boolean)
        UpdateFlags.AddUpdateFlag(PurchaseProductConditionalFieldUpdateFlags_Enum.cfufIsTaxable)
        m_isTaxable = value
    End Sub
    Public ReadOnly Property IsInventoried() As Boolean
        Get
            Return m_isInventoried
        End Get
    End Property
    Friend Sub SetIsInventoried(ByVal isInventoried_ As Boolean)
        UpdateFlags.AddUpdateFlag(PurchaseProductConditionalFieldUpdateFlags_Enum.cfufIsInventoried)
        m_isInventoried = isInventoried_
    End Sub
End Class
