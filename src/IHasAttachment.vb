''' <summary>
''' An object whose value is a file kept as a document of a cloud object.
''' </summary>
Public Interface IHasAttachment
    Function DownloadAttachment(SSObjectkey As SSObjectKey, Optional TargetFilePath As String = Nothing) As Task(Of String)
    Function UploadAttachment(SSObjectKey As SSObjectKey, SourceFilePath As String) As Task(Of Boolean)
    Function DeleteAttachment(SSObjectKey As SSObjectKey, Optional ByVal SourceFilePath As String = Nothing) As Task(Of Boolean)
End Interface
