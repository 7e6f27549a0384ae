' Runs a line-oriented web script against a Chrome browser driven through Selenium, one statement
' at a time, and reports how each data row ended. A shared session is opened once by
' CreateNewOrUseExisting, whose constructor starts Chrome. It ends through StopSession or through
' the cleanup list it registers with. ExecuteScript pulls statements with DXStatement.FindNext and
' keeps a stack of IF results to skip blocks. Locator commands go through GetElement,
' GetElementInContext, WaitDriver.Until and ElementFound, which filter matches with CheckElement
' inside the current SearchContext. The fields SearchContext and WebElementBaseForRelativeLocators
' carry the active shadow root and the previously found element from one statement to the next. On
' failure, GetErrorMessageIfExists scores visible page text for a user-facing message, and
' HandleException rethrows or, in debug mode, lets the user ignore or edit the statement.
Imports System.IO
Imports System.Threading
Imports System.Text.Json
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Interactions
Imports OpenQA.Selenium.Support.UI
Imports OpenQA.Selenium.Support.Extensions
Imports System.Linq.Expressions

''' <summary>
''' Owns one ChromeDriver together with the Actions and WebDriverWait objects built on it; Dispose
''' quits that driver, and the instance adds itself to the script status cleanup list when the
''' session opens.
''' </summary>
Public Class WebAutomation
    Implements IDisposable

    ''' <summary>
    ''' Chosen by the DEBUG statement. StopAfterEach prompts after every statement that completes,
    ''' and HandleException prompts on errors for any level other than None, because it tests the
    ''' value as a Boolean.
    ''' </summary>
    Enum EnumDebugLevel
        None
        SlowDown
        StopOnErrorsOnly
        StopAfterEach
    End Enum

    ''' <summary>
    ''' Result of ExecuteScript: Ok when the end of the script is reached, Failed for errors mapped
    ''' to a row message, ExitedCurrent for EXIT with any argument but ALL, and ExitedAll for EXIT
    ''' ALL, syntax errors, unrecognised WAIT forms and exceptions that match no specific handler.
    ''' </summary>
    Enum EnumWebScriptExecutionStatus
        Ok
        Failed
        ExitedCurrent
        ExitedAll
    End Enum

    Enum EnumHandlingMode
        Dismiss
        Accept
        GetText
        SetText
    End Enum

    ''' <summary>
    ''' Match filter used by CheckElement: Visible and Clickable apply the same displayed, enabled
    ''' and non-zero-size test, while Present accepts every element the locator returns.
    ''' </summary>
    Enum EnumWaitOption
        Visible
        Clickable
        Present
    End Enum

    ''' <summary>
    ''' Accepted locator method names, compared against the upper-cased method part of the first
    ''' statement argument. The last five are the relative prefixes written before a colon, as in
    ''' ABOVEFOUND:XPATH, and GetElementInContext compares against the same strings.
    ''' </summary>
    Structure SelectMethods
        Const XPATH = "XPATH"
        Const NAME = "NAME"
        Const ID = "ID"
        Const CSS = "CSS"
        Const Class_ = "CLASS"
        Const TAG = "TAG"
        Const ofLABEL = "OFLABEL"
        Const ANYTEXT = "ANYTEXT"
        Const ANYBUTTON = "ANYBUTTON"
        Const Current = "CURRENT"
        Const Found = "FOUND"
        Const RelativeFromCurrentIndex = "RELATIVE"
        Const TabIndex = "RELATIVETAB"
        Const ABOVE = "ABOVEFOUND"
        Const BELOW = "BELOWFOUND"
        Const LEFT = "LEFTFOUND"
        Const RIGHT = "RIGHTFOUND"
        Const NEAR = "NEARFOUND"
    End Structure

    ''' <summary>
    ''' Statement grammar handed to DXStatement.FindNext when ExecuteScript reads the next
    ''' statement; shared by every instance.
    ''' </summary>
    Shared Property DXLanguage As DXLanguageBase = New DXLanguageWebScripting()
    ''' <summary>
    ''' Status, logging and data-table owner for every statement this session runs; set in
    ''' NewChromeSession.
    ''' </summary>
    Private MyDXObject As _BL_GENERICITem_BaseClass
    ''' <summary>
    ''' Construction opens the browser at once, so a failure to start Chrome surfaces as an
    ''' exception from New.
    ''' </summary>
    Sub New(DXObject As _BL_GENERICITem_BaseClass, hidden As Boolean)
        NewChromeSession(DXObject, hidden)
    End Sub

    Private WithEvents driver As IWebDriver
    Dim WaitDriver As WebDriverWait
    Dim options As ChromeOptions
    Dim Act As Actions
    ''' <summary>
    ''' Seconds WaitDriver waits for a locator by default; the element form of WAIT lowers the
    ''' timeout to one second and puts this value back afterwards.
    ''' </summary>
    Const DefaultTimeOut = 15

    ''' <summary>
    ''' Root that ElementFound and GetPossibleElements search: the whole page by default, or a
    ''' shadow root after SHADOWROOT. ExecuteScript resets it to the driver at the start of every
    ''' run.
    ''' </summary>
    Private SearchContext As ISearchContext
    ''' <summary>
    ''' Element found by the statement before the current one; ExecuteScript copies FoundWebElement
    ''' here before each statement so that the FOUND, RELATIVE and ABOVEFOUND-style locators refer
    ''' back to it.
    ''' </summary>
    Private WebElementBaseForRelativeLocators As IWebElement

    ''' <summary>
    ''' The single shared session used through CreateNewOrUseExisting and StopSession.
    ''' </summary>
    Private Shared CurrentSession As WebAutomation

    ''' <summary>
    ''' Only the first call starts Chrome; later calls keep the existing session, even when they
    ''' pass a different object or hidden flag.
    ''' </summary>
    Shared Sub CreateNewOrUseExisting(DXObject As _BL_GENERICITem_BaseClass, hidden As Boolean)
        If CurrentSession Is Nothing Then CurrentSession = New WebAutomation(DXObject, hidden)
    End Sub

    ''' <summary>
    ''' Requires a current session; Dispose quits the browser, and clearing the field lets the next
    ''' CreateNewOrUseExisting start a fresh one.
    ''' </summary>
    Shared Sub StopSession()
        CurrentSession.Dispose()
        CurrentSession = Nothing
    End Sub

    ''' <summary>
    ''' Starts Chrome, maximised and sized 2500 by 1800, and prepares the helper objects every later
    ''' statement relies on. Returns True when it completes; a driver that cannot start raises an
    ''' exception instead.
    ''' </summary>
    Function NewChromeSession(DXObject As _BL_GENERICITem_BaseClass, hidden As Boolean) As Boolean
        MyDXObject = DXObject
        options = New ChromeOptions()
        options.PageLoadStrategy = PageLoadStrategy.Normal
        ' Headless mode is chosen when the whole process runs in the background or this session
        ' was asked to be hidden.
        If InitialGlobalExecutionParameters.Background Or hidden Then
            options.AddArgument("--headless")
        End If
        options.AddArgument("-start-maximized")
        options.AddArgument("window-size=2500,1800")

        ' Logs the configured Chrome binary location to the technical log.
        DXObject.DXstatus.Add(C_Message.Level.xInformation, options.BinaryLocation, C_Message.InteractionLevel.TechnicalSilent)
        ' Each single driver command may take up to three minutes before the driver reports a
        ' timeout.
        driver = New ChromeDriver(ChromeDriverService.CreateDefaultService(), options, TimeSpan.FromMinutes(3))
        ' The size is applied again after launch; SWITCHTO WINDOW reapplies the same size to each
        ' window it switches to.
        driver.Manage.Window.Size = New Drawing.Size(2500, 1800)
        Act = New Actions(driver)
        ' Explicit wait used by GetElementInContext: it polls every 500 ms for up to
        ' DefaultTimeOut seconds, so 15 seconds gives about 30 polls.
        WaitDriver = New WebDriverWait(driver, TimeSpan.FromSeconds(DefaultTimeOut))
        WaitDriver.PollingInterval = TimeSpan.FromMilliseconds(500)

        ' The two-second implicit wait applies to every FindElements call, so a locator with no
        ' match can spend up to two seconds inside each poll of WaitDriver.
        driver.Manage().Timeouts().ImplicitWait = New TimeSpan(0, 0, 2)
        ' Registers this object so the script status disposes it, quitting Chrome, when the run
        ' cleans up.
        DXObject.DXStatus.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.DisposableObject, "Chrome Session", Me)

        Return True
    End Function

    Public Sub EventElementClicked(Sender As Object, e As OpenQA.Selenium.Support.Events.WebElementEventArgs)
    End Sub

    ''' <summary>
    ''' Diagnostic handler: shows the focused element's attributes and those of up to three
    ''' ancestors in a modal window.
    ''' </summary>
    Public Sub GetAttributes_Click(sender As Object, e As EventArgs)
        DisplayInfo("Attributes of currently focused element", String.Join(vbCrLf, GetAttributesOfCurrent()))
    End Sub

    ''' <summary>
    ''' Starts at the element with keyboard focus and walks up through parentElement by JavaScript
    ''' at most three times, stopping early when the parent is Nothing. Ancestor attributes follow
    ''' the single 'Parent Element:' header one after another, nearest ancestor first.
    ''' </summary>
    Public Function GetAttributesOfCurrent() As List(Of String)
        Dim Attributes As New List(Of String)
        Dim Element As IWebElement = driver.SwitchTo().ActiveElement()
        Attributes.Add("Current Element:")
        Attributes.AddRange(GetAttributesOfWebElement(Element))
        Attributes.Add("Parent Element:")
        For i = 1 To 3
            Element = driver.ExecuteJavaScript(Of IWebElement)("return arguments[0].parentElement", Element)
            If Element Is Nothing Then Exit For
            Attributes.AddRange(GetAttributesOfWebElement(Element))
        Next
        Return Attributes
    End Function

    ''' <summary>
    ''' Shows the text read-only in a monospace box inside a modal dialog three times the default
    ''' form width; Using disposes the form once the dialog closes.
    ''' </summary>
    Private Sub DisplayInfo(Title As String, Info As String)
        Using InfoForm As New Form
            Dim InfoBox As New TextBox
            InfoForm.Text = Title
            InfoForm.StartPosition = FormStartPosition.CenterParent
            InfoForm.Size = New Drawing.Size(InfoForm.Size.Width * 3, InfoForm.Size.Height)
            InfoBox.Multiline = True
            InfoBox.ScrollBars = ScrollBars.Both
            InfoBox.Dock = DockStyle.Fill
            InfoBox.ReadOnly = True
            InfoBox.Font = New Drawing.Font(Drawing.FontFamily.GenericMonospace, 12.0F)
            InfoForm.Controls.Add(InfoBox)
            InfoBox.Text &= Info
            ' Clearing the active control and the selection keeps the text from opening fully
            ' highlighted.
            InfoForm.ActiveControl = Nothing
            InfoBox.DeselectAll()
            InfoForm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Lists every element in the current search context that passes the Visible test, one
    ''' dash-separated block per element, in a modal window.
    ''' </summary>
    Public Sub GetVisibleElements_Click(sender As Object, e As EventArgs)
        Dim Info As String = ""
        Dim Elements = GetPossibleElements(EnumWaitOption.Visible)
        For Each Element In Elements
            Info &= "-------------------------------------------------"
            Info &= String.Join(vbCrLf, GetAttributesOfWebElement(Element))
            Info &= vbCrLf
        Next
        DisplayInfo("Attributes of all available elements", String.Join(vbCrLf, {Info}))
    End Sub

    ''' <summary>
    ''' Shows the 1-based window number and the attributes of the shadow host around the focused
    ''' element, found through getRootNode() and its host property; when no host comes back,
    ''' GetAttributesOfWebElement yields no lines.
    ''' </summary>
    Public Sub GetShadowRoot_Click(sender As Object, e As EventArgs)
        Dim Attributes As New List(Of String)
        Dim Element As IWebElement = driver.SwitchTo().ActiveElement()
        ' WindowHandles is 0-based, hence the +1; SWITCHTO WINDOW uses the same 1-based numbering.
        Attributes.Add("Window number: " & (driver.WindowHandles.IndexOf(driver.CurrentWindowHandle) + 1))
        Dim RootNode As IWebElement = driver.ExecuteJavaScript(Of IWebElement)("return arguments[0].getRootNode()", Element)
        Dim RootHost As IWebElement = driver.ExecuteJavaScript(Of IWebElement)("return arguments[0].host", RootNode)
        Attributes.Add("Root Node Host:")
        Attributes.AddRange(GetAttributesOfWebElement(RootHost))
        DisplayInfo("Host of ShadowRoot", String.Join(vbCrLf, Attributes))
    End Sub

    ''' <summary>
    ''' A candidate error text and its score, built and ranked by GetErrorMessageIfExists.
    ''' </summary>
    Public Class MessageProbability
        Property Message As String
        Property ProbabilityPoints As Integer
    End Class

    ''' <summary>
    ''' Runs one script against the open browser for one data row and returns how it ended. Counter
    ''' and TotalCount give this run's position among all runs, and ChromeCounter and FailedCounter
    ''' feed IFSTATUS. Parallel suppresses dialogs, and UploadStatus with DR receive a row message.
    ''' Statements are read in order from MyDxPosition; each executed statement gets the
    ''' StopAfterEach prompt and the document-ready wait unless it leaves through Continue Do. The
    ''' Finally block resets the browser for the next run unless this is the last one.
    ''' </summary>
    Async Function ExecuteScript(Script As String, TotalCount As Integer, Counter As Integer, ChromeCounter As Integer, FailedCounter As Integer, Parallel As Boolean, UploadStatus As BL_UploadStatus, DR As DataRow, DXStatus As C_DXSTATUS_BaseClass, CT As CancellationToken) As Task(Of EnumWebScriptExecutionStatus)
        Dim dxsresponse As String
        ' Turned on and off by WAIT(DOCUMENT, ON|OFF) and checked after every completed statement.
        Dim WaitForDocumentReady As Boolean = True
        Dim IfCollection As New List(Of Boolean)
        Dim IfResult As Boolean
        ' Starts at None for each run; only DEBUG changes it.
        Dim DebugLevel As EnumDebugLevel = EnumDebugLevel.None
        Dim DebugStartTime As DateTime? = Nothing
        ' Character offset at which FindNext looks for the next statement.
        Dim MyDxPosition As Integer = 0
        ' Text of the alert read or typed by the last executed statement, tested by
        ' IFSTATUS(ALERT).
        Dim Alerttext As String = Nothing

        ' A Nothing script returns before the Try, so no row message is written and the browser is
        ' not reset.
        If Script Is Nothing Then Return EnumWebScriptExecutionStatus.Ok

        ' Per-run state: no previous element, and searches start again at the whole page rather
        ' than at a shadow root kept from the last run.
        WebElementBaseForRelativeLocators = Nothing
        Dim FoundWebElement As IWebElement = Nothing
        SearchContext = driver
        Dim DXS As DXStatement = Nothing

        Try
            Do
                ' Parses the next statement at or after MyDxPosition, resolving variables and
                ' properties; Nothing means the end of the script, which leaves the loop and leads
                ' to the Ok result.
                DXS = DXStatement.FindNext(MyDXObject, Script, MyDxPosition, False, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, DXLanguage, -1)
                If DXS Is Nothing Then Exit Do
                ' Moves past the statement before it runs, so a Continue Do anywhere below goes on
                ' to the next one; a debug Retry overwrites MyDxPosition to read the same spot
                ' again.
                MyDxPosition = DXS.StatementEnds + 1

                ' Only statements of type DXOther are executed; any other statement type is passed
                ' over.
                If DXS.DXStatementType = DXStatement.DXStatementTypes.DXOther Then
                    ' Progress text, e.g. 'Processing Web Automation 3 out of 10', is refreshed
                    ' for every executed statement, including IF, ELSE and ENDIF.
                    Await DXStatus.MyDXScriptStatus.UpdateProcessAsync(CT, "Processing Web Automation " & Counter & " out of " & TotalCount, False)
                    ' Copied before the statement runs, so relative locators see the element found
                    ' by the previous statement, not one this statement finds.
                    WebElementBaseForRelativeLocators = FoundWebElement

                    ' IfCollection is a stack of branch flags with the innermost at index 0. A new
                    ' IF-type statement evaluates only when the stack is empty or its top is True;
                    ' otherwise it pushes False unevaluated, so a block nested in a skipped block
                    ' stays skipped and its arguments are never checked. Example: a false IF gives
                    ' [False]; a nested IFSTATUS gives [False, False]; its ELSE sees a False
                    ' parent and changes nothing; two ENDIFs empty the stack.
                    Select Case UCase(DXS.Token)

                        'If/Else coding 
                        Case "IFELEMENT"
                            If IfCollection.Count = 0 OrElse IfCollection(0) Then
                                Dim CurrentTest = DXS.Arguments(0).ToUpper

                                'IFElement(Found/NotFound)
                                Select Case CurrentTest
                                    Case "FOUND"
                                        ' FoundWebElement is Nothing after any failed statement
                                        ' and after switching to the top frame or to a window, so
                                        ' FOUND tests the outcome of the last locating statement.
                                        IfResult = Not FoundWebElement Is Nothing
                                    Case "NOTFOUND"
                                        IfResult = FoundWebElement Is Nothing
                                    ' Any other test word is a syntax error, which ends the whole
                                    ' run with ExitedAll.
                                    Case Else : Throw New DXWebSyntaxException("Incorrect IFELEMENT() parameter " & CurrentTest)
                                End Select
                                ' The new result becomes the top of the stack and governs the
                                ' statements up to the matching ELSE or ENDIF.
                                IfCollection.Insert(0, IfResult)
                            Else
                                IfCollection.Insert(0, False)
                            End If

                        Case "IFSTATUS"
                            If IfCollection.Count = 0 OrElse IfCollection(0) Then
                                Select Case DXS.Arguments(0).ToUpper
                                    ' FIRSTRUN is the first run in the current Chrome session
                                    ' (ChromeCounter = 1), VERYFIRSTRUN the first run overall
                                    ' (Counter = 1), and VERYLASTRUN the run where Counter equals
                                    ' TotalCount, e.g. run 10 of 10.
                                    Case "FIRSTRUN"
                                        IfResult = ChromeCounter = 1
                                    Case "VERYFIRSTRUN"
                                        IfResult = Counter = 1
                                    Case "VERYLASTRUN"
                                        IfResult = TotalCount = Counter
                                    Case "ANYFAILED"
                                        IfResult = FailedCounter > 0
                                    ' True only when the executed statement just before captured
                                    ' alert text, because Alerttext is cleared at the start of
                                    ' every executed non-IF statement; IF-type statements do not
                                    ' clear it.
                                    Case "ALERT"
                                        IfResult = Alerttext IsNot Nothing
                                    Case "ERRORSTATUS"
                                        ' Checks whether the status collected so far is at the
                                        ' error level.
                                        IfResult = MyDXObject.DXstatus.StatusEnum = StatusHelper.SLevels.Errors
                                    Case Else : Throw New DXWebSyntaxException("Incorrect IFSTATUS() parameter " & DXS.Arguments(0))
                                End Select
                                IfCollection.Insert(0, IfResult)
                            Else
                                IfCollection.Insert(0, False)
                            End If

                        Case "IF"
                            If IfCollection.Count = 0 OrElse IfCollection(0) Then
                                ' Arguments(1) is the operator between the operands in
                                ' Arguments(0) and Arguments(2), e.g. IF(x, <>, y); any other
                                ' operator is a syntax error.
                                Select Case DXS.Arguments(1)
                                    Case "="
                                        IfResult = DXS.Arguments(0) = DXS.Arguments(2)
                                    Case ">"
                                        IfResult = DXS.Arguments(0) > DXS.Arguments(2)
                                    Case "<"
                                        IfResult = DXS.Arguments(0) < DXS.Arguments(2)
                                    Case "<>"
                                        IfResult = DXS.Arguments(0) <> DXS.Arguments(2)
                                    Case Else : Throw New DXWebSyntaxException("Incorrect IF() comparison operator " & DXS.Arguments(1))
                                End Select
                                IfCollection.Insert(0, IfResult)
                            Else
                                IfCollection.Insert(0, False)
                            End If

                        ' ELSE flips the innermost flag only when it is the outermost level or its
                        ' parent is True. Inside a skipped outer block both branches therefore
                        ' stay False: with [False, False], ELSE keeps the top False.
                        Case "ELSE"
                            If IfCollection.Count > 0 Then
                                If IfCollection.Count = 1 OrElse IfCollection(1) Then
                                    IfCollection(0) = Not IfCollection(0)
                                End If
                            Else
                                Throw New DXWebSyntaxException("Else() without a corresponding IF()")
                            End If

                        ' Pops the innermost flag; an unmatched ENDIF or ELSE is a syntax error
                        ' that ends the run with ExitedAll.
                        Case "ENDIF"
                            If IfCollection.Count > 0 Then
                                IfCollection.RemoveAt(0)
                            Else
                                Throw New DXWebSyntaxException("Endif() without a corresponding IF()")
                            End If

                        Case Else
                            ' Statements under a False flag are passed over entirely, with no
                            ' browser action and no document wait.
                            If IfCollection.Count > 0 AndAlso Not IfCollection(0) Then
                                Continue Do 'we skip this statement until the Endif
                            End If

                            Dim CheckValue As String
                            ' Cleared so that IFSTATUS(ALERT) reflects only the statement just
                            ' executed.
                            Alerttext = Nothing
                            ' The exception is kept and handled after the Try, so that Continue Do
                            ' and the rethrows happen outside the catch block.
                            Dim ex As Exception = Nothing

                            Try
                                '******************************************************************************************************
                                ' *********************** I T   E X E C U T I O N *******************************************************
                                '******************************************************************************************************
                                CheckValue = UCase(DXS.Token)

                                ' JUST CLEAR THE LAST "?"
                                If CheckValue.Last = "?" Then CheckValue = CheckValue.Remove(CheckValue.Length - 1, 1)

                                ' The trailing '?' has been stripped for dispatch, e.g. CLICK?
                                ' runs as CLICK, while DXS.Token keeps it so a failure can be
                                ' treated as optional below.
                                Select Case CheckValue
                                    ' A ':' token runs nothing and skips the debug prompt and the
                                    ' document wait.
                                    Case ":"
                                        Continue Do
                                    ' LOG only records context and a technical message; Continue
                                    ' Do skips the debug prompt and the document wait.
                                    Case "LOG"
                                        'TO HIGHLIGHT A STATEMENT AS "CURRENTLY PROCESSED"
                                        MyDXObject.DXstatus.UpdateFunctionalContext(DXS.Arguments.ElementAtOrDefault(0), DXS.Arguments.ElementAtOrDefault(1))
                                        MyDXObject.DXstatus.Add(C_Message.Level.xInformation, "Processing " & DXS.Arguments.ElementAtOrDefault(0), C_Message.InteractionLevel.TechnicalSilent)
                                        Continue Do
                                    ' LOGSUCCESS records an end-user OK message and then clears
                                    ' the functional context; it goes on into the debug prompt and
                                    ' the document wait.
                                    Case "LOGSUCCESS"
                                        MyDXObject.DXstatus.UpdateFunctionalContext(DXS.Arguments.ElementAtOrDefault(0), DXS.Arguments.ElementAtOrDefault(1))
                                        MyDXObject.DXstatus.Add(C_Message.Level.xOK, "Log Success " & DXS.Arguments.ElementAtOrDefault(0), "1", C_Message.InteractionLevel.EndUser)
                                        MyDXObject.DXstatus.ClearFunctionalContext(True, False)
                                    ' LOGERROR records the error and throws; outside debug mode
                                    ' this ends the run as Failed through HandleException and the
                                    ' DXLikelyMessageException handler below. A '?' suffix does
                                    ' not soften it, because that exception type is not in the
                                    ' optional list. If the page shows a likely message,
                                    ' HandleException throws that text instead of the LOGERROR
                                    ' text.
                                    Case "LOGERROR"
                                        MyDXObject.DXstatus.UpdateFunctionalContext(DXS.Arguments.ElementAtOrDefault(0), DXS.Arguments.ElementAtOrDefault(1))
                                        MyDXObject.DXstatus.Add(C_Message.Level.xError, "Error " & DXS.Arguments.ElementAtOrDefault(0), "1", C_Message.InteractionLevel.EndUser)
                                        MyDXObject.DXstatus.ClearFunctionalContext(True, False)
                                        Throw New DXLikelyMessageException(DXS.Arguments.ElementAtOrDefault(0))
                                    ' The target is resolved including secure properties and must
                                    ' form an absolute Uri; a malformed value raises an exception
                                    ' that is handled like any other statement failure.
                                    Case "URL"
                                        Dim url As New Uri(MyDXObject.DXCP(DXS.Arguments(0), DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing))
                                        driver.Navigate().GoToUrl(url)
                                    ' Compares the current URL with the resolved argument exactly,
                                    ' after trimming only; any difference is a validation failure,
                                    ' which a '?' suffix turns into a skip.
                                    Case "CHECKURL"
                                        If driver.Url.Trim <> MyDXObject.DXCP(DXS.Arguments(0), DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Nothing).Trim Then
                                            Throw New DXWebValidationException($"Check Url has failed. URL should be '{DXS.Arguments(0)}', but it is '{driver.Url}'")
                                        End If
                                        Continue Do
                                    ' FIELD(method, selection, value) finds a visible element and
                                    ' replaces its content. A value written as two double quotes
                                    ' clears the field with Click and Clear. Any other value is
                                    ' resolved, including secure properties, and typed after
                                    ' Ctrl+A so it overwrites the existing text.
                                    Case "FIELD"
                                        FoundWebElement = GetElement(DXS, EnumWaitOption.Visible)
                                        If FoundWebElement Is Nothing Then Throw New DXWebElementNotFound("Could not find web element for FIELD")
                                        ' Fewer than three arguments is a syntax error and ends
                                        ' the run with ExitedAll.
                                        If DXS.Arguments.Count < 3 Then Throw New DXWebSyntaxException("Not enough arguments for FIELD")
                                        Dim v = (NZ(DXS.Arguments(2), "")).Trim
                                        'we send key value to the eleemnt that was found by Findgroup
                                        If v = """""" Then
                                            FoundWebElement.Click()
                                            FoundWebElement.Clear()
                                        Else
                                            FoundWebElement.SendKeys(Keys.Control & "a")
                                            FoundWebElement.SendKeys(MyDXObject.DXCP(DXS.Arguments(2), DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing))
                                        End If
                                    ' Copies the element's visible text into row 0 of the object's
                                    ' current data table, in the column named by the third
                                    ' argument, creating the table, column or row when missing.
                                    ' Example: GETFIELD(ID, total, Amount) sets Rows(0)("Amount");
                                    ' a later GETFIELD to the same column overwrites it.
                                    Case "GETFIELD"
                                        FoundWebElement = GetElement(DXS, EnumWaitOption.Visible)
                                        If MyDXObject.CurrentDataTable Is Nothing Then MyDXObject.CurrentDataTable = New DataTable
                                        If Not MyDXObject.CurrentDataTable.Columns.Contains(DXS.Arguments(2)) Then MyDXObject.CurrentDataTable.Columns.Add(DXS.Arguments(2), GetType(String))
                                        Dim CurrentRow As DataRow
                                        If MyDXObject.CurrentDataTable.Rows.Count = 0 Then
                                            CurrentRow = MyDXObject.CurrentDataTable.NewRow
                                            MyDXObject.CurrentDataTable.Rows.Add(CurrentRow)
                                        Else
                                            CurrentRow = MyDXObject.CurrentDataTable.Rows(0)
                                        End If
                                        CurrentRow(DXS.Arguments(2)) = FoundWebElement.Text

                                    ' Unlike FIELD, TYPE sends the resolved text without selecting
                                    ' or clearing, so it adds to what the field already holds.
                                    Case "TYPE"
                                        FoundWebElement = GetElement(DXS, EnumWaitOption.Visible)
                                        FoundWebElement.SendKeys(MyDXObject.DXCP(DXS.Arguments(2), DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing))

                                    ' scrollIntoView(true) aligns the element's top with the top
                                    ' of the visible area.
                                    Case "SCROLLTO"
                                        FoundWebElement = GetElement(DXS, EnumWaitOption.Visible)
                                        driver.ExecuteJavaScript("arguments[0].scrollIntoView(true);", FoundWebElement)

                                    ' Compares the page title with the literal argument, trimmed
                                    ' and case-insensitive; the argument is not resolved as the
                                    ' FIELD and URL arguments are.
                                    Case "CHECKTITLE"
                                        If driver.Title.ToUpper.Trim <> (DXS.Arguments(0).ToUpper.Trim) Then Throw New DXWebValidationException($"Page Title validation failed. Title should be '{DXS.Arguments(0)}', but it is '{driver.Title}'")
                                        Continue Do

                                    ' Compares the element's visible text with the third argument,
                                    ' trimmed but case-sensitive.
                                    Case "CHECKFIELD"
                                        FoundWebElement = GetElement(DXS, EnumWaitOption.Visible)
                                        If FoundWebElement.Text.Trim <> DXS.Arguments(2).Trim Then
                                            Throw New DXWebValidationException($"Field Check has failed. Field should be '{DXS.Arguments(2)}', but it is '{FoundWebElement.Text}'")
                                        End If
                                        Continue Do

                                    ' FIND only requires the element to exist, not to be visible;
                                    ' its result feeds IFELEMENT, FOUND, the relative locators and
                                    ' SWITCHTO(FRAME).
                                    Case "FIND"
                                        FoundWebElement = GetElement(DXS, EnumWaitOption.Present)

                                    ' Tag names are compared case-insensitively, e.g. 'INPUT'
                                    ' matches an input element.
                                    Case "CHECKTAG"
                                        FoundWebElement = GetElement(DXS, EnumWaitOption.Visible)
                                        If FoundWebElement.TagName.ToUpper.Trim <> DXS.Arguments(2).ToUpper.Trim Then
                                            Throw New DXWebValidationException($"Check Tag has failed. Tag should be '{DXS.Arguments(2)}', but it is '{FoundWebElement.TagName}'")
                                        End If
                                        Continue Do

                                    ' Clickable uses the same displayed, enabled and non-zero-size
                                    ' test as Visible in CheckElement.
                                    Case "CLICK"
                                        FoundWebElement = GetElement(DXS, EnumWaitOption.Clickable)
                                        FoundWebElement.Click()

                                    ' SelectElement requires a select element, and SelectByText
                                    ' with False picks the option whose text matches exactly, not
                                    ' partially.
                                    Case "SELECTVALUE"
                                        FoundWebElement = GetElement(DXS, EnumWaitOption.Clickable)
                                        Dim element = New OpenQA.Selenium.Support.UI.SelectElement(FoundWebElement)
                                        element.SelectByText(DXS.Arguments(2), False)

                                    ' Moves the pointer onto the element, then sends a lone Shift
                                    ' key press to give it keyboard focus without typing
                                    ' characters; a failure there is reported as not found.
                                    Case "FOCUS"
                                        FoundWebElement = GetElement(DXS, EnumWaitOption.Visible)
                                        Act.MoveToElement(FoundWebElement).Perform()
                                        Try
                                            FoundWebElement.SendKeys(Keys.Shift)
                                        Catch ex3 As Exception
                                            Throw New DXWebElementNotFound("Unable to set focus to Reference Web Element", ex3)
                                        End Try

                                    ' With fewer than two arguments, or with OFF or an empty first
                                    ' argument, searches return to the whole page. Otherwise the
                                    ' located host's shadow root becomes SearchContext for every
                                    ' following locator until it is reset or the next run starts.
                                    Case "SHADOWROOT"
                                        If DXS.Arguments.Count < 2 OrElse DXS.Arguments(0).ToUpper = "OFF" Or DXS.Arguments(0).ToUpper = "" Then
                                            'We reset the search context to html enire document
                                            SearchContext = driver
                                        Else
                                            FoundWebElement = GetElement(DXS, EnumWaitOption.Present)
                                            SearchContext = NewShadowRoot(FoundWebElement)
                                        End If

                                    ' Window numbers are 1-based: SWITCHTO(WINDOW, 2) selects
                                    ' WindowHandles(1), and the new window is resized to 2500 by
                                    ' 1800.
                                    Case "SWITCHTO"
                                        Select Case DXS.Arguments(0).ToUpper
                                            Case "WINDOW"
                                                driver.SwitchTo().Window(driver.WindowHandles(CInt(DXS.Arguments(1)) - 1))
                                                driver.Manage().Window.Size = New Drawing.Size(2500, 1800)

                                                MyDXObject.DXstatus.Add(C_Message.Level.xInformation, $"Window New Size is {driver.Manage().Window.Size.Width} X {driver.Manage().Window.Size.Height})", C_Message.InteractionLevel.TechnicalSilent)
                                                FoundWebElement = Nothing

                                            ' Three forms. With no frame argument, the element
                                            ' from the previous statement is entered, e.g. after
                                            ' FIND, and no element is a not-found failure. With 0
                                            ' or MAIN the top document is selected; otherwise a
                                            ' path is followed from the top document.
                                            Case "FRAME"
                                                Select Case True
                                                    Case DXS.Arguments.Count < 2
                                                        'Switches to the enabled frame, wheter it is the same as the main or not. dflt action
                                                        If FoundWebElement Is Nothing Then Throw New DXWebElementNotFound("WebElement was not available to switch to. Maybe Find() statement failed?")
                                                        driver.SwitchTo.Frame(FoundWebElement)
                                                    Case DXS.Arguments.Count = 2 And (DXS.Arguments(1).Trim = "0" Or DXS.Arguments(1).Trim = "MAIN")
                                                        'Switching to MAIN frame so the FoundWebElement apoints to Main 
                                                        driver.SwitchTo.DefaultContent()
                                                        Try
                                                            FoundWebElement = driver.ExecuteJavaScript(Of IWebElement)("return window.frameElement")
                                                        Catch ex4 As Exception
                                                        End Try
                                                    Case Else
                                                        'The Arguments can only be an index or a name. Numbers fromt he left and Names from the right
                                                        driver.SwitchTo().DefaultContent()
                                                        ' Each further argument is one level of the frame
                                                        ' path: all-digit values are 1-based indexes and
                                                        ' others are names or ids with quotes removed.
                                                        ' Example: SWITCHTO(FRAME, 2, "login") enters frame
                                                        ' index 1 and then the frame named login inside it.
                                                        For Each FrName In DXS.Arguments.Skip(1)
                                                            'important as a group of number fails lucky parser
                                                            If FrName.All(Function(x) Char.IsDigit(x)) Then
                                                                driver.SwitchTo.Frame(CInt(FrName) - 1)
                                                            Else
                                                                driver.SwitchTo.Frame(UnQuote(FrName, """"))
                                                            End If
                                                        Next
                                                        ' window.frameElement is the element that hosts the
                                                        ' current frame; if the script cannot return it, the
                                                        ' exception is ignored and FoundWebElement keeps its
                                                        ' previous value.
                                                        Try
                                                            FoundWebElement = driver.ExecuteJavaScript(Of IWebElement)("return window.frameElement")
                                                        Catch ex5 As Exception
                                                        End Try
                                                End Select

                                            ' With only one argument, the open alert's text is
                                            ' logged and kept for IFSTATUS(ALERT), and no alert is
                                            ' a not-found failure. The second argument must be
                                            ' ACCEPT, DISMISS or TEXT, written in upper case; TEXT
                                            ' types the third argument into a prompt and keeps it
                                            ' as Alerttext.
                                            Case "ALERT"
                                                Select Case True
                                                    Case DXS.Arguments.Count = 1
                                                        Alerttext = GetAlertText()
                                                        If Alerttext Is Nothing Then
                                                            Throw New DXWebElementNotFound("Alert not found")
                                                        Else
                                                            MyDXObject.DXstatus.Add(C_Message.Level.xInformation, "Alert: " & Alerttext, C_Message.InteractionLevel.EndUser)
                                                            Continue Do
                                                        End If
                                                    Case DXS.Arguments(1) = "ACCEPT" : driver.SwitchTo.Alert.Accept()
                                                    Case DXS.Arguments(1) = "DISMISS" : driver.SwitchTo.Alert.Dismiss()
                                                    Case DXS.Arguments(1) = "TEXT"
                                                        Alerttext = DXS.Arguments(2)
                                                        driver.SwitchTo.Alert.SendKeys(Alerttext)
                                                    Case Else : Throw New DXWebSyntaxException("Incorrect Alert Parameter: " & DXS.Arguments(1))
                                                End Select

                                            ' Steps up one frame level and, as for FRAME, tries to
                                            ' set FoundWebElement to the hosting frame element.
                                            Case "PARENTFRAME"
                                                driver.SwitchTo().ParentFrame()
                                                Try
                                                    FoundWebElement = driver.ExecuteJavaScript(Of IWebElement)("return window.frameElement")
                                                Catch ex6 As Exception
                                                End Try
                                        End Select

                                    ' EXIT(ALL) returns ExitedAll and every other argument returns
                                    ' ExitedCurrent. Both returns still run the Finally block but
                                    ' skip the OK row message.
                                    Case "EXIT"
                                        Select Case DXS.Arguments(0).ToUpper.Trim
                                            Case "ALL"
                                                MyDXObject.DXstatus.Add(C_Message.Level.xInformation, "Exiting Web Script (All)", C_Message.InteractionLevel.TechnicalSilent)
                                                Return EnumWebScriptExecutionStatus.ExitedAll
                                            Case "CURRENT", ""
                                                MyDXObject.DXstatus.Add(C_Message.Level.xInformation, "Exiting Web Script for current", C_Message.InteractionLevel.TechnicalSilent)
                                                Return EnumWebScriptExecutionStatus.ExitedCurrent
                                            Case Else
                                                Return EnumWebScriptExecutionStatus.ExitedCurrent
                                        End Select

                                    ' WAIT(USER) shows a blocking dialog only in interactive,
                                    ' non-parallel runs. WAIT(SECONDS, n) sleeps n seconds with
                                    ' fractions allowed, e.g. 1.5 gives 1500 ms, and skips the
                                    ' document wait.
                                    Case "WAIT"
                                        Select Case DXS.Arguments(0).ToUpper
                                            Case "USER"
                                                If Not (InitialGlobalExecutionParameters.Background Or Parallel) Then
                                                    MessageBox.Show("Click OK to continue", "Waiting for user")
                                                End If
                                            Case "SECONDS"
                                                Thread.Sleep(CInt(CDbl(DXS.Arguments(1)) * 1000))
                                                Continue Do
                                            ' WAIT(DOCUMENT, ON|OFF) switches the automatic
                                            ' document-ready wait after each statement; with any
                                            ' other argument count it waits once now. Any other
                                            ' second argument ends the run with ExitedAll.
                                            Case "DOCUMENT"
                                                If DXS.Arguments.Count = 2 Then
                                                    Select Case DXS.Arguments(1).ToUpper
                                                        Case "ON" : WaitForDocumentReady = True
                                                        Case "OFF" : WaitForDocumentReady = False
                                                        Case Else
                                                            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Unrecognized Web Script Command", DXS.Token, C_Message.InteractionLevel.TechnicalSilent)
                                                            Return EnumWebScriptExecutionStatus.ExitedAll
                                                    End Select
                                                Else
                                                    WaitUntilDocumentReady()
                                                End If

                                            ' Element wait in the form WAIT(method, selection,
                                            ' condition, seconds), e.g. WAIT(ID, spinner,
                                            ' NOTVISIBLE, 30). Positive conditions poll until a
                                            ' match appears; the NOT conditions poll until no
                                            ' match appears. Any argument count other than four
                                            ' ends the run with ExitedAll.
                                            Case Else
                                                Select Case DXS.Arguments.Count
                                                    Case 4
                                                        Dim StartTime = Now.ToUniversalTime
                                                        Dim Seconds = CInt(DXS.Arguments(3))
                                                        Dim SkipOnTimeOut As Boolean = False
                                                        Dim WaitOption As EnumWaitOption
                                                        Select Case DXS.Arguments(2).ToUpper
                                                            Case "VISIBLE"
                                                                WaitOption = EnumWaitOption.Visible
                                                            Case "NOTVISIBLE"
                                                                WaitOption = EnumWaitOption.Visible
                                                                SkipOnTimeOut = True
                                                            Case "PRESENT"
                                                                WaitOption = EnumWaitOption.Present
                                                            Case "NOTPRESENT"
                                                                WaitOption = EnumWaitOption.Present
                                                                SkipOnTimeOut = True
                                                            Case "CLICKABLE"
                                                                WaitOption = EnumWaitOption.Clickable
                                                            Case "NOTCLICKABLE"
                                                                WaitOption = EnumWaitOption.Clickable
                                                                SkipOnTimeOut = True
                                                            Case Else
                                                                Throw New DXWebSyntaxException("Incorrect Exit Parameter: " & DXS.Arguments(0).ToUpper)
                                                        End Select

                                                        ' Each GetElement attempt is limited to one second,
                                                        ' so the outer loop, not WaitDriver, decides the
                                                        ' total duration; the default timeout is restored
                                                        ' after the loop.
                                                        Thread.Sleep(500)
                                                        WaitDriver.Timeout = New TimeSpan(0, 0, 1)
                                                        ' When the deadline passes, the loop ends and the
                                                        ' statement completes in either mode without raising
                                                        ' an exception.
                                                        Do
                                                            Try
                                                                Dim FoundElement = GetElement(DXS, WaitOption)
                                                                If Not SkipOnTimeOut Then
                                                                    If FoundElement IsNot Nothing Then Exit Do
                                                                Else
                                                                    If FoundElement IsNot Nothing Then
                                                                        'The option is "Notvisible", Notpresent OR notclickable
                                                                        'If found, still checking, Otherwise, END
                                                                        Thread.Sleep(1000)
                                                                    Else
                                                                        Exit Do
                                                                    End If
                                                                End If
                                                            Catch ex8 As Exception
                                                                ' In the NOT modes, an exception means the element
                                                                ' is gone, usually the one-second timeout when
                                                                ' nothing matches; in the positive modes exceptions
                                                                ' are ignored and polling continues.
                                                                If SkipOnTimeOut Then
                                                                    Exit Do
                                                                    'The element was NOT there - exceptions - WHICH IS WHAT WE WANT
                                                                End If
                                                            Finally
                                                                'No nothing for now - we loop until the requested seconds are exceeded
                                                            End Try
                                                        Loop While Now.ToUniversalTime <= DateAdd(DateInterval.Second, Seconds, StartTime)
                                                        WaitDriver.Timeout = New TimeSpan(0, 0, DefaultTimeOut)
                                                    Case Else
                                                        MyDXObject.DXstatus.Add(C_Message.Level.xError, "Unrecognized Web Script Command", DXS.Token, C_Message.InteractionLevel.TechnicalSilent)
                                                        Return EnumWebScriptExecutionStatus.ExitedAll
                                                End Select
                                        End Select

                                    ' Debug levels apply only in interactive, non-parallel runs;
                                    ' otherwise DEBUG is passed over without checking its
                                    ' argument.
                                    Case "DEBUG"
                                        If InitialGlobalExecutionParameters.Background = False And Parallel = False Then
                                            Select Case DXS.Arguments(0).ToUpper
                                                Case "ON", "ALL" : DebugLevel = EnumDebugLevel.StopAfterEach
                                                Case "ERRORS", "ERROR" : DebugLevel = EnumDebugLevel.StopOnErrorsOnly
                                                Case "SLOWDOWN" : DebugLevel = EnumDebugLevel.SlowDown
                                                Case "OFF" : DebugLevel = EnumDebugLevel.None
                                                Case Else
                                                    Throw New DXWebSyntaxException("Incorrect Debug Parameter: " & DXS.Arguments(0).ToUpper)
                                            End Select
                                        Else
                                            Continue Do
                                        End If

                                    ' An unknown command is a syntax error and ends the run with
                                    ' ExitedAll.
                                    Case Else
                                        Throw New DXWebSyntaxException("Unrecognized Web Script Command: " & DXS.Token)
                                End Select
                            Catch ex1 As Exception
                                ex = ex1

                            End Try

                            ' Syntax errors and cancellations bypass the optional and debug
                            ' handling and go straight to the outer handlers.
                            Select Case True
                                Case ex Is Nothing
                                    'OK no Exception 
                                Case TypeOf ex Is DXWebSyntaxException Or TypeOf ex Is DXOperationCanceledException
                                    Throw ex
                                Case Else
                                    'EXCEPTION HANDLING
                                    FoundWebElement = Nothing
                                    DebugStartTime = Nothing

                                    ' A statement ending in '?' treats not-found, timeout, missing
                                    ' frame or window and validation failures as a skip, and moves
                                    ' on without the document wait. Other failures, such as a
                                    ' non-unique locator or an intercepted click, go through
                                    ' HandleException even with '?'.
                                    If DXS.Token.EndsWith("?") And (TypeOf ex Is DXWebElementNotFound OrElse TypeOf ex Is WebDriverTimeoutException _
                                   OrElse TypeOf ex Is NoSuchFrameException OrElse TypeOf ex Is NoSuchWindowException OrElse TypeOf ex Is DXWebValidationException) Then

                                        'Then it is a conditional Statement and we leave even if there was not enough time to find the element
                                    Else
                                        'WE SEARCH THE WEBSITE FOR A RELEVANT ERROR MESSAGE TO PASS BACK TO END USER
                                        dxsresponse = Await GetErrorMessageIfExists(DXS.StatementScript)
                                        ' Logs the failed statement's own text, cut out of the
                                        ' script by its start and length.
                                        MyDXObject.DXstatus.Add(C_Message.Level.xInformation, "Script Stopped due to : " & ex.Message & " @ " & Script.Substring(DXS.StatementStarts, DXS.StatementLength), ex, C_Message.InteractionLevel.TechnicalSilent)
                                        ' HandleException throws, returns after a debug Ignore,
                                        ' or, after a debug Retry, moves MyDxPosition back to the
                                        ' start of the edited statement. Continue Do then runs
                                        ' that statement again.
                                        HandleException(DebugLevel, Script, DXS, ex, MyDxPosition, dxsresponse)
                                    End If
                                    Continue Do
                            End Select

                            DebugStartTime = Nothing

                            If DebugLevel = EnumDebugLevel.StopAfterEach Then 'if the config file requires to stop and wait for a thumbs up on this debug statement
                                ' After a successful statement in StopAfterEach mode, Abort
                                ' cancels the run and Ignore carries on. Retry opens the statement
                                ' in an editor and rewinds to it so the edited text runs next.
                                Select Case MessageBox.Show("Executed Statement:  " & Script.Substring(DXS.StatementStarts, DXS.StatementLength) & vbCrLf & "Click 'Ignore' to continue processing, 'Retry' to try a different statement", "Debug Point Reached", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Information)
                                    Case DialogResult.Ignore
                                    Case DialogResult.Abort
                                        Throw New DXOperationCanceledException("Web Script Debugging cancelled")
                                    Case DialogResult.Retry
                                        ' BreakPoint splices the edited text into Script and
                                        ' returns the statement start, so the next FindNext reads
                                        ' from there again.
                                        MyDxPosition = BreakPoint(Script, DXS, "ORIGINAL STATEMENT: " & Script.Substring(DXS.StatementStarts, DXS.StatementLength))
                                        MyDXObject.DXstatus.Add(C_Message.Level.xInformation, "Web Script Statement Override: " & Script.Substring(DXS.StatementStarts, DXS.StatementLength), C_Message.InteractionLevel.TechnicalSilent)
                                        Continue Do
                                End Select

                            End If

                            ' Unless switched off with WAIT(DOCUMENT, OFF), each completed
                            ' statement waits for the page to settle before the next one runs.
                            If WaitForDocumentReady Then
                                WaitUntilDocumentReady()
                            End If

                    End Select

                End If
            Loop

        Catch ex1 As DXWebSyntaxException
            ' Syntax errors are logged for both the end user and the technical log, and they stop
            ' the whole process with ExitedAll.
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Web Process Failed", ex1.ToString, C_Message.InteractionLevel.EndUser)
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Syntax Error Integer WebAudioAdapter Script", ex1, C_Message.InteractionLevel.TechnicalSilent)
            Return EnumWebScriptExecutionStatus.ExitedAll
        Catch ex1 As DXLikelyMessageException
            ' A likely page message, or the LOGERROR text, becomes this row's message and the run
            ' ends as Failed.
            If UploadStatus IsNot Nothing Then UploadStatus.AddMessageWithKeys(DR, ex1.Message)
            MyDXObject.DXstatus.Add(C_Message.Level.xError, ex1.Message, ex1.InnerException, C_Message.InteractionLevel.EndUser)
            Return EnumWebScriptExecutionStatus.Failed
        Catch ex1 As DXOperationCanceledException
            ' Cancellation records a row message and is rethrown to the caller; the Finally block
            ' still runs.
            If UploadStatus IsNot Nothing Then UploadStatus.AddMessageWithKeys(DR, "Cancelled By the User")
            Throw

        Catch ex1 As DXWebElementNotFound
            ' This handler and the ones below turn known failures into a row message naming the
            ' failed statement and return Failed.
            If UploadStatus IsNot Nothing Then UploadStatus.AddMessageWithKeys(DR, $"Error: Unable find Web Element {DXS.StatementScript}")
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Unable to Find Item", ex1.ToString, C_Message.InteractionLevel.EndUser)
            Return EnumWebScriptExecutionStatus.Failed
        Catch ex1 As OpenQA.Selenium.NotFoundException
            ' Selenium's NoSuchElementException, NoSuchFrameException and NoSuchWindowException
            ' derive from NotFoundException and land in this handler.
            If UploadStatus IsNot Nothing Then UploadStatus.AddMessageWithKeys(DR, $"Error: No such window {DXS.StatementScript}")
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "No such window", ex1.ToString, C_Message.InteractionLevel.EndUser)
            Return EnumWebScriptExecutionStatus.Failed
        Catch ex1 As OpenQA.Selenium.WebDriverTimeoutException
            If UploadStatus IsNot Nothing Then UploadStatus.AddMessageWithKeys(DR, $"Error: Timed out while waiting for Web Element {DXS.StatementScript}")
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Timed out trying to find Item", ex1.ToString, C_Message.InteractionLevel.EndUser)
            Return EnumWebScriptExecutionStatus.Failed
        Catch ex1 As OpenQA.Selenium.ElementClickInterceptedException
            If UploadStatus IsNot Nothing Then UploadStatus.AddMessageWithKeys(DR, $"Error: Element is not clickable {DXS.StatementScript}")
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Unable to click on Item", ex1.ToString, C_Message.InteractionLevel.EndUser)
            Return EnumWebScriptExecutionStatus.Failed
        Catch ex1 As OpenQA.Selenium.ElementNotInteractableException
            If UploadStatus IsNot Nothing Then UploadStatus.AddMessageWithKeys(DR, $"Error: Element is not interactable {DXS.StatementScript}")
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Unable to interact with Item", ex1.ToString, C_Message.InteractionLevel.EndUser)
            Return EnumWebScriptExecutionStatus.Failed
        Catch ex1 As OpenQA.Selenium.InvalidElementStateException
            If UploadStatus IsNot Nothing Then UploadStatus.AddMessageWithKeys(DR, $"Error: Element state is invalid {DXS.StatementScript}")
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Item state is invalid", ex1.ToString, C_Message.InteractionLevel.EndUser)
            Return EnumWebScriptExecutionStatus.Failed
        Catch ex1 As OpenQA.Selenium.StaleElementReferenceException
            If UploadStatus IsNot Nothing Then UploadStatus.AddMessageWithKeys(DR, $"Error: Stale Element")
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Stale Element", ex1.ToString, C_Message.InteractionLevel.EndUser)
            Return EnumWebScriptExecutionStatus.Failed
        Catch ex1 As OpenQA.Selenium.UnhandledAlertException
            If UploadStatus IsNot Nothing Then UploadStatus.AddMessageWithKeys(DR, $"Error: Unhandled Alert {DXS.StatementScript}")
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Unhandled Alert", ex1.ToString, C_Message.InteractionLevel.EndUser)
            Return EnumWebScriptExecutionStatus.Failed
        Catch ex1 As Exception
            ' Any other exception writes a generic row message plus an end-user and a technical
            ' log entry, and returns ExitedAll.
            If UploadStatus IsNot Nothing Then UploadStatus.AddMessageWithKeys(DR, $"Error: Unable to finish process {DXS.StatementScript}")
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Unable to Finish Process", ex1.ToString, C_Message.InteractionLevel.EndUser)
            MyDXObject.DXstatus.Add(C_Message.Level.xError, ex1.Message, ex1.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return EnumWebScriptExecutionStatus.ExitedAll
        Finally
            If TotalCount = Counter Then
            Else
                ' Does a browse tab needs to be closed? 
                ' Close all open windows except for the first one
                For i = 1 To driver.WindowHandles.Count - 1
                    Try
                        ' WindowHandles is read again after each Close, so index 1 names the next
                        ' extra window each time; with three windows the loop runs twice, closing
                        ' handle 1 and then the former handle 2.
                        driver.SwitchTo().Window(driver.WindowHandles(1))
                        driver.Close()
                    Catch ex As Exception
                        ' A window that cannot be closed is logged and the loop carries on.
                        MyDXObject.DXstatus.Add(C_Message.Level.xInformation, "Window could not be closed", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
                    End Try
                Next
                driver.SwitchTo().Window(driver.WindowHandles(0))
                driver.Navigate.Refresh()
                Dim al = GetAlertText()
                If al IsNot Nothing Then
                    MyDXObject.DXstatus.Add(C_Message.Level.xInformation, "Alert found when refreshing main window: " & al, C_Message.InteractionLevel.TechnicalSilent)
                    driver.SwitchTo().Alert().Accept()
                End If
                WaitUntilDocumentReady()
                Thread.Sleep(3000)
            End If
            ' The functional context is cleared after every run, last or not.
            MyDXObject.DXstatus.ClearFunctionalContext(True, True)

        End Try

        ' The OK row message is written only when the loop stops at the end of the script.
        If UploadStatus IsNot Nothing Then
            UploadStatus.AddMessageWithKeys(DR, "OK")
        End If

        Return EnumWebScriptExecutionStatus.Ok

    End Function

    ''' <summary>
    ''' Polls every 500 ms for about 20 seconds until document.readyState is complete and jQuery,
    ''' when the page defines it, reports no active requests. Script errors, for example while an
    ''' alert is open or the page is navigating, are swallowed and polling continues; reaching the
    ''' limit simply returns.
    ''' </summary>
    Sub WaitUntilDocumentReady()
        'We have NEVER encountered a page thta took over 40 seonds to load
        'We cap as we ran into some atypical situations and it was better to continue then risking hanging up
        Const CompletionTime As Integer = 40
        Dim alerttext As String = Nothing
        Const cMaxWaitSeconds = 20
        Dim WaitingThisSeconds As Integer = cMaxWaitSeconds
        Dim pagestart = Now.AddSeconds(WaitingThisSeconds)

        Do
            ' Wait for a second before checking again
            Thread.Sleep(500)
            Try
                Dim readyState As String = driver.ExecuteJavaScript(Of String)("return document.readyState")
                'Exit the loop if the document is ready
                ' Additional condition for complex pages with dynamic content
                ' Ensure document is complete and jQuery active is zero (if jQuery is used)
                Dim script = "
                if (typeof jQuery === 'undefined') {
                    return true;
                } else {
                    return jQuery.active === 0;
                }"

                Dim jQueryActive As Boolean? = driver.ExecuteJavaScript(Of Boolean?)(script)
                ' When the script result is Nothing, jQueryActive = True is Nothing, which If
                ' treats as False, so polling goes on.
                If (readyState = "complete" AndAlso jQueryActive = True) Then
                    Exit Do ' If both conditions are true, exit the loop
                End If
            Catch ex As Exception
                ' Handle any exceptions here
            End Try
        Loop While Now < pagestart
    End Sub

    ''' <summary>
    ''' Counts the comma-separated words of S1 longer than three characters that occur anywhere in
    ''' S2, ignoring case. Example: S1 'Must,Error,Sorry' and S2 'Sorry, an error occurred' give 2,
    ''' since ERROR and SORRY are substrings and MUST is not. A three-letter word such as 'red'
    ''' never counts, and Nothing for S1 gives 0.
    ''' </summary>
    Shared Function CompareTwoSentences(S1 As String, S2 As String) As Integer
        If S1 Is Nothing Then Return 0
        Dim words = S1.ToUpper.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        Return words.Where(Function(x) x.Length > 3 And S2.ToUpper.Contains(x)).Count
    End Function

    ''' <summary>
    ''' Returns the open alert's text, or Nothing when no alert is open, since the first
    ''' SwitchTo().Alert() then raises NoAlertPresentException.
    ''' </summary>
    Private Function GetAlertText() As String
        Try
            driver.SwitchTo.Alert()
            Return driver.SwitchTo().Alert().Text
        Catch ex As NoAlertPresentException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only for an element that is both enabled and displayed; Nothing, a stale reference or
    ''' any other exception gives False.
    ''' </summary>
    Function ConfirmElement(Element As IWebElement) As Boolean
        Try
            If Element Is Nothing Then Return False
            Return Element.Enabled And Element.Displayed
        Catch ex As StaleElementReferenceException
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Splits a type prefix off a selection of the form type:"text". Example: input:"First Name"
    ''' returns input and changes the caller's Selection to the remaining quoted text passed through
    ''' UnQuote. A selection that starts with a quote, lacks a trailing quote or has no :" gives
    ''' '*', which matches any element in the XPath axes built later.
    ''' </summary>
    Function GetExpectedWebElementType(ByRef Selection As String) As String
        Dim WebType As String
        If Selection.Trim.StartsWith("""") = False And Selection.EndsWith("""") And Selection.Contains(":""") Then
            WebType = New String(Selection.TakeWhile(Function(x) x <> ":").ToArray)
            Selection = UnQuote(Selection.Replace(WebType & ":", ""), """")
        Else
            WebType = "*"
        End If
        Return WebType
    End Function

    ''' <summary>
    ''' Returns the host's shadow root; Selenium raises an exception when the element has none.
    ''' </summary>
    Function ShadowRoot(host As IWebElement) As IWebElement
        Return host.GetShadowRoot
    End Function
    ''' <summary>
    ''' Same as ShadowRoot but typed as a search context, which is what SHADOWROOT stores in
    ''' SearchContext.
    ''' </summary>
    Function NewShadowRoot(host As IWebElement) As ISearchContext
        Return host.GetShadowRoot
    End Function
    ''' <summary>
    ''' Reads the locator from the statement. The first argument is 'method' or 'relative:method',
    ''' e.g. ABOVEFOUND:XPATH, and the optional second argument is the selection text. The expected
    ''' element type is taken from the selection before both go to GetElementInContext.
    ''' </summary>
    Private Function GetElement(DXS As DXStatement, waitoption As EnumWaitOption) As IWebElement
        Dim relative As String = ""
        Dim SelectMethod = DXS.Arguments(0)
        If SelectMethod.Contains(":") Then
            ' Only the first two colon-separated parts are used; a prefix that is not one of the
            ' relative names is ignored later.
            relative = SelectMethod.Split(":"c)(0)
            SelectMethod = SelectMethod.Split(":"c)(1)
        End If

        Dim Selection As String = ""
        If DXS.Arguments.Count > 1 Then Selection = DXS.Arguments(1)

        'Sets the element context in case it is also looking for part of a control
        Dim ExpectedWebElementType = GetExpectedWebElementType(Selection)
        Return GetElementInContext(SelectMethod, Selection, waitoption, ExpectedWebElementType, relative)
    End Function

    ''' <summary>
    ''' Turns the method and selection into a Selenium locator and waits for exactly one matching
    ''' element. FOUND, CURRENT and RELATIVETAB return an element at once without the wait. The rest
    ''' go through WaitDriver.Until with ElementFound, so no match ends in a
    ''' WebDriverTimeoutException and more than one match raises DXWebElementNotUnique.
    ''' </summary>
    Private Function GetElementInContext(SelectMethod As String, Selection As String, WaitOption As EnumWaitOption, ExpectedWebElementType As String, relative As String) As IWebElement
        ' TYPE OF SEARCH: This is what changes the selection strategy with this paradigm.
        Dim bylocator As By
        Dim FoundElement As IWebElement

        Select Case SelectMethod.ToUpper
            Case SelectMethods.ID : bylocator = By.Id(Selection)
            Case SelectMethods.Name : bylocator = By.Name(Selection)
            Case SelectMethods.XPATH : bylocator = By.XPath(Selection)
            Case SelectMethods.CSS : bylocator = By.CssSelector(Selection)
            Case SelectMethods.Class_ : bylocator = By.ClassName(Selection)
            Case SelectMethods.TAG : bylocator = By.TagName(Selection)

            Case SelectMethods.ofLABEL
                ' Finds a label, a label's parent or an element inside a label that has a text
                ' node equal to the trimmed selection, then the first element of the expected type
                ' that follows it in document order. Example: OFLABEL with input:"Email" returns
                ' the first input after the Email label text.
                bylocator = By.XPath("(//label//parent::*[text()[normalize-space(.)=" & XPathLiteral(Selection.Trim) & "]]//following::" & ExpectedWebElementType & ")[1]")

            Case SelectMethods.ANYTEXT
                ' Matches any element whose whitespace-normalised text equals the selection;
                ' XPathLiteral quotes it so that apostrophes in the text are allowed.
                bylocator = By.XPath("//*[normalize-space(.)=" & XPathLiteral(Selection) & "]")

            Case SelectMethods.ANYBUTTON
                ' Same as ANYTEXT but limited to button elements.
                bylocator = By.XPath("//button[normalize-space(.)=" & XPathLiteral(Selection) & "]")

            Case SelectMethods.Found
                ' Returns the previous statement's element as it is, with no visibility check or
                ' wait.
                If WebElementBaseForRelativeLocators Is Nothing Then Throw New DXWebElementNotFound("Reference WebElement does not exist for Relative Locator")
                Return WebElementBaseForRelativeLocators

            Case SelectMethods.Current
                ' Returns the element that currently has keyboard focus, without pressing any
                ' keys.
                Return FindRelativeTabWebElement("+0")

            Case SelectMethods.RelativeFromCurrentIndex
                ' Builds an XPath relative to the previous element, e.g. +2 for the second
                ' following element of the expected type.
                bylocator = FindRelativeIndexWebElement(Selection, ExpectedWebElementType, WebElementBaseForRelativeLocators)

            Case SelectMethods.TabIndex
                ' Moves focus with Tab or Shift+Tab and returns the newly focused element.
                Return FindRelativeTabWebElement(Selection)

            Case Else
                ' An unknown method raises a plain exception, which is handled as a general
                ' statement failure.
                Throw New Exception("Invalid Locator")

        End Select

        ' A relative prefix narrows the locator to matches in that direction from the previous
        ' statement's element, measured by on-screen position; an unrecognised prefix leaves the
        ' locator unchanged.
        If relative <> "" Then
            Select Case relative.ToUpper
                Case "ABOVEFOUND"
                    bylocator = RelativeBy.WithLocator(bylocator).Above(WebElementBaseForRelativeLocators)
                Case "BELOWFOUND"
                    bylocator = RelativeBy.WithLocator(bylocator).Below(WebElementBaseForRelativeLocators)
                Case "LEFTFOUND"
                    bylocator = RelativeBy.WithLocator(bylocator).LeftOf(WebElementBaseForRelativeLocators)
                Case "RIGHTFOUND"
                    bylocator = RelativeBy.WithLocator(bylocator).RightOf(WebElementBaseForRelativeLocators)
                Case "NEARFOUND"
                    bylocator = RelativeBy.WithLocator(bylocator).Near(WebElementBaseForRelativeLocators)

            End Select
        End If


        ' FIND THE ELEMENT
        FoundElement = Nothing
#Disable Warning BC42016 ' Conversión implícita de "IWebElement" a "IWebElement".

        ' Calls ElementFound every 500 ms until it returns an element, or raises
        ' WebDriverTimeoutException once the timeout passes.
        FoundElement = WaitDriver.Until(Function(x) ElementFound(bylocator, WaitOption))
        'DEBUG: We expected ElementFound to only return visible and enabled. If not, the situation exists that ElementFound returns more than one web element, we get no error, and the locator finde optional to "First" - not the correct one. This supposes to trigger an error in this case and hence make it visible
        If FoundElement Is Nothing Then Throw New DXWebElementNotFound("Web Element Not Found")
#Enable Warning BC42016 ' Conversión implícita de "IWebElement" a "IWebElement".

        Return FoundElement
    End Function

    ''' <summary>
    ''' Builds an XPath from the reference element's own path. '+' searches elements of the expected
    ''' type after it in document order, '-' searches elements before it, and the number picks a
    ''' position in the parenthesised result. Example: +1 with type input gives
    ''' (path//following::input)[1], the first input after the reference.
    ''' </summary>
    Public Function FindRelativeIndexWebElement(Selection As String, ExpectedWebElementType As String, PreviousWebElement As IWebElement) As By
        If PreviousWebElement Is Nothing Then
            Throw New DXWebElementNotFound("Reference WebElement does Not exist For Relative Locator")
        End If

        Dim pm As String = Selection.First
        Dim RelativeIndex As Integer
        ' The part after the sign must be a whole number, e.g. +3; anything else raises a plain
        ' exception, as does any sign other than '+' or '-'.
        If Not Integer.TryParse(Selection.Substring(1), RelativeIndex) Then Throw New Exception("Invalid relative index in Web Script Relative Locator. Can only be a whole number")

        Select Case pm
            Case "+" ' Use - symbol for backwards. Usage for no relative index and go sequential
                Return By.XPath($"({ElementXPath(PreviousWebElement)}//following::{ExpectedWebElementType})[{RelativeIndex}]")

            Case "-" ' Use - symbol for backwards. Usage for no relative index and go sequential
                Return By.XPath($"({ElementXPath(PreviousWebElement)}//preceding::{ExpectedWebElementType})[{RelativeIndex}]")

            Case Else
                Throw New Exception("Invalid relative sign for relative locator. can only be ""+,-""")

        End Select

    End Function

    Private Function ElementXPath(Element As IWebElement) As String
        Dim id As String = Element.GetAttribute("id")
        If id > "" Then Return $"//*[@id={XPathLiteral(id)}]"
        Return driver.ExecuteJavaScript(Of String)("var p='';for(var e=arguments[0];e&&e.nodeType===1;e=e.parentNode){var i=1;for(var s=e.previousElementSibling;s;s=s.previousElementSibling){if(s.localName===e.localName)i++;}p='/*[local-name()=""'+e.localName+'""]['+i+']'+p;}return p;", Element)
    End Function

    ''' <summary>
    ''' Quotes a value as an XPath string literal: single quotes when it has no apostrophe, double
    ''' quotes when it has no double quote, otherwise a concat() of pieces. Example: O'Brien gives
    ''' "O'Brien", and a'b"c gives concat('a',"'",'b"c').
    ''' </summary>
    Private Shared Function XPathLiteral(Value As String) As String
        If Not Value.Contains("'") Then Return "'" & Value & "'"
        If Not Value.Contains("""") Then Return """" & Value & """"
        Return "concat('" & Value.Replace("'", "',""'"",'") & "')"
    End Function

    ''' <summary>
    ''' Moves keyboard focus by sending Tab the given number of times, or Shift+Tab for '-', and
    ''' returns the element that ends up focused. Example: +3 presses Tab three times, and +0
    ''' presses nothing and returns the current focus.
    ''' </summary>
    Public Function FindRelativeTabWebElement(Selection As String) As IWebElement
        Dim pm As String = Selection.First
        Dim TabIndex As Integer
        If Not Integer.TryParse(Selection.Substring(1), TabIndex) Then Throw New Exception("Invalid relative index. Can only be a whole number")

        Select Case pm
            Case "+" ' Use - symbol for backwards. Usage for no relative index and go sequential
                For i = 1 To TabIndex
                    Act.SendKeys(Keys.Tab).Build().Perform()
                Next

            Case "-" ' Use - symbol for backwards. Usage for no relative index and go sequential
                For i = 1 To TabIndex
                    ' Shift is held for each Tab and released in the same built action, giving one
                    ' Shift+Tab per step.
                    Act.KeyDown(Keys.LeftShift)
                    Act.SendKeys(Keys.Tab).KeyUp(Keys.LeftShift).Build.Perform()
                Next

            Case Else
                Throw New Exception("Invalid relative sign for relative locator. can only be ""+,-""")

        End Select

        Return driver.SwitchTo.ActiveElement

    End Function

    ''' <summary>
    ''' Searches the current context once and applies the wait filter. No match returns Nothing so
    ''' WaitDriver keeps polling, one match is returned, and more than one raises
    ''' DXWebElementNotUnique. Stale, non-interactable, missing-frame and missing-element errors
    ''' also return Nothing and are retried. An invalid selector becomes a syntax error that ends
    ''' the run.
    ''' </summary>
    Public Function ElementFound(SM As By, WaitOption As EnumWaitOption) As IWebElement
        Try
            ' Falls back to the whole page when no context has been set.
            If SearchContext Is Nothing Then SearchContext = driver

            'SearchContext.FindElements brings all columns of the same type. It is hard to distinguish 
            'CSS is too focused on one customization and we do not want our end users to write their own when driving web automation (or other) from excel
            'LAMBDAS need to be very fast. Using the NUGet AngleSharp and its components seems to be too much
            'For filtering, we just use the best standard options and make this work
#Disable Warning BC42016 ' Conversión implícita de "IWebElement" a "IWebElement".
            Dim FoundElements = SearchContext.FindElements(SM).Where(Function(x) CheckElement(x, WaitOption))
#Enable Warning BC42016 ' Conversión implícita de "IWebElement" a "IWebElement".
            ' Counting enumerates the filtered query, calling CheckElement on each match.
            Select Case FoundElements.Count
                Case 0 : Return Nothing
                Case 1 : Return FoundElements.FirstOrDefault
                Case Is > 1
                    Throw New DXWebElementNotUnique($"Found {FoundElements.Count} displayed Web Elements using the locator. Narrow the Locator to find one Web Element Only")
            End Select


        Catch ex1 As NoSuchFrameException
            'FRAME IS GONE, RIGHT? WELL, WE DIDN'T FIND THE FRAME!!! Not really a problem. Retry?
            Return Nothing
        Catch ex As ElementNotInteractableException
            Return Nothing
        Catch ex As StaleElementReferenceException
            Return Nothing
        Catch ex As DXWebElementNotUnique
            Throw 'We must correct the script to make the web locator find one single item
        Catch ex As InvalidSelectorException
            Throw New DXWebSyntaxException($"Invalid Locator: {ex.Message}", ex)
        Catch ex As NoSuchElementException
            'The web Element was NOT FOUND - tgis is still valid, RIGHT?
            Return Nothing
        Catch ex As NotFoundException
            ' Other not-found errors and anything unexpected are rewrapped as plain exceptions
            ' that carry the original as the inner exception.
            Throw New Exception($"Unresolvable Error trying to find Web Element: {ex.Message}", ex)
        Catch ex As Exception
            Throw New Exception($"Unhandled Exception: {ex.Message}", ex)
        End Try

    End Function

    ''' <summary>
    ''' Visible and Clickable require the element to be displayed, enabled and at least one pixel
    ''' high and wide. And evaluates every check, so each one is a separate driver call. Present
    ''' accepts any element.
    ''' </summary>
    Function CheckElement(Element As IWebElement, Visibility As EnumWaitOption) As Boolean
        Select Case Visibility
            Case EnumWaitOption.Clickable
                'Why Does Enabled fail right away with NoSuchElementException in an AngularJs app?
                'We use no implicit waits so it would be an inmediate conclusion.
                If Element.Displayed And Element.Enabled And Element.Size.Height > 0 And Element.Size.Width > 0 Then Return True
            Case EnumWaitOption.Visible
                If Element.Displayed And Element.Enabled And Element.Size.Height > 0 And Element.Size.Width > 0 Then Return True
            Case Else
                'Present only
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Returns every element in the current search context that passes the given test; the
    ''' visible-elements diagnostic uses it.
    ''' </summary>
    Public Function GetPossibleElements(visibility As EnumWaitOption) As List(Of IWebElement)
        Return SearchContext.FindElements(By.CssSelector("*")).Where(Function(x) CheckElement(x, visibility)).ToList
    End Function

    ''' <summary>
    ''' Collects the non-empty name, id, type, class, role, value, CSS value, text and host of an
    ''' element as 'label: value' lines in that fixed order; Nothing gives an empty list.
    ''' </summary>
    Function GetAttributesOfWebElement(Element As IWebElement) As List(Of String)
        Dim sAtt = New List(Of String)
        If Element Is Nothing Then Return sAtt

        Dim sValue As String = Element.GetAttribute("name")
        If sValue > "" Then sAtt.Add(String.Format("name: {0}", sValue))

        Dim sid As String = Element.GetAttribute("id")
        If sid > "" Then sAtt.Add(String.Format("id: {0}", sid))

        Dim stp As String = Element.GetAttribute("type")
        If stp > "" Then sAtt.Add(String.Format("type: {0}", stp))

        Dim scls As String = Element.GetAttribute("class")
        If scls > "" Then sAtt.Add(String.Format("class: {0}", scls))

        Dim srl As String = Element.GetAttribute("role")
        If srl > "" Then sAtt.Add(String.Format("role: {0}", srl))

        Dim sval As String = Element.GetAttribute("value")
        If sval > "" Then sAtt.Add(String.Format("value: {0}", sval))

        Dim svalcss As String = Element.GetCssValue("value")
        If svalcss > "" Then sAtt.Add(String.Format("value(css): {0}", svalcss))

        Dim text As String = Element.Text
        If text > "" Then sAtt.Add(String.Format("Text: {0}", text))

        Dim host As String = Element.GetAttribute("host")
        If host > "" Then sAtt.Add(String.Format("host: {0}", host))

        Return sAtt

    End Function

    ''' <summary>
    ''' Handles a failed non-optional statement. In interactive runs a likely page message is logged
    ''' first. Under any debug level the user may Ignore, so the caller moves on to the next
    ''' statement, Retry with an edited statement, or Abort. Without debug it throws
    ''' DXLikelyMessageException wrapping the failure when a page message was found, which
    ''' ExecuteScript turns into Failed with that text; otherwise it rethrows the original
    ''' exception.
    ''' </summary>
    Public Sub HandleException(DebugActive As EnumDebugLevel, ByRef Script As String, dxs As DXStatement, ex As Exception, ByRef CurrentPos As Integer, likelymessage As String)
        If likelymessage Is Nothing = False AndAlso InitialGlobalExecutionParameters.Background = False Then
            MyDXObject.DXstatus.Add(C_Message.Level.xInformation, likelymessage, C_Message.InteractionLevel.TechnicalForceInteraction)
        End If

        ' HANDLE WITH DEGUB
        If DebugActive Then
            ' The error dialog offers Abort, Retry and Ignore; Abort throws a cancellation that
            ' ends the run and is passed on to the caller.
            Select Case MessageBox.Show(ex.Message & vbCrLf & vbCrLf & "Click 'Retry' to try a different statement", "Error on " & dxs.Token, MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Error)
                Case DialogResult.Ignore 'IGNORE THE ERROR
                    Return
                Case DialogResult.Abort
                    Throw New DXOperationCanceledException("Web Script Debugging cancelled")
                Case DialogResult.Retry 'RETRY THE STATEMENT (AFTER CHECKING IT IS CORRECT!)
                    ' Script and CurrentPos are ByRef, so the edit and the rewound position reach
                    ' ExecuteScript's own variables.
                    CurrentPos = BreakPoint(Script, dxs, String.Join(" , ", {"STATEMENT: " & Script.Substring(dxs.StatementStarts, dxs.StatementLength)}))
                    'MyDxPosition is now be to the current. 
                    ' We wanted to go back to test the current one. Now we go back one to trigger the next loop that will subtract to execute the one before this one
                    'we do so with the debug statement in place. This way we have a visual cue for debugging
                    MyDXObject.DXstatus.Add(C_Message.Level.xInformation, "Web Script Statement Override: " & Script.Substring(dxs.StatementStarts, dxs.StatementLength), ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                    ' Retry and Ignore return. Every other outcome ends in one of the throws
                    ' below.
                    Return
            End Select
        End If

        ' Example: a click that times out while the page shows 'Sorry, this account is inactive!'
        ' ends the row as Failed with that sentence rather than the timeout text.
        If likelymessage Is Nothing = False Then
            Throw New DXLikelyMessageException(likelymessage, ex)
        Else
            Throw ex
        End If

    End Sub

    ''' <summary>
    ''' Opens the triggering statement in an editor and, when the text comes back changed, puts it
    ''' in place of the characters from StatementStarts through StatementEnds in the caller's
    ''' Script. Returns StatementStarts so parsing resumes at the edited statement. ExecuteScript's
    ''' Script is a by-value parameter, so the edit lasts only for the current run.
    ''' </summary>
    Function BreakPoint(ByRef Script As String, TriggeringStatement As DXStatement, Trigger As String) As Integer
        Dim pos As Integer = TriggeringStatement.StatementStarts


        'SHOW THE STATUS
        Dim s = NiceTextEditorForm.ShowMe(Script.Substring(pos, TriggeringStatement.StatementLength), Trigger, False, New DXLanguageWebScripting(), MyDXObject)
        If s = Script.Substring(pos, TriggeringStatement.StatementLength) Then
            'no change
        Else
            ' Example: for a statement spanning positions 10 to 24, the result keeps characters 0
            ' to 9, inserts the edited text and continues from position 25.
            Script = Script.Substring(0, pos) & s & Script.Substring(TriggeringStatement.StatementEnds + 1)
        End If

        Return pos

    End Function

    ''' <summary>
    ''' Set by the first Dispose so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Quit closes every browser window and ends the driver process.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                driver.Quit()
            End If
            disposedValue = True
        End If
    End Sub

    ''' <summary>
    ''' Standard dispose pattern; finalization is suppressed once the driver has been released.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Looks for a message the page shows the user after a failure and returns the best candidate
    ''' or Nothing. An open alert wins outright with 100 points. Otherwise it scores, by wording,
    ''' visible elements that have a direct text node of 21 to 299 characters, leaving out script,
    ''' style and button elements and those marked hidden, and returns the top score.
    ''' </summary>
    Async Function GetErrorMessageIfExists(dxsstatement As String) As Task(Of String)
        Try
            Dim MessageProbabilities As New List(Of MessageProbability)

            Dim alerttext As String = Nothing
            alerttext = GetAlertText()
            If alerttext IsNot Nothing Then
                ' Line breaks in the alert text become spaces.
                MessageProbabilities.Add(New MessageProbability() With {.Message = alerttext.Replace(vbLf, " ").Replace(vbCr, " ").Trim, .ProbabilityPoints = 100})
                'We already have one that is crystal clear
            End If

            If MessageProbabilities.Count = 0 Then
                ' The XPath filters on direct text-node length, tag, class and inline style, then
                ' CheckElement keeps only visible elements.
                Dim allelements = driver.FindElements(By.XPath("//*" &
                "[text()[string-length(.)>20 and string-length(.)<300] and not(self::script) and not(self::style) and not(self::button) " &
                "and not(contains(@class,'hidden')) and not(contains(@class,'Invisible')) and not(contains(@style, 'display: none'))]")).Where(Function(x) CheckElement(x, EnumWaitOption.Visible))
                ' No visible candidate means no message.
                If allelements Is Nothing OrElse allelements.Count = 0 Then Return Nothing
                For Each messages In allelements
                    Dim MP As New MessageProbability() With {.Message = messages.Text.Replace(vbLf, " ").Replace(vbCr, " ").Trim}
                    With MP
                        ' The rendered text, which includes child text, is checked again. It must
                        ' be 20 to 300 characters, and the element must be enabled, displayed, at
                        ' least 2 pixels high and at a positive X and Y position.
                        If Not messages.Enabled Or .Message.Length < 20 Or .Message.Length > 300 Or Not messages.Displayed Or messages.Size.Height < 2 Or messages.Location.X <= 0 Or messages.Location.Y <= 0 Then
                            Continue For
                        End If
                        ' Scoring example: 'Sorry, this field is required!' gets 30 for the '!',
                        ' 10 for starting with 'So' and 40 for SORRY and REQUIRED, 80 in total
                        ' before the activity words.
                        If .Message.Contains("!") Then .ProbabilityPoints += 30
                        ' Texts starting with 'Information' are dropped whatever their score.
                        If .Message.StartsWith("Information") Then Continue For
                        If .Message.Length > 2 Then
                            'If upper - lower - that is an indication, maybe a sentence?
                            If Char.IsUpper(.Message(0)) AndAlso Char.IsLower(.Message(1)) Then .ProbabilityPoints += 10
                        End If
                        ' Each strong error word found adds 20, each softer word adds 5, each word
                        ' of the current activity adds 10, and each noise word takes away 10.
                        .ProbabilityPoints += CompareTwoSentences("Must,Missing,Required,Mandatory,Error,Cannot,Incorrect,Sorry,Already,Failed,You do not,contact your,No such,Problem", .Message) * 20
                        .ProbabilityPoints += CompareTwoSentences("Permission,Warning,Please,Inactive", .Message) * 5
                        ' The activity words come from the functional context that the LOG-type
                        ' statements set, so a message that mentions the current activity ranks
                        ' higher.
                        .ProbabilityPoints += CompareTwoSentences(MyDXObject.DXstatus.FunctionalContext.Activity, .Message) * 10
                        .ProbabilityPoints -= CompareTwoSentences("Java,Class,Arial,asterisk,red,all fields,note", .Message) * 10
                        ' Only candidates with a score of zero or more are kept.
                        If .ProbabilityPoints >= 0 Then MessageProbabilities.Add(MP)
                    End With
                Next
                'This only states that WE DON'T KNOW. THE DRIVER SHOULD SEE THIS AND TRY AGAIN
                If MessageProbabilities.Count = 0 Then Return Nothing
                ' Sorted by score, highest first; OrderByDescending is stable, so ties keep the
                ' order in which the elements were found.
                MessageProbabilities = MessageProbabilities.OrderByDescending(Function(x) x.ProbabilityPoints).Distinct.Where(Function(y) y.ProbabilityPoints >= 0).ToList
            End If

            Dim ErrorInfo As New Dictionary(Of String, String)
            ErrorInfo.Add("URL", driver.Url)
            ErrorInfo.Add("TITLE", driver.Title)
            ErrorInfo.Add("DXFUNCTIONALCONTEXT", MyDXObject.DXstatus.FunctionalContext.Activity)
            ErrorInfo.Add("MESSAGES", String.Join(",", MessageProbabilities))
            ErrorInfo.Add("DXSTATEMENT", dxsstatement)

            Dim AI2GetTheMessage As AIAutomation.AIResponseObjectSimpleMessage = Nothing
            Dim CurrentError As String = Nothing
            ' Only the top candidate's text is returned; with no candidate the result is Nothing
            ' and HandleException rethrows the original failure.
            If MessageProbabilities.Count > 0 Then
                For Each MP In MessageProbabilities.Take(1)
                    CurrentError = MP.Message
                    Exit For
                Next
            End If
            Return CurrentError

        Catch ex As Exception
            ' A failure while scanning is logged and gives Nothing, so the original statement
            ' error is reported instead.
            MyDXObject.DXstatus.Add(C_Message.Level.xError, "Unable to retrieve error messages from web site", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try

    End Function

End Class
