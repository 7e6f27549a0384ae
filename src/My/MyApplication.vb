Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports DX.DXLog
Imports DX.ExecutionParameters
Imports System.Runtime.InteropServices
Imports System.Web
Imports WshShell = IWshRuntimeLibrary.WshShell
Imports IWshShortcut = IWshRuntimeLibrary.IWshShortcut

Namespace My
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Subscription to Network Available Events
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub MyApplication_NetworkAvailabilityChanged(sender As Object, e As Devices.NetworkAvailableEventArgs) Handles Me.NetworkAvailabilityChanged
            ' Only the loss of the network is reported to DXStatus, as a silent technical warning;
            ' when the network returns, the NetworkDown flag is simply cleared and nothing is
            ' logged.
            If e.IsNetworkAvailable Then
                DX.ScriptWorker.DXStatus.NetworkDown = False
            Else
                DX.ScriptWorker.DXStatus.NetworkDown = True
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, "Network no longer available", C_Message.InteractionLevel.TechnicalSilent)
            End If
        End Sub

        Public Sub MyApplication_UnhandledException(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            ' Setting ExitApplication to False keeps the process alive after an exception no
            ' handler caught; the exception is instead passed to DXStatus with the xExit level.
            e.ExitApplication = False
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xExit, "Unexpected Application Error", e.Exception, C_Message.InteractionLevel.TechnicalSilent)
        End Sub

        ''' <summary>
        ''' The result is worked out once and cached in _MSIXApp, so later calls return the cached
        ''' value without querying the package API or writing to the event log again.
        ''' </summary>
        Public Function IsRunningAsMsix() As Boolean
            Try
                If _MSIXApp IsNot Nothing Then Return _MSIXApp.Value

                ' Package.Current throws InvalidOperationException when the process has no package
                ' identity, so getting past this line means the app runs packaged; pkg itself is
                ' not used further.
                Dim pkg As Windows.ApplicationModel.Package = Windows.ApplicationModel.Package.Current
                _MSIXApp = True
                AddtoEventLog("MSIX Mode")
                Return True
            Catch ex As InvalidOperationException
                AddtoEventLog("None MSIX Mode")
                _MSIXApp = False
                Return False
            Catch ex As Exception
                AddtoEventLog($"An unexpected error occurred while checking package identity {Environment.UserName}: {ex.Message}")
                _MSIXApp = False
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Nothing means IsRunningAsMsix has not run yet; True or False is its cached answer.
        ''' </summary>
        Dim _MSIXApp As Boolean?

        ''' <summary>
        ''' General App Start Validation
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks>
        ''' Validates Arguments
        ''' Handle Command Line Arguments
        ''' </remarks>
        Private Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            Try
                ' When no per-user config file exists yet, Upgrade carries settings over from a
                ' previous version of the application before anything reads them.
                If Not System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.PerUserRoamingAndLocal).HasFile Then
                    My.Settings.Upgrade()
                End If

                ' Set the Execution Mode to UserCloudObjectMaintenance (default)
                DX.InitialGlobalExecutionParameters.ExecutionMode = ExecutionParameters.EnumSmartDataApplicationMode.UserCloudObjectMaintenance
                Dim uriResult As Uri = Nothing
                ' Without arguments the default execution mode set just above stays in effect.
                If e.CommandLine.Count = 0 Then
                    AddtoEventLog("No command line arguments provided.")
                Else
                    ' Only the first argument is looked at, and it must be an absolute URI; a
                    ' relative path or plain word leaves uriResult as Nothing.
                    Uri.TryCreate(e.CommandLine.FirstOrDefault(), UriKind.Absolute, uriResult)
                    If uriResult Is Nothing Then
                        AddtoEventLog("No valid URI was provided in the command line arguments.")
                        ' Leaving here also keeps the default execution mode.
                        Exit Sub
                    End If
                    HandleProtocolActivation(uriResult)
                End If

            Catch ex As Exception
                ' Startup errors are logged with the user name and swallowed, so startup carries
                ' on.
                AddtoEventLog($"Error during application startup {Environment.UserName}: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Handles Protocol activation
        ''' </summary>
        ''' <param name="uri"></param>
        ''' <remarks></remarks>
        Private Shared Sub HandleProtocolActivation(uri As Uri)
            Try
                ' Get the query part of the URI (excluding the path)
                Dim query As String = uri.Query
                ' Remove the leading ? of the query string
                If Not String.IsNullOrEmpty(query) AndAlso query.StartsWith("?") Then
                    ' Uri.Query keeps its leading "?", so "?Background=yes&Info=x" becomes
                    ' "Background=yes&Info=x"; a key missing from the query yields Nothing below.
                    query = query.Substring(1)
                End If
                Dim queryParameters = HttpUtility.ParseQueryString(query)
                DX.InitialGlobalExecutionParameters.ExecutingSSObjectKeyString = queryParameters("ExecutingSSObjectKey")
                DX.InitialGlobalExecutionParameters.CustomerSSObjectKeyString = queryParameters("CustomerSSObjectKey")
                DX.InitialGlobalExecutionParameters.ExecutorInfo = queryParameters("Info")
                ' Appending "" turns a missing value into an empty string so ToUpper cannot fail;
                ' "yes" in any casing gives True, anything else False.
                DX.InitialGlobalExecutionParameters.Background = ((queryParameters("Background") & "").ToUpper() = "YES")
                DX.InitialGlobalExecutionParameters.LocalScript = queryParameters("LocalScript")
                DX.InitialGlobalExecutionParameters.FRG8 = queryParameters("FRG8")
                Dim CheckforExecutingScript As Boolean = True
                ' Select Case on True picks the first Case whose expression is True, so Background
                ' wins: "Background=YES&LocalScript=a" gives DXBackgroundExecution.
                Select Case CheckforExecutingScript
                    Case DX.InitialGlobalExecutionParameters.Background
                        DX.InitialGlobalExecutionParameters.ExecutionMode = ExecutionParameters.EnumSmartDataApplicationMode.DXBackgroundExecution
                    ' A present but empty value such as "LocalScript=" parses as an empty string,
                    ' not Nothing, so it still selects shortcut mode.
                    Case DX.InitialGlobalExecutionParameters.LocalScript IsNot Nothing Or DX.InitialGlobalExecutionParameters.ExecutingSSObjectKeyString IsNot Nothing
                        DX.InitialGlobalExecutionParameters.ExecutionMode = ExecutionParameters.EnumSmartDataApplicationMode.DXStartFromShortCut
                    Case Else
                        ' With neither Background nor a script or executing key, the default mode
                        ' is written again.
                        DX.InitialGlobalExecutionParameters.ExecutionMode = ExecutionParameters.EnumSmartDataApplicationMode.UserCloudObjectMaintenance
                End Select

                ' Logs the parsed parameters and the chosen mode for diagnosis.
                AddtoEventLog($"SmartData URL Activation:" & vbCrLf &
                $"Executing ObjectKey = {DX.InitialGlobalExecutionParameters.ExecutingSSObjectKeyString}" & vbCrLf &
                $"Customer ObjectKey = {DX.InitialGlobalExecutionParameters.CustomerSSObjectKeyString}" & vbCrLf &
                $"Info = {DX.InitialGlobalExecutionParameters.ExecutorInfo}" & vbCrLf &
                $"ExecutionMode = {DX.InitialGlobalExecutionParameters.ExecutionMode.ToString})" & vbCrLf &
                $"LocalScript = {DX.InitialGlobalExecutionParameters.LocalScript}"
                )
            Catch ex As Exception
                ' Parameters assigned before the failure keep their values.
                AddtoEventLog($"Error parsing protocol URI: {ex.Message}Parsing Error")
            End Try
        End Sub

        ''' <summary>
        ''' Creates a Windows shortcut file at ShortCutPath pointing to TargetName through the WSH
        ''' COM object; any failure is logged and reported as False.
        ''' </summary>
        Private Function CreateShortCut(TargetName As String, ShortCutPath As String) As Boolean
            Try
                Dim oShell As New WshShell
                Dim oLink As IWshShortcut = DirectCast(oShell.CreateShortcut(ShortCutPath), IWshShortcut)
                oLink.TargetPath = TargetName
                oLink.Save()
            Catch ex As Exception
                AddtoEventLog("Unable to create Link" & ex.Message)
                Return False
            End Try
            Return True
        End Function


    End Class
End Namespace
