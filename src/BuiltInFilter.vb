' Pairs a field selector with a filter value; the field is fixed once constructed while the filter
' can be replaced through the Filter property.
Option Strict On

Friend Class BuiltInFilter(Of T_Field, T_Filter)

   Private m_field As T_Field
   Private m_filter As T_Filter
   Public Sub New(field_ As T_Field, dateFilter_ As T_Filter)
      m_field = field_
      m_filter = dateFilter_
   End Sub

   Public Property Filter As T_Filter
      Get
         Return m_filter
      End Get
      Set(value As T_Filter)
         m_filter = value
      End Set
   End Property

   Public ReadOnly Property Field As T_Field
      Get
         Return m_field
      End Get
   End Property
End Class
