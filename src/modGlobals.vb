''' <summary>
''' Holds small shared helpers for choosing between two values and for copying sequences into lists
''' or label dictionaries.
''' </summary>
Friend Module modGlobals

  ''' <summary>
  ''' Both values are evaluated before the call, unlike with the If operator, so NumberFilter's
  ''' MinValue.ToString runs even when MinValue is Nothing.
  ''' </summary>
  Public Function IIFG(Of T)(ByVal expression_ As Boolean, ByVal trueValue_ As T, ByVal falseValue_ As T) As T
    If expression_ Then
      Return trueValue_
    Else
      Return falseValue_
    End If
  End Function

  Public Function CreateListFromEnumeration(Of T)(ByVal enumeration_ As IEnumerable(Of T), _
      Optional ByVal returnNothingIfEnumerationIsNothing_ As Boolean = False) As List(Of T)

    If returnNothingIfEnumerationIsNothing_ And enumeration_ Is Nothing Then
      Return Nothing
    Else
      Dim l As New List(Of T)
      If enumeration_ IsNot Nothing Then
        For Each e As T In enumeration_
          l.Add(e)
        Next
      End If
      Return l
    End If
  End Function

  Public Function BuildDictionaryFromEnumeration(Of T)(ByVal ts_ As IEnumerable(Of T)) As Dictionary(Of T, String)
    Dim d As New Dictionary(Of T, String)
    For Each e As T In ts_
      ' A duplicate item throws from Dictionary.Add.
      d.Add(e, e.ToString)
    Next
    Return d
  End Function

End Module
