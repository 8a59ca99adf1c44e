' Defines an assignee with change-tracked name, description, inactive state and display color,
' plus a container holding assignees in insertion order. Ids and sequence numbers are written
' through Friend methods without flags. The container's list is the primary store; an id
' dictionary is built lazily on first lookup, Add keeps it in step once built, Clear discards it
' so it is rebuilt, and ClearUpdateFlags resets the container's Modified together with every
' assignee's bits.
Imports System.Collections.Generic
Public Class Assignee
   Inherits JTObject

   ''' <summary>
   ''' SetSeqNum and SetAssigneeId write their fields without flagging, so values filled in by the
   ''' assembly never appear as caller changes.
   ''' </summary>
   Friend Sub SetSeqNum(seqNum_ As Int32)
      m_seqNum = seqNum_
   End Sub

   Friend Sub SetAssigneeId(id_ As Int32)
      m_assigneeId = id_
   End Sub

   ''' <summary>
   ''' No bit is set, so the object reports nothing modified until a property is assigned.
   ''' </summary>
   Public Sub New(assigneeId_ As Int32)
      SetAssigneeId(assigneeId_)
   End Sub

   Public Sub New(assigneeName_ As String)
      ' The setter flags the name, so it counts as changed from the start; AssigneeId stays 0.
      AssigneeName = assigneeName_
   End Sub

   Public Property AssigneeName() As String
      Get
         Return m_assigneeName
      End Get
      Set(ByVal value As String)
         UpdateFlags.AddUpdateFlag(CInt(AssigneeConditionalFieldUpdateFlags_Enum.cfufAssigneeName))
         m_assigneeName = value
      End Set
   End Property

   Friend ReadOnly Property ModifiedAssigneeName As Boolean
      Get
         Return Me.UpdateFlags.AreFlagsSet(CInt(AssigneeConditionalFieldUpdateFlags_Enum.cfufAssigneeName))
      End Get
   End Property

   Friend ReadOnly Property ModifiedDescription As Boolean
      Get
         Return Me.UpdateFlags.AreFlagsSet(CInt(AssigneeConditionalFieldUpdateFlags_Enum.cfufDescription))
      End Get
   End Property

   Friend ReadOnly Property ModifiedIsInactive As Boolean
      Get
         Return Me.UpdateFlags.AreFlagsSet(CInt(AssigneeConditionalFieldUpdateFlags_Enum.cfufIsInactive))
      End Get
   End Property

   Friend ReadOnly Property ModifiedDisplayColor As Boolean
      Get
         Return Me.UpdateFlags.AreFlagsSet(CInt(AssigneeConditionalFieldUpdateFlags_Enum.cfufDisplayColor))
      End Get
   End Property

   Public Property Description As String
      Get
         Return m_description
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AssigneeConditionalFieldUpdateFlags_Enum.cfufDescription))
         m_description = value
      End Set
   End Property

   Public Property IsInactive As Boolean
      Get
         Return m_isInactive
      End Get
      Set(value As Boolean)
         UpdateFlags.AddUpdateFlag(CInt(AssigneeConditionalFieldUpdateFlags_Enum.cfufIsInactive))
         m_isInactive = value
      End Set
   End Property

   Public Property DisplayColor As String
      Get
         Return m_displayColor
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AssigneeConditionalFieldUpdateFlags_Enum.cfufDisplayColor))
         m_displayColor = value
      End Set
   End Property

   Public ReadOnly Property SeqNum As Int32
      Get
         Return m_seqNum
      End Get
   End Property

   Public ReadOnly Property AssigneeId As Int32
      Get
         Return m_assigneeId
      End Get
   End Property

 Private m_assigneeId As Int32
   Private m_assigneeName As String

   Private m_description As String
   Private m_isInactive As Boolean
   Private m_seqNum As Int32

   Private m_displayColor As String
   ''' <summary>
   ''' Bits 1, 2, 4 and 16 belong to the four settable properties; 8 is cfufPostUltimate_Assignee,
   ''' which no property here sets.
   ''' </summary>
   Friend Enum AssigneeConditionalFieldUpdateFlags_Enum
      cfufAssigneeName = 1
      cfufDescription = 2
      cfufIsInactive = 4
      cfufPostUltimate_Assignee = 8
      cfufDisplayColor = 16

   End Enum


End Class

Public Class AssigneeContainer
   Implements IEnumerable(Of Assignee)

   ''' <summary>
   ''' Dropping the dictionary rather than emptying it lets MapById rebuild it from the list on the
   ''' next lookup; Modified is left unchanged.
   ''' </summary>
   Friend Sub Clear()
      m_list.Clear()
      If m_mapById IsNot Nothing Then
         m_mapById = Nothing
      End If
   End Sub

   Friend ReadOnly Property MapById As Dictionary(Of Int32, Assignee)
      Get
         ' Built once from the list, then maintained by Add; Dictionary.Add throws
         ' ArgumentException if two assignees share an id, for example two made by the name
         ' constructor, both with id 0.
         If m_mapById Is Nothing Then
            m_mapById = New Dictionary(Of Int32, Assignee)
            For Each assignee_ As Assignee In m_list
               m_mapById.Add(assignee_.AssigneeId, assignee_)
            Next
         End If
         Return m_mapById
      End Get
   End Property

   Public Function ItemAt(zeroBasedIndex_ As Int32) As Assignee
      Return m_list(zeroBasedIndex_)
   End Function

   Public Function Item(id_ As Int32) As Assignee
      ' An unknown id returns Nothing instead of throwing; the first call may build the
      ' dictionary.
      If MapById.ContainsKey(id_) Then
         Return MapById(id_)
      Else
         Return Nothing
      End If
   End Function


   Public Function Item(name_ As String, Optional exceptionIfNotThere_ As Boolean = False) As Assignee
      ' Linear scan in list order returning the first equal name, so with duplicate names the
      ' earliest added wins.
      For Each a_ As Assignee In Me
         If name_ = a_.AssigneeName Then
            Return a_
         End If
      Next
      ' A miss throws APIException with NonExistentObject only when asked to; by default it
      ' returns Nothing.
      If exceptionIfNotThere_ Then
         Throw New APIException(Nothing, "No such item (name=""" & name_ & """).", APIException.APIErrorCodes_Enum.NonExistentObject)
      Else
         Return Nothing
      End If
   End Function

   ''' <summary>
   ''' Adds <paramref name="item_">item_</paramref> to this container.
   ''' </summary>
   ''' <returns>Returns <paramref name="item_">item_</paramref>.</returns>
   Friend Function Add(item_ As Assignee) As Assignee
      ' Updates the dictionary only if it has been built, otherwise the next MapById read includes
      ' this item from the list. A duplicate id throws here before the list is touched, leaving
      ' both stores unchanged.
      If m_mapById Is Nothing = False Then
         m_mapById.Add(item_.AssigneeId, item_)
      End If
      m_list.Add(item_)
      Modified = True
      Return item_
   End Function

   Public Sub New()
      m_list = New List(Of Assignee)()
   End Sub

   Public Function ContainsItemWithId(id_ As Int32) As Boolean
      Return MapById.ContainsKey(id_)
   End Function

   Private m_mapById As Dictionary(Of Int32, Assignee)
   Private m_list As List(Of Assignee)
   Public Function Count() As Int32
      Return m_list.Count
   End Function
   ''' <summary>
   ''' Gets the enumerator
   ''' </summary>
   ''' <returns>Returns the list's enumerator.</returns>
   Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Assignee) Implements System.Collections.Generic.IEnumerable(Of Assignee).GetEnumerator
      Return m_list.GetEnumerator()
   End Function

   ''' <summary>
   ''' Gets the enumerator
   ''' </summary>
   ''' <returns>Returns the list's enumerator.</returns>
   Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Return m_list.GetEnumerator()
   End Function

   Private m_modified As Boolean
   Friend Property Modified As Boolean
      Get
         Return m_modified
      End Get
      Set(value As Boolean)
         m_modified = value
      End Set
   End Property

   Friend Sub ClearUpdateFlags()
      ' Resets the container flag, then each assignee's own bits, so no pending change remains at
      ' either level.
      Modified = False
      For Each s_ As Assignee In Me
         s_.ClearUpdateFlags()
      Next
   End Sub


   ''' <summary>
   ''' Add a new assignee
   ''' </summary>
   ''' <param name="assigneeId_">The assignee id from which to initialize the initial value of the assignee.</param>
   ''' <returns>The newly added assignee</returns>
   Public Function AddAssignee(assigneeId_ As Int32) As Assignee
      ' The added assignee carries only its id and no flags, while the container is marked
      ' Modified.
      Return Add(New Assignee(assigneeId_))
   End Function

End Class
