Imports System.IO
Public Class C_DXLog
    Shared Sub New()
        ' This runs once per process, so the user recorded is whoever was signed in when the class
        ' was first used, unless StaticUser is set later.
        StaticUser = If(SSAPI.CurrentCognitoUser IsNot Nothing, SSAPI.CurrentCognitoUser.Username, "User missing")
        StaticAccessedFrom = String.Join("/", Environment.UserDomainName, Environment.UserName)
    End Sub
    Public Shared Property StaticUser As String
    Public Shared Property StaticAccessedFrom As String
    Public Shared ReadOnly Property WindowsUser As String
        Get
            Return System.Security.Principal.WindowsIdentity.GetCurrent().Name
        End Get
    End Property
    Private SW As StreamWriter
    ''' <summary>
    ''' One shared lock serialises writes from every instance, even though each instance writes to
    ''' its own directory.
    ''' </summary>
    Private Shared Property LockLogFile As New Object
    Public ReadOnly Property CurrentLogPath As String
        Get
            Return Path.Combine(MyLogDirectory, _LogEntry & ".log")
        End Get
    End Property
    Private _LogEntry As String
    Public Property MessageCounter As Long = 0
    Public Property LogFileNames As List(Of String) = New List(Of String)
    Public Property MyLogDirectory As String

    Private Property MyLogPageLimit As Integer? = 5000
    Private Function StartNewLogFile() As String
        Dim HeaderString As String
        SyncLock LockLogFile

            ' The UTC timestamp names the file, is recorded in LogFileNames and is passed as the
            ' upload name. Its format is yyyyMMdd_HHmmssffff, so two files started within the same
            ' ten-thousandth of a second would get the same name.
            _LogEntry = $"{Format(Now.ToUniversalTime, "yyyyMMdd_HHmmssffff")}"
            ' The name is recorded before the file is opened, so a failed open still leaves it in
            ' the list. GetData returns an empty table for a path that does not exist.
            LogFileNames.Add(_LogEntry)
            Try
                ' FileShare.ReadWrite lets GetData and CopyFileInUse open this file while the
                ' writer still holds it.
                SW = New StreamWriter(New FileStream(CurrentLogPath, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite))

                ' AutoFlush makes every line visible to readers and to the upload copy without
                ' closing the writer.
                SW.AutoFlush = True
                MessageCounter = 0
            Catch ex As Exception
                AddtoEventLog($"Unable To create Or access log file {CurrentLogPath} : {ex.Message}. No log entries will be written")
                Return Nothing
            End Try
        End SyncLock
        HeaderString = String.Join(",", "Date", "Time", "Severity", "Message Text", "DX Script", "Session", "Name of DX Object", "User", "Running Computer", "Interaction Level", "Additional Details", "Functional Activity", "Functional ObjectId")
        ' GetData always discards the first line, so the header has to be the first line written.
        SW.WriteLine(HeaderString)
        ' This Add re-enters the lock on the same thread, and SW is already set, so no second file
        ' is started. The identity line becomes message 1 after the counter was reset to 0.
        Add(Nothing, C_Message.Level.xInformation, $"Registered SmartData User: {StaticUser} : Network User: {StaticAccessedFrom} : Windows User: {WindowsUser} : Executing Machine: {System.Environment.MachineName} : Executing Computer Name: {My.Computer.Name}", Nothing, Nothing, Nothing, C_Message.InteractionLevel.TechnicalSilent)
        Return _LogEntry
    End Function
    Public Sub New()
        ' A new GUID folder per instance keeps the files of different sessions apart.
        MyLogDirectory = IO.Path.Combine(DX.TorvaVioMainDirectory, $"Logs", $"{Guid.NewGuid.ToString}")
        LogFileNames.Clear()
        If Not IO.Directory.Exists(MyLogDirectory) Then IO.Directory.CreateDirectory(MyLogDirectory)
    End Sub
    Public Overloads Function Add(MyItem As _BL_GenericItem_Interface, p_severity As C_Message.Level, p_MessageText As String, p_AdditionalDetail As String, FunctionalActivity As String, FunctionalObjectID As String, InteractionLevel As C_Message.InteractionLevel) As C_Message
        ' A message from an item without a script is neither written nor returned.
        If MyItem IsNot Nothing AndAlso MyItem.MyScript Is Nothing Then Return Nothing
        Dim DXMessage As New C_Message
        With DXMessage
            .Severity = p_severity
            .MessageText = DXXML.CleanForXML(p_MessageText)
            .MsgInteractionLevel = InteractionLevel
            .TechnicalDetail = DXXML.CleanForXML(p_AdditionalDetail)
            .FunctionalActivity = FunctionalActivity
            .FunctionalObjectId = FunctionalObjectID
            If MyItem IsNot Nothing Then
                .ObjectName = $"{MyItem.ObjectPath}"
            Else
                .Project = ""
                .Session = ""
            End If
        End With

        WriteToDisk(DXMessage)
        ' Without a script worker the message is still on disk, but the caller gets Nothing.
        If DX.ScriptWorker Is Nothing Then Return Nothing

        If InteractionLevel = C_Message.InteractionLevel.TechnicalForceInteraction And DX.InitialGlobalExecutionParameters.Background = False Then
            ' Mid from position 2 drops the leading character, so xError gives the title "Error".
            MessageBox.Show(DXMessage.MessageText, Mid(p_severity.ToString, 2), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)

            Return DXMessage
        End If
        Return DXMessage
    End Function

    Public Shared Sub AddtoEventLog(EventText As String)
        Using MyEventLog As New EventLog("Application")
            ' Specify the source of the event log
            MyEventLog.Source = "Application"
            ' Write an error event to the event log
            MyEventLog.WriteEntry(EventText)
        End Using
    End Sub

    Public Shared Function DisplayModalMessage(MsgText As String, Title As String) As Boolean
        Using MessageForm As New Form() With {
            .Text = Title,
            .StartPosition = FormStartPosition.CenterScreen,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MinimizeBox = False,
            .MaximizeBox = False,
            .ShowInTaskbar = False
        }

            ' Create the label
            Dim MessageLabel As New Label() With {
                .Text = MsgText,
                .AutoSize = True,
                .Location = New Point(10, 10)
            }

            ' Create the button
            Dim OkButton As New Button With {
                .Text = "OK",
                .DialogResult = DialogResult.OK,
                .Location = New Point(10, MessageLabel.Bottom + 10)
            }

            ' Add controls to the form
            MessageForm.Controls.Add(MessageLabel)
            MessageForm.Controls.Add(OkButton)

            ' Set the form's AcceptButton property
            MessageForm.AcceptButton = OkButton

            ' Show the dialog and return the result
            Return MessageForm.ShowDialog() = DialogResult.OK
        End Using
    End Function




    ' Method to write the message to the logfile
    Private Sub WriteToDisk(DXMessage As C_Message)
        ' Concatenate the message details into a CSV string
        SyncLock LockLogFile ' Ensure only one thread accesses the file at a time
            ' The writer is created on the first message and again after a failed write or
            ' CloseLog has cleared it. Each restart opens a new file under a new timestamp name.
            If SW Is Nothing Then
                If StartNewLogFile() Is Nothing Then
                    ' If starting a new log file fails, log the error to the event log and return
                    If DXMessage.Severity >= C_Message.Level.xError Then AddtoEventLog(DXMessage.MessageText)
                    Exit Sub
                End If
            End If

            Try
                SW.WriteLine(DXMessage.ToCsvString)
                MessageCounter += 1
            Catch ex As Exception
                AddtoEventLog($"Unable to write to Log. DXMessage: {ex.Message}")
                ' Clearing the writer makes the next message open a new file instead of reusing
                ' the failed writer.
                SW = Nothing
            Finally

            End Try
        End SyncLock
    End Sub

    Public Function ReadLogs() As DataTable
        ' Initialize an empty DataTable
        Dim MySolutionDataTable As New DataTable
        ' Get the log file paths within the specified date range
        Dim MyNames As List(Of String)
        SyncLock LockLogFile
            MyNames = New List(Of String)(LogFileNames)
        End SyncLock
        For Each T In MyNames

            ' Merge appends rows from each file in list order. All tables take their columns from
            ' C_Message.Headers, so they line up.
            MySolutionDataTable.Merge(GetData(Path.Combine(MyLogDirectory, T & ".log")))
        Next

        ' Return the populated DataTable
        Return MySolutionDataTable
    End Function
    ' Method to get data from a logfile and convert it into a DataTable
    Private Shared Function GetData(filename As String) As DataTable
        ' Initialize an empty DataTable and a data row object
        Dim dt As New DataTable, rw As DataRow
        ' Check if the logfile exists
        If filename Is Nothing OrElse Not File.Exists(filename) Then Return dt

        ' Use a StreamReader to read the logfile
        Using MySR As New StreamReader(New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            ' Get the log message headers
            Dim MyList As List(Of String) = C_Message.Headers
            Dim MyHeaderCount As Integer = MyList.Count

            ' Add columns to the DataTable based on the headers
            For Each T In MyList
                ' Columns come from C_Message.Headers, not from the file's header line, so
                ' getdatarow must return values in that order.
                dt.Columns.Add(T)
            Next

            ' Skip the first line (headers)
            MySR.ReadLine()
            Do

                ' Read the next line from the logfile
                Dim MyLine = MySR.ReadLine
                If MyLine Is Nothing Then Exit Do ' Exit the loop if there are no more lines

                ' Create a new row in the DataTable
                rw = dt.NewRow

                ' Get the data row array from the log message
                Dim DataRowArray() As Object = C_Message.getdatarow(MyLine)
                ' Lines that getdatarow cannot parse are skipped and reading goes on.
                If DataRowArray Is Nothing Then Continue Do

                ' Set the values in the DataTable row
                rw.ItemArray = DataRowArray


                ' Add the row to the DataTable
                dt.Rows.Add(rw)
            Loop

        End Using
        Return dt
    End Function
    ' Method to copy a file in use
    Private Sub CopyFileInUse(sourcePath As String, destPath As String)
        ' Copy the file while it is in use by another process
        Using sourceStream As New FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using destStream As New FileStream(destPath, FileMode.Create, FileAccess.Write, FileShare.None)
                sourceStream.CopyTo(destStream)
            End Using
        End Using
    End Sub

    Public Async Function ShowMe(ShowMeVariant As ShowMeVariant) As Task(Of Boolean)

        Using MyMessages As DataTable = ReadLogs()
            If MyMessages Is Nothing Then
                MessageBox.Show("No messages found")
                Return False
            End If
            Select Case ShowMeVariant
                Case C_DXLog.ShowMeVariant.AllMessages
                    Await VD_TABLEDATA_DISPLAY.DisplayDataTable(MyMessages, $"Messages", True)
                Case C_DXLog.ShowMeVariant.ErrorMessages
                    Await VD_TABLEDATA_DISPLAY.DisplayDataTable(MyMessages, $"Messages", "[severity] = 'xError' or [severity] = 'xAbort' or [severity] = 'xExit'")
                Case C_DXLog.ShowMeVariant.EndUserMessages
                    Await VD_TABLEDATA_DISPLAY.DisplayDataTable(MyMessages, $"Messages", "[Interaction Level] = 'EndUser'")
            End Select
        End Using
        Return True
    End Function

    Enum ShowMeVariant
        AllMessages
        EndUserMessages
        ErrorMessages
    End Enum


    Public Async Function CloseLog() As Task(Of Boolean)
        Try
            SyncLock LockLogFile
                ' Check if the SW (StreamWriter) object is null, indicating no log file is open
                If SW Is Nothing Then Return False
                Try
                    ' Close the log file and dispose of the SW object
                    SW.Close()
                    SW.Dispose()
                    SW = Nothing
                Catch ex As Exception
                    ' Release the writer even if closing failed
                    Dim CloseException As Exception = ex
                    ' If Close threw, the writer is still disposed and cleared so the next message
                    ' opens a new file.
                    If SW IsNot Nothing Then SW.Dispose()
                    SW = Nothing
                End Try
                ' Return true to indicate successful closing of the log file
                Return True
            End SyncLock
        Catch ex As Exception
            ' Record the error in the log
            Add(Nothing, C_Message.Level.xError, $"Unable to close logfile {ex.Message}", If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), Nothing, Nothing, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try

    End Function

#Region "IDisposable Support"
    Private Shared disposedValue As Boolean

#End Region

    ''' <summary>
    ''' Uploads the log file to an S3 path. The ObjectKey will be used to determine the log key.
    ''' </summary>
    ''' <returns>True if the upload succeeded</returns>
    Public Async Function UploadLogFile(DXO As _BL_GENERICITem_BaseClass, MyProcess As SDCustomerProcess) As Task(Of Boolean)
        If MyProcess Is Nothing Then
            Return False
        End If
        ' Past 5000 messages the file is closed first; the next Add starts a new file.
        ' CurrentLogPath still names the closed file, because _LogEntry only changes when a new
        ' file starts.
        If MyLogPageLimit.HasValue = True AndAlso MessageCounter > MyLogPageLimit Then
            Await CloseLog()
        End If
        Try
            MyProcess.LogFileNames = CScriptWorker.Log.LogFileNames

            ' For example, <name>.log is copied to <name>.log~ and the copy is uploaded, so the
            ' live file is never sent while it is being written.
            Dim TempFile As String = IO.Path.ChangeExtension(CurrentLogPath, "log~")
            CopyFileInUse(CurrentLogPath, TempFile)
            If File.Exists(TempFile) Then
                ' The temporary copy is handed to the process cleanup list so it is removed later.
                DXO.MyLocalProcess.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.InternalTemporaryFile, "Temp Log Copy for S3", TempFile)
                Dim Result = Await SSAPI.UploadFileToS3(MyProcess.MyObjectKey, _LogEntry, TempFile, True)
                If Result <> SSAPI.EnumAPIStatus.OK Then
                    Return False
                Else
                    Return True
                End If

            End If
            Return False
        Catch ex As Exception

            DXO.DXstatus.Add(C_Message.Level.xWarning, "Log file could not be saved", ex, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try
    End Function




End Class

Public Class MiniMessage
    Inherits SDGenericObjectBase

    Public Property MessageText As String

    Public Property [DateTime] As Date

    Public Property ObjectName As String

    Public Property Type As String
    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <System.Xml.Serialization.XmlIgnore()>
    Public Overrides ReadOnly Property Dirty As SSObjectKey.SSObjectDirtyStatus
        Get
            ' An object without a parent key always reports itself as dirty.
            Return If(ParentSSObjectKey IsNot Nothing, ParentSSObjectKey.Dirty, SSObjectKey.SSObjectDirtyStatus.ChangedLocally)
        End Get

    End Property
    Public Overrides Function ToString() As String
        ' The stored time is converted to local time and shown on a 24-hour clock.
        Return $"{Format([DateTime].ToLocalTime, "yyyy-MM-dd HH:mm:ss")}: {MessageText}"
    End Function
End Class
