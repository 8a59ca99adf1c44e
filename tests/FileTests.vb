Imports System.IO

''' <summary>
''' Files on jobs, accounts, purchase orders, suppliers and serial numbers: upload in chunks,
''' list, get, download, update and delete; progress monitors; existing targets.
''' </summary>
Public Class FileTests

    ''' <summary>
    ''' Records the progress of each event and halts the transfer at the event numbered haltAt_.
    ''' </summary>
    Private Class RecordingMonitor
        Implements IFileTransferMonitor

        ''' <summary>
        ''' Holds one entry per progress event, in order, each being that event's running byte
        ''' count.
        ''' </summary>
        Public ReadOnly BytesSoFar As New List(Of Integer)
        Public LastStatus As FileTransferProgressEvent.FileTransferEventProgressStatus_Enum
        Private ReadOnly m_haltAt As Integer

        ''' <summary>
        ''' The default of 0 never halts, since the count is at least 1 when compared. A value of 1
        ''' halts on the first event.
        ''' </summary>
        Public Sub New(Optional ByVal haltAt_ As Integer = 0)
            m_haltAt = haltAt_
        End Sub

        Public Sub UpdateStatus(ByVal event_ As FileTransferProgressEvent) Implements IFileTransferMonitor.UpdateStatus
            BytesSoFar.Add(event_.BytesSoFar)
            LastStatus = event_.Status
            If BytesSoFar.Count = m_haltAt Then event_.Halt()
        End Sub
    End Class

    ''' <summary>
    ''' Fills size_ bytes from a Random seeded with size_, so equal sizes give equal content. Size 0
    ''' declares bytes(-1), an empty array, giving an empty file, and the temp file already exists
    ''' on disk.
    ''' </summary>
    Private Shared Function NewFile(ByVal size_ As Integer) As FileInfo
        Dim bytes(size_ - 1) As Byte
        Call New Random(size_).NextBytes(bytes)
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllBytes(path, bytes)
        Return New FileInfo(path)
    End Function

    ''' <summary>
    ''' A path under the temp folder named by a fresh GUID, so nothing exists there yet. Used where
    ''' a download must create its own target.
    ''' </summary>
    Private Shared Function Target() As FileInfo
        Return New FileInfo(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))
    End Function

    ''' <summary>
    ''' The round trip every parent type takes: two uploads (one with a description and a custom
    ''' field value), the list, one file, its bytes back, an update and a delete.
    ''' </summary>
    Private Shared Sub RoundTrip(Of F As AttachedFile)(ByVal newFile_ As Func(Of String, F), ByVal upload_ As Action(Of F, FileInfo), ByVal getFiles_ As Func(Of List(Of F)), ByVal getFile_ As Func(Of Integer, F), ByVal download_ As Func(Of Integer, FileInfo, Boolean), ByVal update_ As Action(Of F), ByVal delete_ As Action(Of Integer))
        ' The parent-specific calls arrive as delegates, so the same steps run for job, account,
        ' supplier, purchase order and serial number files.
        Dim plan As F = newFile_("plan.pdf")
        plan.Description = "Plan"
        plan.CustomFieldValues.SetFieldValue(41, "Drawings")
        ' 70000 bytes is more than two 32768-byte chunks, so this file's upload and download span
        ' several chunks, as the monitor counts in later tests show.
        Dim planSource As FileInfo = NewFile(70000)
        upload_(plan, planSource)
        Dim photo As F = newFile_("photo.jpg")
        upload_(photo, NewFile(10))

        ' The list is expected in upload order and must hold only these two files, so each parent
        ' passed in must be new.
        Assert.Equal({"plan.pdf", "photo.jpg"}, getFiles_().Select(Function(file) file.AttachedFileName))
        ' Upload writes AttachedFileId into the object, which is how the ids used below are
        ' learned.
        Dim stored As F = getFile_(plan.AttachedFileId)
        Assert.Equal("Plan", stored.Description)
        Assert.Equal(70000, stored.Size)
        Assert.Equal("Drawings", stored.CustomFieldValues.GetFieldValue(41))

        Dim copy As FileInfo = Target()
        ' The download returns True on success, and comparing bytes with the source checks that
        ' every chunk arrived in order.
        Assert.True(download_(plan.AttachedFileId, copy))
        Assert.Equal(File.ReadAllBytes(planSource.FullName), File.ReadAllBytes(copy.FullName))

        ' Name, description and field 41 change on the object read back, which is then reread to
        ' confirm what the server stored.
        stored.AttachedFileName = "plan-v2.pdf"
        stored.Description = "Plan v2"
        stored.CustomFieldValues.SetFieldValue(41, "Final")
        update_(stored)
        stored = getFile_(plan.AttachedFileId)
        Assert.Equal("plan-v2.pdf", stored.AttachedFileName)
        Assert.Equal("Plan v2", stored.Description)
        Assert.Equal("Final", stored.CustomFieldValues.GetFieldValue(41))

        ' Removing photo must leave plan, so the delete acts on that one id only.
        delete_(photo.AttachedFileId)
        Assert.Equal(plan.AttachedFileId, Assert.Single(getFiles_()).AttachedFileId)
    End Sub

    <Fact>
    Public Sub JobFilesRoundTripWithTheirPhases()
        Dim c As Connection = StandInProcess.Shared.Connect()
        Dim jobId As Integer = NewJob(c)
        RoundTrip(Function(name) New JobFile(jobId, name), Sub(f, info) c.UploadJobFile(f, info, False),
                  Function() c.GetJobFiles(jobId, False), Function(id) c.GetJobFile(id, False), Function(id, target) c.DownloadJobFile(id, target),
                  AddressOf c.UpdateJobFile, AddressOf c.DeleteJobFile)

        Dim demolition As New JobPhase(jobId, "Demolition")
        Dim install As New JobPhase(jobId, "Install")
        c.CreateJobPhase(demolition)
        c.CreateJobPhase(install)
        Dim drawing As New JobFile(jobId, "drawing.pdf")
        ' The file is linked to Install alone at upload, using the id CreateJobPhase set. The
        ' phase checks read with True as the second argument.
        drawing.JobPhases.Add(install)
        c.UploadJobFile(drawing, NewFile(5), False)
        Dim read As JobFile = c.GetJobFile(drawing.AttachedFileId, True)
        Assert.Equal({"Install"}, read.JobPhases.Select(Function(p) p.JobPhaseName))

        ' Adding Demolition and updating links both phases. The ids are sorted before comparing,
        ' so their order on read does not matter.
        read.JobPhases.Add(demolition)
        c.UpdateJobFile(read)
        Assert.Equal({demolition.JobPhaseId, install.JobPhaseId}, c.GetJobFiles(jobId, True).Single(Function(f) f.AttachedFileName = "drawing.pdf").JobPhases.Select(Function(p) p.JobPhaseId).OrderBy(Function(id) id))
        ' Clearing the list and updating removes every phase link, leaving none on read.
        read.JobPhases.Clear()
        c.UpdateJobFile(read)
        Assert.Equal(0, c.GetJobFile(drawing.AttachedFileId, True).JobPhases.Count())
    End Sub

    <Fact>
    Public Sub AccountFilesRoundTrip()
        Dim c As Connection = StandInProcess.Shared.Connect()
        ' CreateAccount returns the new id. Each file test uses a fresh parent so the round trip's
        ' list checks see only its own files.
        Dim accountId As Integer = c.CreateAccount(New Account("Files " & Guid.NewGuid().ToString()))
        RoundTrip(Function(name) New AccountFile(accountId, name), Sub(f, info) c.UploadAccountFile(f, info, False),
                  Function() c.GetAccountFiles(accountId), AddressOf c.GetAccountFile, Function(id, target) c.DownloadAccountFile(id, target),
                  AddressOf c.UpdateAccountFile, AddressOf c.DeleteAccountFile)
    End Sub

    <Fact>
    Public Sub SupplierFilesRoundTrip()
        Dim c As Connection = StandInProcess.Shared.Connect()
        Dim supplierId As Integer = c.CreateSupplier(New Supplier("Files " & Guid.NewGuid().ToString()))
        RoundTrip(Function(name) New SupplierFile(supplierId, name), Sub(f, info) c.UploadSupplierFile(f, info, False),
                  Function() c.GetSupplierFiles(supplierId), AddressOf c.GetSupplierFile, Function(id, target) c.DownloadSupplierFile(id, target),
                  AddressOf c.UpdateSupplierFile, AddressOf c.DeleteSupplierFile)
    End Sub

    <Fact>
    Public Sub PurchaseOrderFilesRoundTrip()
        Dim c As Connection = StandInProcess.Shared.Connect()
        Dim purchaseOrderId As Integer = c.CreatePurchaseOrder(New PurchaseOrder(9, 10))
        RoundTrip(Function(name) New PurchaseOrderFile(purchaseOrderId, name), Sub(f, info) c.UploadPurchaseOrderFile(f, info, False),
                  Function() c.GetPurchaseOrderFiles(purchaseOrderId), AddressOf c.GetPurchaseOrderFile, Function(id, target) c.DownloadPurchaseOrderFile(id, target),
                  AddressOf c.UpdatePurchaseOrderFile, AddressOf c.DeletePurchaseOrderFile)
    End Sub

    ''' <summary>
    ''' A received slab of variant 20, with the purchase order and the receipt that made it.
    ''' </summary>
    Private Shared Function ReceivedSlab(ByVal c_ As Connection, ByVal tag_ As String) As PurchaseOrderReceipt
        ' CreatePurchaseOrderReceipts returns the created receipts, and exactly one is expected.
        ' It is reread by id so the result carries the serial number, purchase order and receipt
        ' ids that callers use.
        Dim order As PurchaseOrder = NewPurchaseOrder(c_, tag_)
        Dim receipt As New PurchaseOrderReceipt(NewProductLine(c_, order.PurchaseOrderId, 20, 1), True, 1D, New SerialNumber() With {.SerialNumberName = "Slab " & tag_})
        Return c_.GetPurchaseOrderReceipt(Assert.Single(c_.CreatePurchaseOrderReceipts({receipt})).PurchaseOrderReceiptId)
    End Function

    <Fact>
    Public Sub SerialNumberFilesRoundTrip()
        Dim c As Connection = StandInProcess.Shared.Connect()
        Dim serialNumberId As Integer = ReceivedSlab(c, Guid.NewGuid().ToString("N")).SerialNumber.SerialNumberId
        RoundTrip(Function(name) New SerialNumberFile(serialNumberId, name), Sub(f, info) c.UploadSerialNumberFile(f, info, False),
                  Function() c.GetSerialNumberFiles(serialNumberId), AddressOf c.GetSerialNumberFile, Function(id, target) c.DownloadSerialNumberFile(id, target),
                  AddressOf c.UpdateSerialNumberFile, AddressOf c.DeleteSerialNumberFile)
    End Sub

    <Fact>
    Public Sub DownloadsLabelsOfSerialNumbersOrdersAndReceipts()
        Dim c As Connection = StandInProcess.Shared.Connect()
        Dim tag As String = Guid.NewGuid().ToString("N")
        Dim first As PurchaseOrderReceipt = ReceivedSlab(c, tag)
        Dim second As PurchaseOrderReceipt = ReceivedSlab(c, tag & "b")
        ' Downloads into a fresh target, asserts success and returns the text written.
        Dim labels = Function(download As Func(Of FileInfo, Boolean)) As String
                         Dim saved As FileInfo = Target()
                         Assert.True(download(saved))
                         Return File.ReadAllText(saved.FullName)
                     End Function

        ' Template 24 writes a header and, for each serial number, its name, the product
        ' description and the quantity on separate lines.
        Dim one As String = labels(Function(t) c.DownloadLabelForSerialNumber(24, t, first.SerialNumber.SerialNumberId))
        Assert.StartsWith("Slab label (4 x 2 in)", one)
        Assert.Contains("Slab " & tag & Environment.NewLine & "Granite slab, Black, 2 cm" & Environment.NewLine & "Qty 1", one)
        Dim both As String = labels(Function(t) c.DownloadLabelsForSerialNumbers(501, t, {first.SerialNumber.SerialNumberId, second.SerialNumber.SerialNumberId}))
        Assert.StartsWith("Shelf tag", both)
        Assert.Contains("Slab " & tag & "b", both)
        ' Labels for a purchase order cover its own receipt. Those for first's receipt leave out
        ' the second slab, which belongs to another order.
        Assert.Contains("Slab " & tag & Environment.NewLine, labels(Function(t) c.DownloadLabelsForPurchaseOrder(24, t, first.PurchaseOrderId)))
        Assert.DoesNotContain("Slab " & tag & "b", labels(Function(t) c.DownloadLabelsForPurchaseOrderReceipt(24, t, first.PurchaseOrderReceiptId)))

        Dim existing As FileInfo = NewFile(3)
        ' By default an existing target makes the download throw a plain Exception. With the fifth
        ' argument True it returns False instead, and with the fourth True it overwrites,
        ' producing the same text as the first label.
        Assert.Throws(Of Exception)(Function() c.DownloadLabelForSerialNumber(24, existing, first.SerialNumber.SerialNumberId))
        Assert.False(c.DownloadLabelForSerialNumber(24, existing, first.SerialNumber.SerialNumberId, False, True))
        Assert.True(c.DownloadLabelForSerialNumber(24, existing, first.SerialNumber.SerialNumberId, True))
        Assert.Equal(one, File.ReadAllText(existing.FullName))
        ' Template id 987654 does not exist, so the download fails with an APIException.
        Assert.Throws(Of APIException)(Function() c.DownloadLabelsForPurchaseOrder(987654, Target(), first.PurchaseOrderId))
    End Sub

    <Fact>
    Public Sub UploadsReportProgressAndStopWhenHalted()
        Dim c As Connection = StandInProcess.Shared.Connect()
        Dim accountId As Integer = c.CreateAccount(New Account("Progress " & Guid.NewGuid().ToString()))
        Dim monitor As New RecordingMonitor()
        c.UploadAccountFile(New AccountFile(accountId, "big.bin"), NewFile(70000), False, monitor)
        ' 70000 bytes goes in 32768-byte chunks, giving events at 32768, 65536 and 70000, then one
        ' more 70000 event whose status is the final one.
        Assert.Equal({32768, 65536, 70000, 70000}, monitor.BytesSoFar)
        Assert.Equal(FileTransferProgressEvent.FileTransferEventProgressStatus_Enum.CompletedSuccessfully, monitor.LastStatus)

        ' Halting on the first event ends with Cancelled and stores nothing, so the list still
        ' holds only big.bin.
        Dim halting As New RecordingMonitor(1)
        c.UploadAccountFile(New AccountFile(accountId, "halted.bin"), NewFile(70000), False, halting)
        Assert.Equal(FileTransferProgressEvent.FileTransferEventProgressStatus_Enum.Cancelled, halting.LastStatus)
        Assert.Equal({"big.bin"}, c.GetAccountFiles(accountId).Select(Function(f) f.AttachedFileName))

        ' A zero-byte file uploads and downloads, giving Size 0 and an empty copy.
        Dim empty As New AccountFile(accountId, "empty.txt")
        c.UploadAccountFile(empty, NewFile(0), False)
        Assert.Equal(0, c.GetAccountFile(empty.AttachedFileId).Size)
        Dim copy As FileInfo = Target()
        Assert.True(c.DownloadAccountFile(empty.AttachedFileId, copy))
        Assert.Equal(0, New FileInfo(copy.FullName).Length)
    End Sub

    <Fact>
    Public Sub UploadOverwritesOnlyWhenAsked()
        Dim c As Connection = StandInProcess.Shared.Connect()
        Dim accountId As Integer = c.CreateAccount(New Account("Overwrite " & Guid.NewGuid().ToString()))
        c.UploadAccountFile(New AccountFile(accountId, "notes.txt"), NewFile(5), False)
        ' A second file with the same name fails while overwrite is False. Passing True as the
        ' fifth argument reports the failure through the monitor as CompletedWithException instead
        ' of throwing.
        Assert.Throws(Of APIException)(Sub() c.UploadAccountFile(New AccountFile(accountId, "notes.txt"), NewFile(6), False))
        Dim monitor As New RecordingMonitor()
        c.UploadAccountFile(New AccountFile(accountId, "notes.txt"), NewFile(6), False, monitor, True)
        Assert.Equal(FileTransferProgressEvent.FileTransferEventProgressStatus_Enum.CompletedWithException, monitor.LastStatus)

        ' With True as the third argument the existing file is replaced, leaving one file of 7
        ' bytes.
        c.UploadAccountFile(New AccountFile(accountId, "notes.txt"), NewFile(7), True)
        Assert.Equal(7, Assert.Single(c.GetAccountFiles(accountId)).Size)
        ' An unknown account id makes the upload fail with APIException.
        Assert.Throws(Of APIException)(Sub() c.UploadAccountFile(New AccountFile(987654, "lost.txt"), NewFile(1), False))
    End Sub

    <Fact>
    Public Sub DownloadsHonourTheTargetAndTheMonitor()
        Dim c As Connection = StandInProcess.Shared.Connect()
        Dim accountId As Integer = c.CreateAccount(New Account("Download " & Guid.NewGuid().ToString()))
        Dim uploaded As New AccountFile(accountId, "big.bin")
        Dim source As FileInfo = NewFile(70000)
        c.UploadAccountFile(uploaded, source, False)

        Dim existing As FileInfo = NewFile(3)
        ' Same rules as for labels: an existing target throws a plain Exception by default. With
        ' the fourth argument True the call returns False and leaves the 3-byte file untouched.
        Assert.Throws(Of Exception)(Function() c.DownloadAccountFile(uploaded.AttachedFileId, existing))
        Assert.False(c.DownloadAccountFile(uploaded.AttachedFileId, existing, False, True))
        Assert.Equal(3, New FileInfo(existing.FullName).Length)

        Dim monitor As New RecordingMonitor()
        ' With the third argument True the download overwrites, and the monitor sees the same four
        ' events as the upload.
        Assert.True(c.DownloadAccountFile(uploaded.AttachedFileId, existing, True, False, monitor))
        Assert.Equal(File.ReadAllBytes(source.FullName), File.ReadAllBytes(existing.FullName))
        Assert.Equal({32768, 65536, 70000, 70000}, monitor.BytesSoFar)

        Dim halted As FileInfo = Target()
        ' A download halted on its first event returns False and leaves no file at the target.
        Assert.False(c.DownloadAccountFile(uploaded.AttachedFileId, halted, False, False, New RecordingMonitor(1)))
        Assert.False(File.Exists(halted.FullName))

        ' An unknown file id throws APIException, unless the fourth argument True makes the call
        ' return False instead.
        Assert.Throws(Of APIException)(Function() c.DownloadAccountFile(987654, Target()))
        Assert.False(c.DownloadAccountFile(987654, Target(), False, True))
    End Sub

    <Fact>
    Public Sub DeletesAQuote()
        Dim c As Connection = StandInProcess.Shared.Connect()
        ' Quote 500 comes with the shared process's data and this test deletes it, so nothing else
        ' may rely on it afterwards. A second delete reports NonExistentObject.
        c.DeleteQuote(500)
        Dim gone As APIException = Assert.Throws(Of APIException)(Sub() c.DeleteQuote(500))
        Assert.Equal(APIException.APIErrorCodes_Enum.NonExistentObject, gone.APIErrorCode)
    End Sub

    <Fact>
    Public Sub ReadsLabelTemplates()
        Dim c As Connection = StandInProcess.Shared.Connect()
        Dim all As List(Of LabelTemplate) = c.GetLabelTemplates()
        ' The full list holds the two templates the label tests use, in this order.
        Assert.Equal({"Slab label", "Shelf tag"}, all.Select(Function(t) t.LabelTemplateName))
        ' Reading by id array returns only the listed ids, and an empty array returns none. An
        ' unknown single id reads as Nothing.
        Dim tag As LabelTemplate = Assert.Single(WithCommaDecimals(Function() c.GetLabelTemplates(New Integer() {501})))
        Assert.True(tag.IsInactive)
        Assert.True(tag.PrintRowsThenColumns)
        Assert.False(tag.DrawBorder)
        Assert.Equal(2.5D, tag.LabelWidthInches)
        Assert.Equal(10, tag.RowsPerPage)
        Assert.Equal(3, tag.ColumnsPerPage)
        Dim slab As LabelTemplate = c.GetLabelTemplate(24)
        Assert.Equal(2D, slab.LabelHeightInches)
        Assert.Equal(0.25D, slab.MarginLeftInches)
        Assert.True(slab.DrawBorder)
        Assert.Equal(5, slab.RowsPerPage)
        Assert.Equal(2, slab.ColumnsPerPage)
        Assert.Null(c.GetLabelTemplate(987654))
        Assert.Empty(c.GetLabelTemplates(New Integer() {}))
    End Sub

End Class
