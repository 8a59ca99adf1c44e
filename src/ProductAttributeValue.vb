''' <summary>
''' Holds one product attribute value as a read-only record: once built, no member changes it. The
''' Friend constructor fills every field. Each of the three public constructors fills only one kind
''' of key: an id, a type id with a value, or a type name with a value. Every field those public
''' forms skip keeps its default: 0, Nothing or False.
''' </summary>
Public Class ProductAttributeValue

    Private m_productAttributeValueId As Integer
    Private m_value As String
    Private m_description As String
    ''' <summary>
    ''' Nullable, so an unset sequence number stays apart from a real 0.
    ''' </summary>
    Private m_seqNum As System.Nullable(Of Integer)
    Private m_isInactive As Boolean
    Private m_productAttributeTypeId As Integer
    Private m_productAttributeTypeName As String

    Friend Sub New(ByVal productAttributeValueId_ As Integer, ByVal value_ As String, ByVal description_ As String, ByVal seqNum_ As System.Nullable(Of Integer), ByVal productAttributeTypeId_ As Integer, ByVal productAttributeTypeName_ As String, ByVal isInactive_ As Boolean)
        Me.m_productAttributeValueId = productAttributeValueId_
        Me.m_value = value_
        Me.m_description = description_
        Me.m_seqNum = seqNum_
        Me.m_productAttributeTypeId = productAttributeTypeId_
        Me.m_productAttributeTypeName = productAttributeTypeName_
        Me.m_isInactive = isInactive_
    End Sub

    ''' <summary>
    ''' Only the id is set, so Value, Description and both type fields stay Nothing or 0, and
    ''' IsInactive stays False.
    ''' </summary>
    Public Sub New(ByVal productAttributeValueId_ As Integer)
        m_productAttributeValueId = productAttributeValueId_
    End Sub

    ''' <summary>
    ''' Identifies the value by type id and text, so ProductAttributeValueId and
    ''' ProductAttributeTypeName stay 0 and Nothing.
    ''' </summary>
    Public Sub New(ByVal productAttributeTypeId_ As Integer, ByVal value_ As String)
        m_productAttributeTypeId = productAttributeTypeId_
        m_value = value_
    End Sub

    ''' <summary>
    ''' Same as the type-id form but keyed by type name, so ProductAttributeTypeId stays 0.
    ''' </summary>
    Public Sub New(ByVal productAttributeTypeName_ As String, ByVal value_ As String)
        m_productAttributeTypeName = productAttributeTypeName_
        m_value = value_
    End Sub

    Public ReadOnly Property ProductAttributeValueId() As Integer
        Get
            Return Me.m_productAttributeValueId
        End Get
    End Property

    Public ReadOnly Property Value() As String
        Get
            Return Me.m_value
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return Me.m_description
        End Get
    End Property

    Public ReadOnly Property SeqNum() As System.Nullable(Of Integer)
        Get
            Return m_seqNum
        End Get
    End Property

    Public ReadOnly Property ProductAttributeTypeId() As Integer
        Get
            Return Me.m_productAttributeTypeId
        End Get
    End Property

    Public ReadOnly Property ProductAttributeTypeName() As String
        Get
            Return Me.m_productAttributeTypeName
        End Get
    End Property

    Public ReadOnly Property IsInactive() As Boolean
        Get
            Return m_isInactive
        End Get
    End Property
End Class
