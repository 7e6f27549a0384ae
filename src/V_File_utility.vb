Imports System.IO
Imports System.Text

Public Class V_File_Utility
    Public Shared Function OpenFileName(ByVal p_Title As String, ByVal p_filter As String, Optional DefaultPath As String = "") As String
        Using OfficeOFD As New OpenFileDialog
            ' In VB a Nothing string compares equal to "", so a Nothing DefaultPath also takes the
            ' Else branch.
            If DefaultPath <> "" And DefaultPath IsNot Nothing Then
                ' A path the FileSystem helpers reject is ignored, and the dialog opens with its
                ' own defaults.
                Try
                    OfficeOFD.InitialDirectory = FileIO.FileSystem.GetParentPath(DefaultPath)
                    OfficeOFD.FileName = FileIO.FileSystem.GetName(DefaultPath)
                Catch

                End Try

            Else
                OfficeOFD.InitialDirectory = CScriptWorker.ScriptWorkerCurrentDirectory
            End If


            OfficeOFD.Title = p_Title
            OfficeOFD.Filter = p_filter
            If OfficeOFD.ShowDialog() = DialogResult.OK Then
                Return OfficeOFD.FileName
            Else
                Return ""
            End If
        End Using
    End Function

    Public Shared Function SaveFileName(ByVal p_Title As String, ByVal p_filter As String, Optional DefaultPath As String = "") As String
        Using SaveFileDialog1 As New SaveFileDialog
            ' Nothing also counts as "" here. This branch has no Try, so a rejected DefaultPath
            ' throws to the caller.
            If DefaultPath <> "" Then
                SaveFileDialog1.InitialDirectory = FileIO.FileSystem.GetParentPath(DefaultPath)
                ' The extension is removed from the suggested name. With AddExtension on by
                ' default, "Desktop\Job.url" becomes "Job", and the dialog re-adds the selected
                ' filter's extension.
                SaveFileDialog1.FileName = Path.GetFileNameWithoutExtension(DefaultPath)
            Else
                SaveFileDialog1.InitialDirectory = CScriptWorker.ScriptWorkerCurrentDirectory
            End If
            SaveFileDialog1.Title = p_Title
            SaveFileDialog1.Filter = p_filter

            If SaveFileDialog1.ShowDialog = DialogResult.OK Then
                Return SaveFileDialog1.FileName
            Else
                Return ""
            End If
        End Using
    End Function

    Public Shared Function LocateDirectory(p_title As String, DirectoryPath As String) As String

        Using FolderBrowserDialog1 As New FolderBrowserDialog

            ' Show the FolderBrowserDialog.
            If DirectoryPath Is Nothing Then DirectoryPath = CScriptWorker.ScriptWorkerCurrentDirectory
            ' A blank or Nothing title keeps the dialog's default description.
            If p_title IsNot Nothing AndAlso p_title.Trim <> "" Then
                FolderBrowserDialog1.Description = p_title
            End If

            FolderBrowserDialog1.SelectedPath = DirectoryPath
            FolderBrowserDialog1.ShowNewFolderButton = True

            Dim result As DialogResult = FolderBrowserDialog1.ShowDialog()

            If result = DialogResult.OK Then
                Return FolderBrowserDialog1.SelectedPath
            Else
                Return ""
            End If

        End Using
    End Function

    Shared Function ExistsOnPath(fileName As String) As Boolean
        Return GetFullPath(fileName) IsNot Nothing
    End Function

    Shared Function GetFullPath(fileName As String) As String
        ' An absolute path or one relative to the working directory is checked first and returned
        ' in full form.
        If File.Exists(fileName) Then
            Return Path.GetFullPath(fileName)
        End If

        Dim values As String = Environment.GetEnvironmentVariable("PATH")
        ' PATH entries are tried in order and the first existing match wins. No extension is
        ' added, so "git" does not find "git.exe". Nothing means no match.
        For Each dirPath As String In values.Split(Path.PathSeparator)
            Dim fullPath As String = Path.Combine(dirPath, fileName)
            If File.Exists(fullPath) Then
                Return fullPath
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function GetParameters(ExecutingSSObjkey As SSObjectKey, CustomerSSObjKey As SSObjectKey, LocalScript As String, Info As String, AutoExecute As Boolean) As Dictionary(Of String, String)
        Dim Parameters As New Dictionary(Of String, String)

        ' Background is always present as "true" or "false". Each other key appears only when its
        ' argument is not Nothing, so an empty Info is still included.
        Parameters.Add("Background", If(AutoExecute, "true", "false"))
        If Info IsNot Nothing Then Parameters.Add("Info", Info)
        If ExecutingSSObjkey IsNot Nothing Then Parameters.Add("ExecutingSSObjectKey", ExecutingSSObjkey.ToKeyString)
        If CustomerSSObjKey IsNot Nothing Then Parameters.Add("CustomerSSObjectKey", CustomerSSObjKey.ToKeyString)
        If LocalScript IsNot Nothing Then Parameters.Add("LocalScript", LocalScript)

        Return Parameters
    End Function

    ''' <summary>
    ''' Opens a SMARTDATA:// link through the shell, which passes it to the registered protocol handler. Where the
    ''' shell can't open it (Mono), the program's own executable starts with the link as its argument, as that handler does.
    ''' </summary>
    Public Shared Sub StartProtocolUrl(Url As String)
        Try
            Process.Start(New ProcessStartInfo(Url) With {.UseShellExecute = True})
        Catch ex As ComponentModel.Win32Exception
            ' This runs only when the shell raises Win32Exception. The URL is quoted so it arrives
            ' as one argument even when it contains spaces.
            Process.Start(New ProcessStartInfo(Reflection.Assembly.GetExecutingAssembly.Location, $"""{Url}""") With {.UseShellExecute = False})
        End Try
    End Sub

    ''' <summary>
    ''' Only the encoded query string is returned, the same one the shortcut uses. With AutoExecute
    ''' True and Info "a b" it returns "Background=true&amp;Info=a%20b".
    ''' </summary>
    Public Shared Function GetPowerShellScript(ExecutingSSObjkey As SSObjectKey, CustomerSSObjKey As SSObjectKey, LocalScript As String, Info As String, AutoExecute As Boolean) As String

        Dim Parameters As Dictionary(Of String, String) = GetParameters(ExecutingSSObjkey, CustomerSSObjKey, LocalScript, Info, AutoExecute)


        Return String.Join("&", Parameters.Select(Function(kv) $"{Uri.EscapeDataString(kv.Key)}={Uri.EscapeDataString(kv.Value)}"))

    End Function

    ''' <summary>
    ''' Writes a .url shortcut that opens the TORVAVIO protocol with the launch parameters. It
    ''' returns False if the save dialog is cancelled.
    ''' </summary>
    Public Shared Function CreateProtocolUrlShortcut(ExecutingSSObjkey As SSObjectKey,
                                                     CustomerSSObjKey As SSObjectKey,
                                                     LocalScript As String,
                                                     Info As String,
                                                     AutoExecute As Boolean) As Boolean
        Dim shortcutName As String

        ' The first argument that is not Nothing names the shortcut, checked in order. A
        ' LocalScript of "C:\s\job.vbs" gives "job", and with no arguments the fixed name is used.
        Select Case True
            Case ExecutingSSObjkey IsNot Nothing : shortcutName = ExecutingSSObjkey.ToString
            Case CustomerSSObjKey IsNot Nothing : shortcutName = CustomerSSObjKey.ToString
            Case LocalScript IsNot Nothing : shortcutName = Path.GetFileNameWithoutExtension(LocalScript)
            Case Else : shortcutName = "TorvaVioDX"
        End Select

        ' 2. Open save file dialog
        Dim savePath As String = SaveFileName("Select Shortcut Location", "URL files (*.url)|*.url|All files (*.*)|*.*", Path.Combine(FileIO.SpecialDirectories.Desktop, $"{shortcutName}.url"))
        ' SaveFileName returns "" when the dialog is cancelled.
        If savePath Is Nothing OrElse savePath = "" Then Return False

        ' 3. Build parameter blob (simple & encoding)
        Dim finalUrl As String
        Dim scheme As String
        Dim parameterString As String

        Dim parameters As Dictionary(Of String, String) = GetParameters(ExecutingSSObjkey, CustomerSSObjKey, LocalScript, Info, AutoExecute)

        ' 4. Compose final URL
        scheme = "TORVAVIO://open"
        parameterString = ""
        parameterString = String.Join("&",
            parameters.Select(Function(kv) $"{Uri.EscapeDataString(kv.Key)}={Uri.EscapeDataString(kv.Value)}")
        )
        finalUrl = scheme & "?" & parameterString

        ' 5. Create .url file
        Dim sb As New StringBuilder()
        sb.AppendLine("[InternetShortcut]")
        sb.AppendLine("URL=" & finalUrl)

        ' The file is written as UTF-8 without a byte-order mark, so it starts directly with the
        ' section header. An existing file is overwritten.
        File.WriteAllText(savePath, sb.ToString(), New UTF8Encoding(False))
        Return True
    End Function

End Class
