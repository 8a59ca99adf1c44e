' Stand-in of the job-tracking server: a small replacement for the real server, for running the
' library's example and tests on this machine. It is not the real server.
Imports System.Security.Cryptography

''' <summary>
''' Files attached to jobs, accounts, quotes, purchase orders, suppliers and serial numbers,
''' uploaded and downloaded in chunks with MD5 checks; and label files made from a label template
''' and the objects they label. Files are stored as the noun "file" holding a reference to their
''' parent; their bytes are kept beside the store.
''' </summary>
Partial Public Class StandIn

    ''' <summary>
    ''' The largest chunk the stand-in offers for uploads and sends for downloads.
    ''' </summary>
    Public Const MaxChunkSize As Integer = 32768

    ''' <summary>
    ''' An upload in progress: its command, the parent and the bytes received so far.
    ''' </summary>
    Private Class PendingUpload
        Public Command As XmlElement
        Public Parent As String
        Public Data As New IO.MemoryStream()
    End Class

    Private ReadOnly m_uploads As New Dictionary(Of String, PendingUpload)
    Private ReadOnly m_fileData As New Dictionary(Of String, Byte())

    Private Shared Function Md5Hex(ByVal bytes_ As Byte()) As String
        Return Convert.ToHexString(MD5.HashData(bytes_))
    End Function

    ''' <summary>
    ''' The stored file of this id attached to a parent_, else NonExistentObject.
    ''' </summary>
    Private Function FindFile(ByVal parent_ As String, ByVal fileId_ As String) As XmlElement
        Dim result As XmlElement = Find("file", fileId_)
        If result Is Nothing OrElse Child(result, parent_) Is Nothing Then Throw New StandInException(ErrorCode_Enum.NonExistentObject, "No " & parent_ & " file with id " & fileId_ & ".")
        Return result
    End Function

    Private Sub CmdFile_Query(ByVal parent_ As String, ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each file As XmlElement In Items("file").FindAll(Function(f) Child(f, parent_) IsNot Nothing AndAlso Matches("file", f, Child(command_, "filter")))
            reply_.AppendChild(Render("file", file, reply_.OwnerDocument))
        Next
    End Sub

    Private Sub CmdFile_Update(ByVal parent_ As String, ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each body As XmlElement In Children(command_, "file")
            Merge(FindFile(parent_, body.GetAttribute("id")), body)
        Next
    End Sub

    Private Sub CmdFile_Delete(ByVal parent_ As String, ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        For Each body As XmlElement In Children(command_, "file")
            Items("file").Remove(FindFile(parent_, body.GetAttribute("id")))
            m_fileData.Remove(body.GetAttribute("id"))
        Next
    End Sub

    ''' <summary>
    ''' Opens an upload to an existing parent and answers its temporary id and chunk size.
    ''' </summary>
    Private Sub CmdFile_Upload(ByVal parent_ As String, ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        FindOrFail(parent_, Child(command_, "payloadDescription").GetAttribute(parent_ & "Id"))
        Dim tempFileId As String = NewId()
        m_uploads(tempFileId) = New PendingUpload With {.Command = CType(command_.CloneNode(True), XmlElement), .Parent = parent_}
        Dim options As XmlElement = AppendElement(reply_, "options")
        options.SetAttribute("tempFileId", tempFileId)
        options.SetAttribute("maxChunkSize", MaxChunkSize.ToString())
    End Sub

    ''' <summary>
    ''' Takes one chunk after checking its size and MD5; the final chunk checks the whole file
    ''' and stores it, replacing a file of the same name and parent only when the upload asked to
    ''' overwrite.
    ''' </summary>
    Private Sub Cmd_continueFileUpload(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        Dim payload As XmlElement = Child(command_, "payload")
        Dim upload As PendingUpload = Nothing
        If Not m_uploads.TryGetValue(payload.GetAttribute("tempFileId"), upload) Then Throw New StandInException(ErrorCode_Enum.NonExistentObject, "No upload with temporary id " & payload.GetAttribute("tempFileId") & ".")
        Dim chunk As Byte() = Convert.FromBase64String(TextOf(payload, "data"))
        If chunk.Length.ToString() <> payload.GetAttribute("chunkSize") OrElse Md5Hex(chunk) <> payload.GetAttribute("chunkMD5") Then
            Throw New StandInException(ErrorCode_Enum.GeneralException, "The chunk does not match its size and MD5.")
        End If
        upload.Data.Write(chunk, 0, chunk.Length)
        Dim progress As XmlElement = AppendElement(reply_, "progress")
        If payload.GetAttribute("finalChunk") <> "1" Then Return

        m_uploads.Remove(payload.GetAttribute("tempFileId"))
        Dim bytes As Byte() = upload.Data.ToArray()
        Dim description As XmlElement = Child(upload.Command, "payloadDescription")
        If bytes.Length.ToString() <> description.GetAttribute("fileSize") OrElse Md5Hex(bytes) <> description.GetAttribute("fileMD5") Then
            Throw New StandInException(ErrorCode_Enum.GeneralException, "The file does not match its size and MD5.")
        End If
        Dim parentId As String = description.GetAttribute(upload.Parent & "Id")
        Dim name As String = TextOf(upload.Command, "name")
        Dim sameName As XmlElement = Items("file").Find(Function(f) Refers(f, upload.Parent, parentId) AndAlso TextOf(f, "name") = name)
        If sameName IsNot Nothing Then
            If Child(upload.Command, "overwrite") Is Nothing Then Throw New StandInException(ErrorCode_Enum.GeneralException, "A file named " & name & " is already there.")
            Items("file").Remove(sameName)
        End If
        Dim body As XmlElement = CType(upload.Command.CloneNode(True), XmlElement)
        body.RemoveChild(Child(body, "payloadDescription"))
        If Child(body, "overwrite") IsNot Nothing Then body.RemoveChild(Child(body, "overwrite"))
        AppendText(body, "size", bytes.Length.ToString())
        AppendElement(body, upload.Parent).SetAttribute("id", parentId)
        Dim stored As XmlElement = StoreNew("file", body)
        m_fileData(stored.GetAttribute("id")) = bytes
        progress.SetAttribute("fileId", stored.GetAttribute("id"))
    End Sub

    Private Sub Cmd_cancelFileUpload(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        m_uploads.Remove(command_.GetAttribute("tempFileId"))
    End Sub

    ''' <summary>
    ''' Sends the bytes from firstByteOffset on, at most one chunk, saying whether it is the last.
    ''' </summary>
    Private Sub CmdFile_Download(ByVal parent_ As String, ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        Dim fileId As String = command_.GetAttribute("fileId")
        FindFile(parent_, fileId)
        Dim bytes As Byte() = m_fileData(fileId)
        Dim offset As Integer = CInt(Val(command_.GetAttribute("firstByteOffset")))
        Dim size As Integer = Math.Max(0, Math.Min(MaxChunkSize, bytes.Length - offset))
        Dim description As XmlElement = AppendElement(reply_, "payloadDescription")
        description.SetAttribute("fileSize", bytes.Length.ToString())
        description.SetAttribute("chunkSize", size.ToString())
        description.SetAttribute("finalChunk", If(offset + size >= bytes.Length, "1", "0"))
        AppendText(AppendElement(reply_, "payload"), "data", Convert.ToBase64String(bytes, Math.Min(offset, bytes.Length), size))
    End Sub

    ''' <summary>
    ''' A label file of the template: a heading with its name and label size, then one label for
    ''' each serial number named, or held by the purchase order's receipts and unreceived serial
    ''' numbers, or by the receipt: its name, variant and quantity.
    ''' </summary>
    Private Sub Cmd_labelFileDownload(ByVal command_ As XmlElement, ByVal reply_ As XmlElement)
        Dim template As XmlElement = FindOrFail("labelTemplate", command_.GetAttribute("labelTemplateId"))
        Dim serialIds As New List(Of String)
        For Each serial As XmlElement In Children(command_, "serialNumber")
            serialIds.Add(serial.GetAttribute("id"))
        Next
        Dim orderId As String = TextOf(command_, "purchaseOrder/@id")
        If orderId.Length > 0 Then
            FindOrFail("purchaseOrder", orderId)
            For Each held As XmlElement In Items("purchaseOrderReceipt").Concat(Items("unreceivedSerialNumber"))
                If Refers(held, "purchaseOrder", orderId) AndAlso Child(held, "serialNumber") IsNot Nothing Then serialIds.Add(TextOf(held, "serialNumber/@id"))
            Next
        End If
        Dim receiptId As String = TextOf(command_, "purchaseOrderReceipt/@id")
        If receiptId.Length > 0 Then
            Dim receipt As XmlElement = FindOrFail("purchaseOrderReceipt", receiptId)
            If Child(receipt, "serialNumber") IsNot Nothing Then serialIds.Add(TextOf(receipt, "serialNumber/@id"))
        End If

        Dim labels As New Text.StringBuilder()
        labels.AppendLine(TextOf(template, "name") & " (" & TextOf(template, "labelWidthInches") & " x " & TextOf(template, "labelHeightInches") & " in)")
        For Each serialId As String In serialIds
            Dim serial As XmlElement = FindOrFail("serialNumber", serialId)
            labels.AppendLine("---")
            labels.AppendLine(TextOf(serial, "name"))
            labels.AppendLine(TextOf(Find("purchaseProductVariant", TextOf(serial, "purchaseProductVariant/@id")), "name"))
            labels.AppendLine("Qty " & TextOf(serial, "quantity"))
        Next
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(labels.ToString())
        AppendElement(reply_, "payloadDescription").SetAttribute("fileSize", bytes.Length.ToString())
        AppendText(AppendElement(reply_, "payload"), "data", Convert.ToBase64String(bytes))
    End Sub

End Class
