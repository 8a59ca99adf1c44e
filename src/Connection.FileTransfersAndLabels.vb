Option Strict On
Option Explicit On

Imports System.Xml
Imports System.ComponentModel

Partial Public Class Connection

#Region "Files on job, standard parent objects, generic helper functions"

    ''' <summary>
    ''' Reads one file's properties through the "&lt;parentFileTypeName_&gt;FileQuery" command.
    ''' Returns Nothing when no file element comes back for fileId_.
    ''' </summary>
    Private Function GetFileOfStandardParentObject(ByVal fileId_ As Integer, ByVal parentFileTypeName_ As String, Optional ByVal includeJobPhases_ As Boolean = False) As AttachedFile
        ' File properties XML for the specified parentFileTypeName_
        Dim commandDoc_ As XmlElement = CreateCommandDocument(parentFileTypeName_ & "FileQuery", "4")
        ' filter
        Dim filterElement_ As XmlElement = AppendElement(commandDoc_, "filter")
        ' ... file
        With AppendElement(filterElement_, "file")
            ' ...... id=...
            .SetAttribute("id", CStr(fileId_))
        End With
        ' include
        Dim includeElement_ As XmlElement = AppendElement(commandDoc_, "include")
        AppendElements(includeElement_, New String() {"name", "description", "size"})
        AddObjectCustomFieldIncludeElements(includeElement_, "file")
        If includeJobPhases_ Then
            ' ... jobPhase
            ' ...... all (get all job phases)
            AppendElement(AppendElement(includeElement_, "jobPhase"), "all")
        End If
        Dim queryResultsDoc_ As XmlDocument = ExecuteAndIfNecessaryTraceCommand(parentFileTypeName_ & " File query", commandDoc_.OwnerDocument)
        ' fileQuery
        Dim resultElement_ As XmlElement = GetChildElementIfThere(queryResultsDoc_.DocumentElement, parentFileTypeName_ & "FileQuery/file")
        Return GetFileOfStandardParentObjectFromElement(resultElement_, parentFileTypeName_)
    End Function

    ''' <summary>
    ''' Builds the typed file object for parentFileTypeName_. The parent ID is read from a child
    ''' element named after the type, e.g. a "job" child for "job". Unknown type names throw.
    ''' </summary>
    Private Function GetFileOfStandardParentObjectFromElement(ByVal fileElement_ As XmlElement, ByVal parentFileTypeName_ As String) As AttachedFile
        If fileElement_ Is Nothing Then
            Return Nothing
        End If
        ' A missing or empty size leaves the size as Nothing rather than 0, so an unknown size
        ' stays distinguishable from an empty file. Non-numeric text makes CInt throw.
        Dim fileSize_ As Integer? = Nothing
        Dim sizeTextIfAny_ As String = GetTextOfChildIfThere(fileElement_, "size", "")
        If sizeTextIfAny_.Length > 0 Then
            fileSize_ = CInt(sizeTextIfAny_)
        End If
        Dim result As AttachedFile
        Select Case parentFileTypeName_
            Case "job"
                Dim jobFile_ As JobFile = New JobFile( _
                            CInt(fileElement_.GetAttribute("id")), _
                            CInt(GetChildElementIfThere(fileElement_, "job").GetAttribute("id")), _
                            GetTextOfChildIfThere(fileElement_, "name", ""), _
                            GetTextOfChildIfThere(fileElement_, "description", ""), _
                            fileSize_)
                GetJobPhasesIfThere(jobFile_.JobPhases, fileElement_, CInt(GetChildElementIfThere(fileElement_, "job").GetAttribute("id")))
                result = jobFile_
            Case "account"
                result = New AccountFile( _
                            CInt(fileElement_.GetAttribute("id")), _
                            CInt(GetChildElementIfThere(fileElement_, "account").GetAttribute("id")), _
                            GetTextOfChildIfThere(fileElement_, "name", ""), _
                            GetTextOfChildIfThere(fileElement_, "description", ""), _
                            fileSize_)
            Case "quote"
                result = New QuoteFile( _
                             CInt(fileElement_.GetAttribute("id")), _
                             CInt(GetChildElementIfThere(fileElement_, "quote").GetAttribute("id")), _
                             GetTextOfChildIfThere(fileElement_, "name", ""), _
                             GetTextOfChildIfThere(fileElement_, "description", ""), _
                             fileSize_)
            Case "purchaseOrder"
                result = New PurchaseOrderFile( _
                            CInt(fileElement_.GetAttribute("id")), _
                            CInt(GetChildElementIfThere(fileElement_, "purchaseOrder").GetAttribute("id")), _
                            GetTextOfChildIfThere(fileElement_, "name", ""), _
                            GetTextOfChildIfThere(fileElement_, "description", ""), _
                            fileSize_)
            Case "serialNumber"
                result = New SerialNumberFile( _
                    CInt(fileElement_.GetAttribute("id")), _
                    CInt(GetChildElementIfThere(fileElement_, "serialNumber").GetAttribute("id")), _
                    GetTextOfChildIfThere(fileElement_, "name", ""), _
                    GetTextOfChildIfThere(fileElement_, "description", ""), _
                    fileSize_)
            Case "supplier"
                result = New SupplierFile(CInt(fileElement_.GetAttribute("id")), _
                            CInt(GetChildElementIfThere(fileElement_, "supplier").GetAttribute("id")), _
                            GetTextOfChildIfThere(fileElement_, "name", ""), _
                            GetTextOfChildIfThere(fileElement_, "description", ""), _
                            fileSize_)
            Case Else
                Throw New Exception("Internal error:  Unsupported standard file, parent file type name:  """ & parentFileTypeName_ & """")
        End Select
        result.SetCustomFieldValues(GetCustomFieldValuesForObject(fileElement_))
        ' ClearUpdateFlags runs after every setter, so the returned object starts with no pending
        ' modifications, whatever the setters above marked.
        result.ClearUpdateFlags()
        Return result
    End Function

#End Region

#Region "File upload and download"

    ''' <summary>
    ''' Name, description and job phases are sent only when flagged as modified. Custom fields are passed
    ''' to AddCustomFieldsUpdateOrCreationElement on every call.
    ''' </summary>
    Private Sub UpdateFile(ByVal attachedFile_ As AttachedFile, ByVal parentFileTypeName_ As String)
        ValidateConnected()
        ' File properties XML for the specified parentFileTypeName_
        Dim commandDoc_ As XmlElement = CreateCommandDocument(parentFileTypeName_ & "FileUpdate", "4")
        ' file
        ' ... id=...
        ' ... name?
        ' ... description?
        ' ... customField?
        ' ... jobPhase
        Dim fileElement_ As XmlElement = AppendElement(commandDoc_, "file")
        fileElement_.SetAttribute("id", attachedFile_.AttachedFileId.ToString)
        If attachedFile_.ModifiedAttachedFileName Then
            AppendObjectAsTextElement(fileElement_, "name", attachedFile_.AttachedFileName, True)
        End If
        If attachedFile_.ModifiedDescription Then
            AppendObjectAsTextElement(fileElement_, "description", attachedFile_.Description, True)
        End If
        AddCustomFieldsUpdateOrCreationElement(fileElement_, attachedFile_.CustomFieldValues, "file")
        Select Case parentFileTypeName_
            Case "job"
                ' The cast relies on the "job" type name always arriving with a JobFile.
                ' UpdateJobFile is the only caller passing "job", and it takes a JobFile.
                If CType(attachedFile_, JobFile).ModifiedJobPhases Then
                    AppendJobPhasesForCreateOrUpdate(fileElement_, CType(attachedFile_, JobFile).JobPhases, True)
                End If
        End Select
        ExecuteAndIfNecessaryTraceCommand(parentFileTypeName_ & " File update", commandDoc_.OwnerDocument)
        ' Flags are cleared only after the command returns. If the command throws, they stay set,
        ' so a retry sends the same changes.
        attachedFile_.ClearUpdateFlags()
    End Sub

#End Region

#Region "Account files"

    Public Sub UploadAccountFile(ByVal accountFile_ As AccountFile, ByVal fileInfo_ As System.IO.FileInfo, ByVal overwriteExisting_ As Boolean, Optional ByVal feedback_ As IFileTransferMonitor = Nothing, Optional ByVal suppressExceptions_ As Boolean = False)
        UploadFile(accountFile_, fileInfo_, overwriteExisting_, "account", feedback_, suppressExceptions_)
    End Sub

    Public Function DownloadAccountFile(ByVal fileId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False, Optional ByVal feedback_ As IFileTransferMonitor = Nothing) As Boolean
        ' DownloadFile takes feedback_ before the two flags, the reverse of this method's
        ' parameter order. Arguments are matched by position, so keep this order when editing any
        ' of the download wrappers.
        Return DownloadFile(fileId_, targetPath_, "account", feedback_, overwriteExistingFile_, suppressExceptions_)
    End Function

    Public Sub UpdateAccountFile(ByVal accountFile_ As AccountFile)
        UpdateFile(accountFile_, "account")
    End Sub

#End Region

#Region "Job files"

    Public Sub UploadJobFile(ByVal jobFile_ As JobFile, ByVal fileInfo_ As System.IO.FileInfo, ByVal overwriteExisting_ As Boolean, Optional ByVal feedback_ As IFileTransferMonitor = Nothing, Optional ByVal suppressExceptions_ As Boolean = False)
        UploadFile(jobFile_, fileInfo_, overwriteExisting_, "job", feedback_, suppressExceptions_)
    End Sub

    Public Function DownloadJobFile(ByVal fileId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False, Optional ByVal feedback_ As IFileTransferMonitor = Nothing) As Boolean
        Return DownloadFile(fileId_, targetPath_, "job", feedback_, overwriteExistingFile_, suppressExceptions_)
    End Function

    Public Sub UpdateJobFile(ByVal jobFile_ As JobFile)
        UpdateFile(jobFile_, "job")
    End Sub

#End Region

#Region "Purchase order files"

    Public Sub UploadPurchaseOrderFile(ByVal purchaseOrderFile_ As PurchaseOrderFile, ByVal fileInfo_ As System.IO.FileInfo, ByVal overwriteExisting_ As Boolean, Optional ByVal feedback_ As IFileTransferMonitor = Nothing, Optional ByVal suppressExceptions_ As Boolean = False)
        UploadFile(purchaseOrderFile_, fileInfo_, overwriteExisting_, "purchaseOrder", feedback_, suppressExceptions_)
    End Sub

    Public Function DownloadPurchaseOrderFile(ByVal fileId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False, Optional ByVal feedback_ As IFileTransferMonitor = Nothing) As Boolean
        Return DownloadFile(fileId_, targetPath_, "purchaseOrder", feedback_, overwriteExistingFile_, suppressExceptions_)
    End Function

    Public Sub UpdatePurchaseOrderFile(ByVal purchaseOrderFile_ As PurchaseOrderFile)
        UpdateFile(purchaseOrderFile_, "purchaseOrder")
    End Sub

#End Region

#Region "Supplier files"

    Public Sub UploadSupplierFile(ByVal supplierFile_ As SupplierFile, ByVal fileInfo_ As System.IO.FileInfo, ByVal overwriteExisting_ As Boolean, Optional ByVal feedback_ As IFileTransferMonitor = Nothing, Optional ByVal suppressExceptions_ As Boolean = False)
        UploadFile(supplierFile_, fileInfo_, overwriteExisting_, "supplier", feedback_, suppressExceptions_)
    End Sub

    Public Function DownloadSupplierFile(ByVal fileId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False, Optional ByVal feedback_ As IFileTransferMonitor = Nothing) As Boolean
        Return DownloadFile(fileId_, targetPath_, "supplier", feedback_, overwriteExistingFile_, suppressExceptions_)
    End Function

    Public Sub UpdateSupplierFile(ByVal supplierFile_ As SupplierFile)
        UpdateFile(supplierFile_, "supplier")
    End Sub

#End Region

#Region "Quote files"

    ''' <summary>
    ''' !!!ALPHA INTERFACE!!!  Subject to change or removal without notice!  This function exists for now at developer request for development purposes only.  In particular, the parameters are liable to change to come into line with the parameters for other file types.
    ''' </summary>
    ''' <param name="quoteFile_"></param>
    ''' <param name="fileInfo_"></param>
    ''' <param name="overwriteExisting_"></param>
    ''' <param name="feedback_"></param>
    ''' <param name="suppressExceptions_"></param>
    ''' <remarks></remarks>
    Friend Sub UploadQuoteFile(ByVal quoteFile_ As QuoteFile, ByVal fileInfo_ As System.IO.FileInfo, ByVal overwriteExisting_ As Boolean, Optional ByVal feedback_ As IFileTransferMonitor = Nothing, Optional ByVal suppressExceptions_ As Boolean = False)
        UploadFile(quoteFile_, fileInfo_, overwriteExisting_, "quote", feedback_, suppressExceptions_)
    End Sub

    ''' <summary>
    ''' !!!ALPHA INTERFACE!!!  Subject to change or removal without notice!  This function exists for now at developer request for development purposes only.  In particular, the parameters are liable to change to come into line with the parameters for other file types and the return value is liable to be removed.
    ''' </summary>
    ''' <param name="fileId_"></param>
    ''' <param name="targetPath_"></param>
    ''' <param name="overwriteExistingFile_"></param>
    ''' <param name="suppressExceptions_"></param>
    ''' <param name="feedback_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DownloadQuoteFile(ByVal fileId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False, Optional ByVal feedback_ As IFileTransferMonitor = Nothing) As Boolean
        Return DownloadFile(fileId_, targetPath_, "quote", feedback_, overwriteExistingFile_, suppressExceptions_)
    End Function

    ''' <summary>
    ''' !!!ALPHA INTERFACE!!!  Subject to change or removal without notice!  This function exists for now at developer request for development purposes only.  In particular, it works only to update the file's name and description; it won't soon.
    ''' </summary>
    ''' <param name="quoteFile_"></param>
    ''' <remarks></remarks>
    Friend Sub UpdateQuoteFile(ByVal quoteFile_ As QuoteFile)
        UpdateFile(quoteFile_, "quote")
    End Sub

#End Region

#Region "Serial number files"

    Public Sub UploadSerialNumberFile(ByVal serialNumberFile_ As SerialNumberFile, ByVal fileInfo_ As System.IO.FileInfo, ByVal overwriteExisting_ As Boolean, Optional ByVal feedback_ As IFileTransferMonitor = Nothing, Optional ByVal suppressExceptions_ As Boolean = False)
        UploadFile(serialNumberFile_, fileInfo_, overwriteExisting_, "serialNumber", feedback_, suppressExceptions_)
    End Sub

    Public Function DownloadSerialNumberFile(ByVal fileId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False, Optional ByVal feedback_ As IFileTransferMonitor = Nothing) As Boolean
        Return DownloadFile(fileId_, targetPath_, "serialNumber", feedback_, overwriteExistingFile_, suppressExceptions_)
    End Function

    Public Sub UpdateSerialNumberFile(ByVal serialNumberFile_ As SerialNumberFile)
        UpdateFile(serialNumberFile_, "serialNumber")
    End Sub

#End Region

#Region "Label files"

    ''' <summary>
    ''' !!!BETA INTERFACE!!!  Subject to change or removal without notice!  This function exists for now available at developer request and for development purposes.
    ''' Returns information on the indicated label template.
    ''' </summary>
    ''' <param name="labelTemplateId_">ID of a label template</param>
    ''' <remarks></remarks>
    Public Function GetLabelTemplate(ByVal labelTemplateId_ As Integer) As LabelTemplate
        ' Only the first result is used. The function returns Nothing when the server returns no
        ' template for the ID.
        Dim results_ As List(Of LabelTemplate) = GetLabelTemplates(New Integer() {labelTemplateId_})
        If results_.Count > 0 Then
            Return results_(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' !!!ALPHA INTERFACE!!!  Subject to change or removal without notice!  This function exists for now at developer request for development purposes only.  In particular, the parameters are liable to change to come into line with the parameters for other file types.
    ''' Returns information on all available label templates.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetLabelTemplates() As List(Of LabelTemplate)
        ' Passing Nothing with getAll_ set is the only combination that requests every template.
        Return GetLabelTemplates(Nothing, True)
    End Function

    ''' <summary>
    ''' !!!BETA INTERFACE!!!  Subject to change or removal without notice!  This function exists for now available at developer request and for development purposes.
    ''' Returns information on the indicated label templates.
    ''' </summary>
    ''' <param name="labelTemplateIds_">List of label template IDs to return attributes for.</param>
    ''' <remarks></remarks>
    Public Function GetLabelTemplates(ByVal labelTemplateIds_ As IEnumerable(Of Integer)) As List(Of LabelTemplate)
        ' An empty ID list returns an empty list without sending a query.
        Return GetLabelTemplates(labelTemplateIds_, False)
    End Function

    ''' <summary>
    ''' The query is sent only when at least one ID was appended or getAll_ is set. An empty or
    ''' Nothing ID list without getAll_ returns an empty list and never contacts the server.
    ''' </summary>
    Private Function GetLabelTemplates(ByVal labelTemplateIds_ As IEnumerable(Of Integer), ByVal getAll_ As Boolean) As List(Of LabelTemplate)
        ValidateConnected()
        Dim results_ As New List(Of LabelTemplate)
        ' Do nothing if no IDs specified and we're not getting all.
        Dim nothingToSend_ As Boolean = True
        ' labelTemplateQuery
        Dim commandDoc_ As XmlElement = CreateCommandDocument("labelTemplateQuery", "4")
        ' filter
        If Not labelTemplateIds_ Is Nothing Then
            Dim filterElement_ As XmlElement = AppendElement(commandDoc_, "filter")
            For Each labelTemplateId_ As Integer In labelTemplateIds_
                ' nothingToSend_ starts True and is cleared by the first ID, so a True value below
                ' means there is nothing to query.
                nothingToSend_ = False
                ' ...... labelTemplate
                With AppendElement(filterElement_, "labelTemplate")
                    ' ......... id=...
                    .SetAttribute("id", labelTemplateId_.ToString)

                End With
            Next
        End If
        ' When labelTemplateIds_ is Nothing, no filter element is added, so this path asks for
        ' every template.
        If nothingToSend_ And getAll_ Then
            nothingToSend_ = False
        End If
        If Not nothingToSend_ Then
            ' include
            Dim includeElement_ As XmlElement = AppendElement(commandDoc_, "include")
            AppendElements(includeElement_, New String() {"all"})
            Dim queryResultsDoc_ As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Label Template query", commandDoc_.OwnerDocument)
            Dim labelTemplateElement_ As XmlElement
            Dim labelTemplateId_ As Integer
            Dim isInactive_ As Boolean
            Dim seqNum_ As Integer
            Dim labelTemplate_ As LabelTemplate
            Dim labelTemplateName_ As String
            ' Construct a LabelTemplate for each returned template and return them.
            For Each labelTemplateElement_ In queryResultsDoc_.DocumentElement.SelectNodes("labelTemplateQuery/labelTemplate")
                labelTemplateName_ = GetTextOfChildIfThere(labelTemplateElement_, "name", "")
                labelTemplateId_ = CInt(labelTemplateElement_.GetAttribute("id"))
                ' Only the exact attribute value "1" marks a template inactive. A missing
                ' attribute reads as active.
                isInactive_ = "1" = labelTemplateElement_.GetAttribute("isInactive")
                ' id and seqNum must be present and numeric. A missing attribute gives the empty
                ' string, which CInt rejects.
                seqNum_ = CInt(labelTemplateElement_.GetAttribute("seqNum"))
                labelTemplate_ = New LabelTemplate(labelTemplateId_, labelTemplateName_, isInactive_, seqNum_)
                ' Every dimension element must be present. A missing one yields "", which
                ' Decimal.Parse (CInt for rows and columns) rejects, failing the whole call.
                labelTemplate_.SetPageHeightInches(Decimal.Parse(GetTextOfChildIfThere(labelTemplateElement_, "pageHeightInches", ""), CultureInfo.InvariantCulture))
                labelTemplate_.SetPageWidthInches(Decimal.Parse(GetTextOfChildIfThere(labelTemplateElement_, "pageWidthInches", ""), CultureInfo.InvariantCulture))
                labelTemplate_.SetMarginBottomInches(Decimal.Parse(GetTextOfChildIfThere(labelTemplateElement_, "marginBottomInches", ""), CultureInfo.InvariantCulture))
                labelTemplate_.SetMarginTopInches(Decimal.Parse(GetTextOfChildIfThere(labelTemplateElement_, "marginTopInches", ""), CultureInfo.InvariantCulture))
                labelTemplate_.SetMarginRightInches(Decimal.Parse(GetTextOfChildIfThere(labelTemplateElement_, "marginRightInches", ""), CultureInfo.InvariantCulture))
                labelTemplate_.SetMarginLeftInches(Decimal.Parse(GetTextOfChildIfThere(labelTemplateElement_, "marginLeftInches", ""), CultureInfo.InvariantCulture))
                labelTemplate_.SetLabelHeightInches(Decimal.Parse(GetTextOfChildIfThere(labelTemplateElement_, "labelHeightInches", ""), CultureInfo.InvariantCulture))
                labelTemplate_.SetLabelWidthInches(Decimal.Parse(GetTextOfChildIfThere(labelTemplateElement_, "labelWidthInches", ""), CultureInfo.InvariantCulture))
                labelTemplate_.SetRowsPerPage(CInt(GetTextOfChildIfThere(labelTemplateElement_, "rowsPerPage", "")))
                labelTemplate_.SetColumnsPerPage(CInt(GetTextOfChildIfThere(labelTemplateElement_, "columnsPerPage", "")))
                labelTemplate_.SetDrawBorder(GetBooleanFromAttribute(labelTemplateElement_, "drawBorder", False))
                labelTemplate_.SetPrintRowsThenColumns(GetBooleanFromAttribute(labelTemplateElement_, "printRowsThenColumns", False))
                results_.Add(labelTemplate_)
            Next
        End If
        Return results_
    End Function

    ''' <summary>
    ''' Downloads a label for the specified serial number and with the specified label template ID.
    ''' The label is downloaded to the path indicated by targetPath_, which specifies the desired folder and file name for the downloaded data but
    ''' not the file extension.  The downloaded data will be given the appropriate extension, e.g. .pdf for the PDF file type.  Any filename extension in
    ''' targetPath_ is ignored.  The label is placed in targetPath_ with its proper filename extension if and only if the download succeeds.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DownloadLabelForSerialNumber(ByVal labelTemplateId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, ByVal serialNumberId_ As Integer, Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False) As Boolean
        Return DownloadLabelsForSerialNumbers(labelTemplateId_, targetPath_, New Integer() {serialNumberId_}, overwriteExistingFile_, suppressExceptions_)
    End Function

    ''' <summary>
    ''' Downloads labels for the specified serial numbers and with the specified label template ID.
    ''' The labels are downloaded to the path indicated by targetPath_, which specifies the desired folder and file name for the downloaded data but
    ''' not the file extension.  The downloaded data will be given the appropriate extension, e.g. .pdf for the PDF file type.  Any filename extension in
    ''' targetPath_ is ignored.  The labels are placed in targetPath_ with its proper filename extension (which depends on the format--if you download
    ''' in a two-page label format you'll get .html on the end of targetPath_) if and only if the download succeeds.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DownloadLabelsForSerialNumbers(ByVal labelTemplateId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, ByVal serialNumberIds_ As IEnumerable(Of Integer), Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False) As Boolean
        Return DownloadLabelFile(labelTemplateId_, serialNumberIds_, Nothing, Nothing, targetPath_, overwriteExistingFile_, suppressExceptions_)
    End Function

    ''' <summary>
    ''' Downloads labels for the specified purchase order and with the specified label template ID.
    ''' The labels are downloaded to the path indicated by targetPath_, which specifies the desired folder and file name for the downloaded data but
    ''' not the file extension.  The downloaded data will be given the appropriate extension, e.g. .pdf for the PDF file type.  Any filename extension in
    ''' targetPath_ is ignored.  The labels are placed in targetPath_ with its proper filename extension (which depends on the format--if you download
    ''' in a two-page label format you'll get .html on the end of targetPath_) if and only if the download succeeds.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DownloadLabelsForPurchaseOrder(ByVal labelTemplateId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, ByVal purchaseOrderId_ As Integer, Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False) As Boolean
        Return DownloadLabelFile(labelTemplateId_, Nothing, purchaseOrderId_, Nothing, targetPath_, overwriteExistingFile_, suppressExceptions_)
    End Function

    ''' <summary>
    ''' Downloads labels for the specified purchase order receipt and with the specified label template ID.
    ''' The labels are downloaded to the path indicated by targetPath_, which specifies the desired folder and file name for the downloaded data but
    ''' not the file extension.  The downloaded data will be given the appropriate extension, e.g. .pdf for the PDF file type.  Any filename extension in
    ''' targetPath_ is ignored.  The labels are placed in targetPath_ with its proper filename extension (which depends on the format--if you download
    ''' in a two-page label format you'll get .html on the end of targetPath_) if and only if the download succeeds.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DownloadLabelsForPurchaseOrderReceipt(ByVal labelTemplateId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, ByVal purchaseOrderReceiptId_ As Integer, Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False) As Boolean
        Return DownloadLabelFile(labelTemplateId_, Nothing, Nothing, purchaseOrderReceiptId_, targetPath_, overwriteExistingFile_, suppressExceptions_)
    End Function

    ''' <summary>
    ''' With suppressExceptions_ set, any failure returns False. Otherwise the result is always True
    ''' and failures throw.
    ''' </summary>
    Private Function DownloadLabelFile(ByVal labelTemplateId_ As Integer, ByVal serialNumberIds_ As IEnumerable(Of Integer), ByVal poId_ As Integer?, ByVal poReceiptId_ As Integer?, ByVal targetPath_ As System.IO.FileInfo, ByVal overwriteExistingFile_ As Boolean, ByVal suppressExceptions_ As Boolean) As Boolean
        If suppressExceptions_ Then
            Try
                UncaughtDownloadLabelFile(labelTemplateId_, serialNumberIds_, poId_, poReceiptId_, targetPath_, overwriteExistingFile_)
                Return True
            Catch ex_ As Exception
                Return False
            End Try
        Else
            UncaughtDownloadLabelFile(labelTemplateId_, serialNumberIds_, poId_, poReceiptId_, targetPath_, overwriteExistingFile_)
            Return True
        End If
    End Function

    ''' <summary>
    ''' A label download is a single request with no chunking. The whole label arrives in one
    ''' response, and there is no progress reporting.
    ''' </summary>
    Private Sub UncaughtDownloadLabelFile(ByVal labelTemplateId_ As Integer, ByVal serialNumberIds_ As IEnumerable(Of Integer), ByVal poId_ As Integer?, ByVal poReceiptId_ As Integer?, ByVal targetPath_ As System.IO.FileInfo, ByVal overwriteExistingFile_ As Boolean)
        ValidateConnected()
        ' As with file downloads, an existing target is deleted before the request is sent. A
        ' failed label download with overwriting therefore leaves nothing at targetPath_.
        If targetPath_.Exists Then
            If overwriteExistingFile_ Then
                targetPath_.Delete()
            Else
                Throw New Exception("File exists!")
            End If
        End If
        Dim tempFileInfo_ As System.IO.FileInfo = New System.IO.FileInfo(System.IO.Path.GetTempFileName)
        Dim writeStream_ As System.IO.FileStream = tempFileInfo_.OpenWrite
        Dim fileSize_ As Integer = -1
        Try
            Dim fileTransferCommand_ As XmlElement = CreateCommandDocument("labelFileDownload", "4")
            fileTransferCommand_.SetAttribute("labelTemplateId", labelTemplateId_.ToString)
            ' The public callers pass exactly one of serial numbers, purchase order or receipt. An
            ' empty serial number list still sends the request, with no serialNumber elements.
            If Not serialNumberIds_ Is Nothing Then
                For Each serialNumberId_ As Integer In serialNumberIds_
                    AppendElement(fileTransferCommand_, "serialNumber").SetAttribute("id", serialNumberId_.ToString)
                Next
            End If
            If poId_ IsNot Nothing Then
                AppendElement(fileTransferCommand_, "purchaseOrder").SetAttribute("id", poId_.ToString)
            End If
            If poReceiptId_ IsNot Nothing Then
                AppendElement(fileTransferCommand_, "purchaseOrderReceipt").SetAttribute("id", poReceiptId_.ToString)
            End If
            Dim response_ As XmlDocument = ExecuteAndIfNecessaryTraceCommand("Label File download", fileTransferCommand_.OwnerDocument)
            Dim payloadDescriptionElement_ As XmlElement = GetChildElementIfThere(response_.DocumentElement, "labelFileDownload/payloadDescription")
            fileSize_ = CInt(payloadDescriptionElement_.GetAttribute("fileSize"))
            ' A fileSize of zero or less writes nothing, yet the empty temp file is still moved to
            ' the target below.
            Select Case fileSize_
                Case Is > 0
                    Dim byteArray_() As Byte = Convert.FromBase64String(GetTextOfChildIfThere(response_.DocumentElement, "labelFileDownload/payload/data", ""))
                    If byteArray_.Length > 0 Then
                        writeStream_.Write(byteArray_, 0, byteArray_.Length)
                    End If
            End Select
        Catch
            ' A failed download leaves no temp file behind.
            writeStream_.Close()
            tempFileInfo_.Delete()
            Throw
        Finally
            If Not writeStream_ Is Nothing Then
                writeStream_.Close()
            End If
        End Try
        ' An exception above skips this move, so the target is created only after a complete
        ' response. MoveTo uses targetPath_.FullName unchanged.
        If tempFileInfo_.Exists Then
            tempFileInfo_.MoveTo(targetPath_.FullName)
        End If
    End Sub

#End Region

#Region "File download"

    ''' <summary>
    ''' With suppressExceptions_ set, any exception becomes a False return. Otherwise False means
    ''' only that a monitor halted the transfer before the final chunk.
    ''' </summary>
    Private Function DownloadFile(ByVal fileId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, ByVal fileTypePrefix_ As String, Optional ByVal feedback_ As IFileTransferMonitor = Nothing, Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False) As Boolean
        If suppressExceptions_ Then
            Try
                Return UncaughtDownloadFile(fileId_, targetPath_, fileTypePrefix_, feedback_, overwriteExistingFile_, suppressExceptions_)
            Catch ex_ As Exception
                Return False
            End Try
        Else
            Return UncaughtDownloadFile(fileId_, targetPath_, fileTypePrefix_, feedback_, overwriteExistingFile_, suppressExceptions_)
        End If
    End Function

    Private Function UncaughtDownloadFile(ByVal fileId_ As Integer, ByVal targetPath_ As System.IO.FileInfo, ByVal fileTypePrefix_ As String, Optional ByVal feedback_ As IFileTransferMonitor = Nothing, Optional ByVal overwriteExistingFile_ As Boolean = False, Optional ByVal suppressExceptions_ As Boolean = False) As Boolean
        ' The existing target is deleted before any request is sent. So when
        ' overwriteExistingFile_ is set and the download then fails or is halted, no file is left
        ' at targetPath_.
        If targetPath_.Exists Then
            If overwriteExistingFile_ Then
                targetPath_.Delete()
            Else
                Throw New Exception("File exists!")
            End If
        End If
        ' GetTempFileName creates an empty file. Data is written there first and moved to
        ' targetPath_ only after the loop finishes without an exception.
        Dim tempFileInfo_ As System.IO.FileInfo = New System.IO.FileInfo(System.IO.Path.GetTempFileName)
        Dim writeStream_ As System.IO.FileStream = tempFileInfo_.OpenWrite
        Dim fileSize_ As Integer = -1
        Dim firstByteOffset_ As Integer = 0
        Dim progress_ As New FileTransferProgressEvent(0, 0)
        Dim finalChunk_ As Boolean = False
        Try
            Do
                Dim fileTransferCommand_ As XmlElement = CreateCommandDocument(fileTypePrefix_ & "FileDownload", "4")
                fileTransferCommand_.SetAttribute("fileId", fileId_.ToString)
                fileTransferCommand_.SetAttribute("firstByteOffset", firstByteOffset_.ToString)
                Dim response_ As XmlDocument = ExecuteAndIfNecessaryTraceCommand("File download", fileTransferCommand_.OwnerDocument)
                Dim payloadDescriptionElement_ As XmlElement = GetChildElementIfThere(response_.DocumentElement, fileTypePrefix_ & "FileDownload/payloadDescription")
                ' fileSize and chunkSize are parsed as Integer, so a value above 2,147,483,647
                ' makes CInt throw OverflowException.
                fileSize_ = CInt(payloadDescriptionElement_.GetAttribute("fileSize"))
                Dim chunkSize_ As Integer = CInt(payloadDescriptionElement_.GetAttribute("chunkSize"))
                ' The offset advances by the chunkSize the server reports, not by the number of
                ' bytes decoded, and the next request asks for bytes from that offset. For a
                ' 250000-byte file sent in 100000-byte chunks, the requests use offsets 0, 100000
                ' and 200000, and the loop ends with firstByteOffset_ at 250000.
                firstByteOffset_ = firstByteOffset_ + chunkSize_
                finalChunk_ = "1" = payloadDescriptionElement_.GetAttribute("finalChunk")
                If chunkSize_ > 0 Then
                    Dim byteArray_() As Byte = Convert.FromBase64String(GetTextOfChildIfThere(response_.DocumentElement, fileTypePrefix_ & "FileDownload/payload/data", ""))
                    If byteArray_.Length > 0 Then
                        writeStream_.Write(byteArray_, 0, byteArray_.Length)
                    End If
                End If
                If Not feedback_ Is Nothing Then
                    progress_.SetExpectedBytes(fileSize_)
                    progress_.SetBytesSoFar(firstByteOffset_)
                    feedback_.UpdateStatus(progress_)
                End If
            Loop Until finalChunk_ Or progress_.Halted
        Catch ex_ As Exception
            ' With a monitor, a failure reports the bytes reached and the last reported size,
            ' which is still -1 if no response arrived. The partial temp file is then removed,
            ' with a monitor or without. Errors during that cleanup are swallowed, so the
            ' original exception is the one rethrown.
            If Not feedback_ Is Nothing Then
                feedback_.UpdateStatus(New FileTransferProgressEvent(firstByteOffset_, fileSize_, ex_))
            End If
            Try
                writeStream_.Close()
                ' Setting writeStream_ to Nothing keeps the Finally block from closing the
                ' stream a second time.
                writeStream_ = Nothing
                tempFileInfo_.Delete()
            Catch ex2_ As Exception
            End Try
            Throw ex_
        Finally
            If Not writeStream_ Is Nothing Then
                writeStream_.Close()
            End If
        End Try
        If Not feedback_ Is Nothing Then
            If finalChunk_ Then
                feedback_.UpdateStatus(New FileTransferProgressEvent(firstByteOffset_))
            Else
                ' This branch runs only after a halt. The partial temp file is deleted so the
                ' Exists check below skips the move, the target stays absent and the function
                ' returns False.
                feedback_.UpdateStatus(New FileTransferProgressEvent(firstByteOffset_, fileSize_, True))
                tempFileInfo_.Delete()
            End If
        End If
        ' MoveTo places the file at exactly targetPath_.FullName. It throws if a file has appeared
        ' there since the check at the top.
        If tempFileInfo_.Exists Then
            tempFileInfo_.MoveTo(targetPath_.FullName)
        End If
        Return finalChunk_
    End Function

#End Region


End Class
