''' <summary>
''' Represents a file associated with a specific JobTracker object
''' </summary>
''' <remarks><para>This class represents a file that is associated with a specific JobTracker object.  Examples might be a job file or an attachment included on an email sent from JobTracker.</para><para>The file data is not included in a query to get all attached files.  Rather, you must query for an individual attached file to get the file data.</para></remarks>
Public Class AttachedFile
   Inherits HasCustomFieldValues

   ''' <summary>
   ''' The name is written to its field rather than through the property, so it is not flagged as
   ''' modified.
   ''' </summary>
   Friend Sub New(parentObjectId_ As Int32, name_ As String)
      m_attachedFileName = name_
      ParentObjectId = parentObjectId_
   End Sub

   ''' <summary>
   ''' Description goes through its property and so is flagged, while the name is not. A file
   ''' built here reports ModifiedDescription True until the flags are cleared.
   ''' </summary>
   Friend Sub New(id_ As Int32, parentObjectId_ As Int32, name_ As String, description_ As String, size_ As Int32?)
      m_attachedFileId = id_
      m_attachedFileName = name_
      ParentObjectId = parentObjectId_
      Description = description_
      m_size = size_
   End Sub

   ''' <summary>
   ''' Only the id is set. The name, description, parent and size stay at their defaults.
   ''' </summary>
   Friend Sub New(id_ As Int32)
      m_attachedFileId = id_
   End Sub

   Friend ReadOnly Property ModifiedDescription As Boolean
      Get
         ' True after any Description assignment since the flags were last cleared.
         Return Me.UpdateFlags.AreAnyFlagsSet(CInt(AttachedFileConditionalFieldUpdateFlags_Enum.cfufDescription))
      End Get
   End Property

   ''' <summary>
   ''' Gets/sets the optional description of the attached file
   ''' </summary>
   Public Property Description As String
      Get
         Return m_description
      End Get
      Set(value As String)
         UpdateFlags.AddUpdateFlag(CInt(AttachedFileConditionalFieldUpdateFlags_Enum.cfufDescription))
         m_description = value
      End Set
   End Property

   Private m_description As String

   ''' <summary>
   ''' Gets the size of the attached file in bytes
   ''' </summary>
   ''' <remarks>This value is only available when requesting a list of attached files and otherwise should be considered not set under all other circumstances.</remarks>
   Public ReadOnly Property [Size] As Int32?
      Get
         Return m_size
      End Get
   End Property

   ''' <summary>
   ''' Only the list constructor sets this. Under every other constructor it stays Nothing.
   ''' </summary>
   Private m_size As Int32?

   ''' <summary>
   ''' Gets/sets the id of the JobTracker object to which this file is attached
   ''' </summary>
   Friend Property ParentObjectId As Int32
      Get
         Return m_parentObjectId
      End Get
      Set(value As Int32)
         ' Changing the parent sets no update flag.
         m_parentObjectId = value
      End Set
   End Property
   Private m_parentObjectId As Int32

   ''' <summary>
   ''' Gets the Id of the attached file
   ''' </summary>
   Public ReadOnly Property AttachedFileId As Int32
      Get
         Return m_attachedFileId
      End Get
   End Property

   ''' <summary>
   ''' Setting the id sets no update flag.
   ''' </summary>
   Friend Sub SetAttachedFileId(id_ As Int32)
      m_attachedFileId = id_
   End Sub

   Private m_attachedFileId As Int32

   ''' <summary>
   ''' Gets/sets the name of the attached file (for example, "CatPicture.jpg")
   ''' </summary>
   ''' <remarks>The name is typically the file name of the original file that has been uploaded to JobTracker.</remarks>
   Public Property AttachedFileName() As String
      Get
         Return m_attachedFileName
      End Get
      Set(ByVal value As String)
         UpdateFlags.AddUpdateFlag(CInt(AttachedFileConditionalFieldUpdateFlags_Enum.cfufAttachedFileName))
         m_attachedFileName = value
      End Set
   End Property

   Friend ReadOnly Property ModifiedAttachedFileName As Boolean
      Get
         Return Me.UpdateFlags.AreFlagsSet(CInt(AttachedFileConditionalFieldUpdateFlags_Enum.cfufAttachedFileName))
      End Get
   End Property

   Private m_attachedFileName As String

   ''' <summary>
   ''' Each member is a distinct bit. cfufPostUltimate_AttachedFile takes 4, so a new field flag
   ''' must use another bit.
   ''' </summary>
   Friend Enum AttachedFileConditionalFieldUpdateFlags_Enum
      cfufAttachedFileName = 1
      cfufDescription = 2
      cfufPostUltimate_AttachedFile = 4
   End Enum


End Class
