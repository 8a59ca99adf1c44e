''' <summary>
''' Models list-of-values filters: a set of chosen values plus an Invert switch and an optional none
''' choice, which can be turned into readable text and cloned. GenericListOfValuesFilter pairs
''' Invert with a values object of type L, creating an empty L when given Nothing, and
''' BuildDescription formats it using a lookup of display names. GenericListOfValuesFilterValues
''' keeps the values in a list and never includes none. GenericNullableListOfValuesFilterValues adds
''' a settable IncludeNone that DoIncludeNone reports. ListOfValuesFilterValues is the public
''' integer form, forwarding everything to an inner GenericNullableListOfValuesFilterValues(Of
''' Integer).
''' </summary>
Friend Class GenericListOfValuesFilter(Of V, L As {New, IGenericListOfValuesFilterValues(Of V), ICloneable})
    Inherits Filter

    Public Sub New(ByVal invert_ As Boolean, ByVal values_ As L)
        m_invert = invert_
        ' A missing values object becomes a new empty L, which the New constraint allows, so
        ' Values is never Nothing after construction.
        If values_ Is Nothing Then
            values_ = New L()
        End If
        m_values = values_
    End Sub

    Private m_invert As Boolean
    Public Property Invert() As Boolean
        Get
            Return m_invert
        End Get
        Set(ByVal value As Boolean)
            m_invert = value
        End Set
    End Property

    Private m_values As L
    Public ReadOnly Property Values() As L
        Get
            Return m_values
        End Get
    End Property

    ''' <summary>
    ''' Example: with Invert True, DoIncludeNone True, values {3,7}, lovValues_ mapping only 3 to
    ''' "Red" and fieldName_ "Color", the result is Color is not one of {[None],"Red","[id=7]"}.
    ''' Values missing from lovValues_ fall back to their id.
    ''' </summary>
    Public Function BuildDescription(ByVal fieldName_ As String, ByVal lovValues_ As Dictionary(Of V, String)) As String
        Dim valuesText As String = ""
        If Values.DoIncludeNone Then
            valuesText = "[None]"
        End If
        If Values.Values.Count > 0 Then
            For Each value As V In Values.Values
                ' A comma goes before every entry except the first one in the text, which may be a
                ' leading [None].
                If valuesText.Length > 0 Then
                    valuesText &= ","
                End If
                Dim formattedValue As String
                If lovValues_.ContainsKey(value) Then
                    formattedValue = lovValues_(value)
                Else
                    formattedValue = "[id=" & value.ToString() & "]"
                End If
                valuesText &= """" & formattedValue & """"
            Next
        End If
        Return fieldName_ & " is" & IIFG(Of String)(Invert, " not", "") & " one of {" & valuesText & "}"
    End Function

    ''' <summary>
    ''' The result of L's Clone is cast back to L, so L's Clone must return an L.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return New GenericListOfValuesFilter(Of V, L)(Invert, CType(Values.Clone, L))
    End Function
End Class

Friend Class GenericListOfValuesFilterValues(Of V)
    Implements IEnumerable(Of V), IGenericListOfValuesFilterValues(Of V)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies the items into its own list, so later changes to values_ do not affect this object;
    ''' Nothing gives an empty list.
    ''' </summary>
    Public Sub New(ByVal values_ As IEnumerable(Of V))
        If values_ IsNot Nothing Then
            For Each value As V In values_
                m_values.Add(value)
            Next
        End If
    End Sub

    Private m_values As New List(Of V)
    Public ReadOnly Property Values As List(Of V) Implements IGenericListOfValuesFilterValues(Of V).Values
        Get
            Return m_values
        End Get
    End Property

    ''' <summary>
    ''' Builds a copy of the list through the copying constructor, but the copy is always of the
    ''' base type; the nullable subclass overrides this to keep its type and IncludeNone.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        Return New GenericListOfValuesFilterValues(Of V)(Values)
    End Function

#Region "IEnumerable"
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of V) Implements System.Collections.Generic.IEnumerable(Of V).GetEnumerator
        Return m_values.GetEnumerator
    End Function
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_values.GetEnumerator
    End Function
