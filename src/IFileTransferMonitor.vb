''' <summary>
''' Receives file transfer progress through a single status-update callback taking each event.
''' </summary>
Public Interface IFileTransferMonitor
	Sub UpdateStatus(ByVal event_ As FileTransferProgressEvent)
End Interface
