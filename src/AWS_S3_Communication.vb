' Uploads either a file on disk or an in-memory byte array to an Amazon S3 bucket under a given
' key, with optional object tags. Each public SendS3 overload builds a client for the named region
' and passes it to the shared upload routine with only one source filled in. It then disposes the
' client. Any failure is caught and recorded as a silent technical error on the caller's item
' status, and the overload returns False. Otherwise it returns True.
Imports Amazon
Imports Amazon.Runtime
Imports Amazon.S3
Imports Amazon.S3.Model
Imports Amazon.S3.Transfer
Public Class AWS_S3_Communication


    ''' <summary>
    ''' Path-based overload: it passes Nothing for the bytes, so UploadtoS3 takes its FilePath
    ''' branch.
    ''' </summary>
    Public Shared Function SendS3(DXObject As _BL_GenericItem_Interface, S3RegionName As String, S3Bucket As String, S3BucketKey As String, AWSCredentials As AWSCredentials, SourcePath As String, Tags As List(Of Tag)) As Boolean
        Dim Client As AmazonS3Client = Nothing
        Try
            Client = GetS3Client(S3RegionName, S3Bucket, S3BucketKey, AWSCredentials)
            UploadtoS3(Client, S3Bucket, S3BucketKey, SourcePath, Nothing, Tags)
        Catch ex As Exception
            ' Exceptions from client creation (for example an unknown region name) or from the
            ' upload are logged with the full exception text instead of being rethrown.
            DXObject.DXstatus.Add(C_Message.Level.xError, "Unable to send object to S3 Bucket " & S3Bucket & " with key " & S3BucketKey, ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            ' Finally runs on both success and failure, so the client is disposed even after the
            ' early Return False.
            If Client IsNot Nothing Then Client.Dispose()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Byte-array overload: an empty or Nothing array does not fail here but falls through to the
    ''' FilePath branch with a Nothing path.
    ''' </summary>
    Public Shared Function SendS3(DXObject As _BL_GenericItem_Interface, S3RegionName As String, S3Bucket As String, S3BucketKey As String, AWSCredentials As AWSCredentials, SourceBytes() As Byte, Tags As List(Of Tag)) As Boolean
        Dim Client As AmazonS3Client = Nothing
        Try
            Client = GetS3Client(S3RegionName, S3Bucket, S3BucketKey, AWSCredentials)
            UploadtoS3(Client, S3Bucket, S3BucketKey, Nothing, SourceBytes, Tags)
        Catch ex As Exception
            DXObject.DXstatus.Add(C_Message.Level.xError, "Unable to send object to S3 Bucket " & S3Bucket & " with key " & S3BucketKey, ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            If Client IsNot Nothing Then Client.Dispose()
        End Try
        Return True
    End Function


    ''' <summary>
    ''' The key parameter plays no part here; only the region name and credentials shape the client.
    ''' </summary>
    Private Shared Function GetS3Client(S3RegionName As String, S3Bucket As String, S3BuckletKey As String, awscredentials As AWSCredentials) As AmazonS3Client

        Dim S3Config As New AmazonS3Config() With {
                .RegionEndpoint = RegionEndpoint.GetBySystemName(S3RegionName)
                }
        ' Explicit credentials are used only when supplied and the process user is not SYSTEM.
        ' Otherwise the SDK's default credential resolution applies, so a process running as
        ' SYSTEM ignores any credentials passed in.
        If awscredentials IsNot Nothing And Environment.UserName <> "SYSTEM" Then
            Return New AmazonS3Client(awscredentials, S3Config)
        Else
            Return New AmazonS3Client(S3Config)
        End If
    End Function

    Private Shared Sub UploadtoS3(S3Client As AmazonS3Client, S3Bucket As String, S3BucketKey As String, Sourcepath As String, SourceBytes() As Byte, Tags As List(Of Tag))

        Using Filetransferutility As New TransferUtility(S3Client)
            Dim s3UploadrequestObj As New TransferUtilityUploadRequest
            s3UploadrequestObj.BucketName = S3Bucket
            s3UploadrequestObj.Key = S3BucketKey
            If Tags IsNot Nothing AndAlso Tags.Count > 0 Then
                ' TagSet is set to a fresh list from a new Tagging before adding, so tags are
                ' attached only when at least one is given.
                s3UploadrequestObj.TagSet = (New Tagging).TagSet
                s3UploadrequestObj.TagSet.AddRange(Tags)
            End If
            ' Bytes take precedence over the path. For example, a 10-byte array uploads from a
            ' MemoryStream even if a path is also set.
            If SourceBytes IsNot Nothing AndAlso SourceBytes.LongLength > 0 Then
                s3UploadrequestObj.InputStream = New System.IO.MemoryStream(SourceBytes)
                Filetransferutility.Upload(s3UploadrequestObj)
            Else
                s3UploadrequestObj.FilePath = Sourcepath
                Filetransferutility.Upload(s3UploadrequestObj)
            End If
        End Using

    End Sub
End Class