#End Region

    ''' <summary>
    ''' The base type has no none option, so descriptions built from it never start with [None].
    ''' </summary>
    Friend Overridable Function DoIncludeNone() As Boolean Implements IGenericListOfValuesFilterValues(Of V).DoIncludeNone
        Return False
    End Function
End Class

Friend Class GenericNullableListOfValuesFilterValues(Of V)
    Inherits GenericListOfValuesFilterValues(Of V)

    Public Sub New(ByVal includeNone_ As Boolean)
        Me.New(includeNone_, Nothing)
    End Sub

    Public Sub New(ByVal includeNone_ As Boolean, ByVal values_ As IEnumerable(Of V))
        MyBase.New(values_)
        m_includeNone = includeNone_
    End Sub

    Public Sub New(ByVal values_ As IEnumerable(Of V))
        MyBase.New(values_)
        m_includeNone = False
    End Sub

    Private m_includeNone As Boolean
    Public Property IncludeNone As Boolean
        Get
            Return m_includeNone
        End Get
        Set(ByVal value As Boolean)
            m_includeNone = value
        End Set
    End Property
    ''' <summary>
    ''' Carries IncludeNone into the copy along with a fresh copy of the values.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return New GenericNullableListOfValuesFilterValues(Of V)(IncludeNone, Values)
    End Function

    Friend Overrides Function DoIncludeNone() As Boolean
        Return IncludeNone
    End Function
End Class

''' <summary>
''' Delegates storage and the none option to an inner generic object; its public New(), interface
''' and ICloneable let it serve as L in GenericListOfValuesFilter.
''' </summary>
Public Class ListOfValuesFilterValues
    Implements IEnumerable(Of Integer), IGenericListOfValuesFilterValues(Of Integer), ICloneable
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Integer) Implements System.Collections.Generic.IEnumerable(Of Integer).GetEnumerator
        Return m_genericNullableListOfValuesFilterValues.GetEnumerator
    End Function
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_genericNullableListOfValuesFilterValues.GetEnumerator1
    End Function

    Public Sub New()
        Me.New(False, Nothing)
    End Sub

    Public Sub New(ByVal includeNone_ As Boolean)
        Me.New(includeNone_, Nothing)
    End Sub

    Public Sub New(ByVal includeNone_ As Boolean, ByVal values_ As IEnumerable(Of Integer))
        m_genericNullableListOfValuesFilterValues = New GenericNullableListOfValuesFilterValues(Of Integer)(includeNone_, values_)
    End Sub

    Public Sub New(ByVal values_ As IEnumerable(Of Integer))
        Me.New(False, values_)
    End Sub

    Private m_genericNullableListOfValuesFilterValues As GenericNullableListOfValuesFilterValues(Of Integer)
    ''' <summary>
    ''' Returns the inner list itself, so edits through Values change this object's values directly.
    ''' </summary>
    Public ReadOnly Property Values As List(Of Integer) Implements IGenericListOfValuesFilterValues(Of Integer).Values
        Get
            Return m_genericNullableListOfValuesFilterValues.Values
        End Get
    End Property

    Friend Function DoIncludeNone() As Boolean Implements IGenericListOfValuesFilterValues(Of Integer).DoIncludeNone
        Return m_genericNullableListOfValuesFilterValues.DoIncludeNone
    End Function

    ''' <summary>
    ''' The clone keeps IncludeNone and gets its own copy of the integer list through the inner
    ''' constructor, so it is independent of this object.
    ''' </summary>
    Friend Overridable Function Clone() As Object Implements ICloneable.Clone
        Return New ListOfValuesFilterValues(DoIncludeNone, Values)
    End Function

    Public Property IncludeNone As Boolean
        Get
            Return m_genericNullableListOfValuesFilterValues.IncludeNone
        End Get
        Set(ByVal value As Boolean)
            m_genericNullableListOfValuesFilterValues.IncludeNone = value
        End Set
    End Property
End Class
