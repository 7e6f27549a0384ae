Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports BririNia
Imports Xunit

''' <summary>
''' The DX token language: tokens in text properties resolved through DXCP / DXScriptParser.ResolveScript, and the
''' text editor a DX-language property opens from the property grid.
''' </summary>
Public Class DXLanguageTests

    ''' <summary>
    ''' Used both as the customer and as the owner when NewScript creates the process.
    ''' </summary>
    Private Const CustomerKey As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01"

    ''' <summary>
    ''' An empty script as the script worker builds one: its own status, a cloud process (so the items' messages are
    ''' logged) and the internal database connection.
    ''' </summary>
    Private Shared Function NewScript() As BL_Project
        ' Sign-in happens inside NewScript here, so every test that builds a script signs in
        ' first.
        Assert.True(SignInToCloud())
        Dim Customer = SSObjectKey.GetObjectKey(CustomerKey)
        Dim P As New BL_Project
        P.DXstatus = New C_DXSTATUS_Project()
        P.DXstatus.MyOwner = P
        P.AddToRegistry(P, BL_Project.EnumScenario.MatchObject)
        ' The process key is created by blocking on a pool thread and set on the local process.
        P.MyLocalProcess.MyProcessKey = Task.Run(Function() SDCustomerProcess.CreateProcess(Customer, Customer)).GetAwaiter.GetResult()
        ' The internal database connection points back at its script; the table tokens and
        ' executed SQL scriplets go through it.
        P.MyIntDataConn = New BLCI_SQLLocalDB With {.MyScript = P}
        ' Parameters start empty so each test adds exactly the ones it needs.
        P.UserConstants = New List(Of BL_USERConstants)
        Return P
    End Function

    Private Shared Function NewMail(P As BL_Project, Name As String) As BLC_Email
        ' The connection's user name backs ##USERNAME##, and its password statement references the
        ' parameter Pwd, which the ENCRYPTEDPASSWORD test defines. AddToRegistry returns the
        ' registered object, which is cast back.
        Return CType(P.AddToRegistry(New BLC_Email With {.ObjectName = Name, .SEC___UserName = "ann", .PWDDXSTatement = "#DX(Pwd)"}, BL_Project.EnumScenario.NewObject), BLC_Email)
    End Function

    ''' <summary>
    ''' Arguments alternate name, value, name, value. Four strings give a table with two string
    ''' columns and one added row, which is returned. An odd count throws when the last name has no
    ''' value.
    ''' </summary>
    Private Shared Function Row(ParamArray NamesAndValues As String()) As DataRow
        Dim T As New DataTable
        For i = 0 To NamesAndValues.Length - 1 Step 2
            T.Columns.Add(NamesAndValues(i), GetType(String))
        Next
        Dim R = T.NewRow
        For i = 0 To NamesAndValues.Length - 1 Step 2
            R(NamesAndValues(i)) = NamesAndValues(i + 1)
        Next
        T.Rows.Add(R)
        Return R
    End Function

    ''' <summary>
    ''' Only MessageText is joined here, with no severity or detail, so assertions match the text
    ''' alone.
    ''' </summary>
    Private Shared Function Messages(DXO As _BL_GenericItem_Interface) As String
        Return String.Join(vbLf, DXO.DXstatus.MyMessages.Select(Function(m) m.MessageText))
    End Function

#Region "L1 resolution"

    <Fact>
    Public Sub FieldVariable_IsTakenFromTheCurrentRow()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        ' No current row yet: the token stays for a later pass.
        Assert.Equal("Hello #[Name]#", Mail.DXCP("Hello #[Name]#"))
        ' Once a row is set, each #[column]# token takes that column's value from it.
        Mail.DXstatus.CurrentDataRow = Row("Name", "Ann", "Dept", "HR")
        Assert.Equal("Hello Ann of HR", Mail.DXCP("Hello #[Name]# of #[Dept]#"))
        ' A column the row does not have fails the whole text.
        Assert.Null(Mail.DXCP("Hello #[Nobody]#"))
        ' The failure message names the token that could not be resolved.
        Assert.Contains("Failed to Resolve Script for #[Nobody]#", Messages(Mail))
    End Sub

    <Fact>
    Public Sub ObjectProperty_ResolvesFromPropertyDepth_AndItsResultIsResolvedAgain()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        ' A password-type parameter whose run-time value is only released at the secure depth.
        P.UserConstants.Add(New BL_USERConstants With {.Key = "Pwd", .InputType = BL_USERConstants.EnumInputType.DXPassword, ._RunTimeValue = "s3cret"})
        ' Statements-only depth leaves properties alone.
        Assert.Equal("u=##USERNAME##", Mail.DXCP("u=##USERNAME##", DXStatement.ResolutionDepth.DXStatementsOnly))
        ' At this depth ##USERNAME## is read from the connection's user name property.
        Assert.Equal("u=ann", Mail.DXCP("u=##USERNAME##", DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell))
        ' The property holds a #DX statement for a password parameter, resolved only at the secure depth.
        Assert.Equal("p=#DX(Pwd)", Mail.DXCP("p=##ENCRYPTEDPASSWORD##", DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell))
        Assert.Equal("p=s3cret", Mail.DXCP("p=##ENCRYPTEDPASSWORD##", DXStatement.ResolutionDepth.AllIncludingSecureProperties))
        ' An unknown property makes the whole text resolve to Nothing.
        Assert.Null(Mail.DXCP("##NOSUCHPROPERTY##", DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell))
    End Sub

    <Fact>
    Public Sub Parameter_GivesTheRunTimeValue_WithItsDefaultResolved()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        P.UserConstants.Add(New BL_USERConstants With {.Key = "Base", .InputType = BL_USERConstants.EnumInputType.None, .Value = "5"})
        ' The default is itself DX text: with Base = "5", "#DX(Base)0" resolves to "50".
        P.UserConstants.Add(New BL_USERConstants With {.Key = "Rate", .InputType = BL_USERConstants.EnumInputType.ScripletDefaulted, .Value = "#DX(Base)0"})
        P.UserConstants.Add(New BL_USERConstants With {.Key = "Region", .InputType = BL_USERConstants.EnumInputType.Text, ._RunTimeValue = "EU"})
        ' "#DX(rate)" finds Rate although the case differs, so parameter lookup ignores case. Rate
        ' gives "50" through its default, and Region gives its run-time value.
        Assert.Equal("rate 50 in EU", Mail.DXCP("rate #DX(rate) in #DX(Region)"))
    End Sub

    <Fact>
    Public Sub MissingParameter_AndUnknownTokens_FailTheCodesWay()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        ' Required, with neither a run-time value nor a default.
        P.UserConstants.Add(New BL_USERConstants With {.Key = "Client", .Caption = "Client", .InputType = BL_USERConstants.EnumInputType.Text, .Required = True})
        ' A parameter the script does not define.
        Assert.Null(Mail.DXCP("x #DX(Nope) y"))
        Assert.Contains("Failed to Resolve Script for #DX(Nope)", Messages(Mail))
        ' A required input nobody entered.
        Assert.Null(Mail.DXCP("x #DX(Client) y"))
        Assert.Contains("Required User Input 'Client' is missing", Messages(Mail))
        ' Both the missing-input message and the evaluation failure are logged for the same token.
        Assert.Contains("Unable to evaulate DX statement: #DX(Client)", Messages(Mail))
        ' An unknown built-in fails; an unknown #name( with no scriplet of that name is plain text.
        Assert.Null(Mail.DXCP("#DX(!NOSUCHFUNCTION)"))
        Assert.Contains("Failed to Resolve Script for #DX(!NOSUCHFUNCTION)", Messages(Mail))
        ' An unknown #name( that matches no scriplet is left unchanged.
        Assert.Equal("#Unknown(1) stays", Mail.DXCP("#Unknown(1) stays"))
    End Sub

    <Fact>
    Public Sub ConnectionCheck_TellsWhetherTheConnectionHasAValue()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        NewMail(P, "Spare")
        ' Only Mail gets a run-time value; Spare is registered but keeps none.
        Mail.RunTimeParameterValue = "Connection#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#Connection#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a04"
        ' "?name" becomes "( 1 = 1 )" when the named connection has a value and "( 1 = 0 )" when
        ' it has none. The lowercase "?spare" still finds Spare.
        Assert.Equal("( 1 = 1 ) ( 1 = 0 )", Mail.DXCP("#DX(?Mail) #DX(?spare)"))
        ' An unknown name also yields the false condition, and a message is logged, instead of
        ' failing the text.
        Assert.Equal("( 1 = 0 )", Mail.DXCP("#DX(?Ghost)"))
        Assert.Contains("Parameter or Connection does not exist to check its value: ?Ghost", Messages(Mail))
    End Sub

    <Fact>
    Public Sub BuiltInValues_NeedNoDatabase()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        Dim Folder = NewTempFolder()
        Dim FilePath = Path.Combine(Folder, "hello.txt")
        ' !FILENAMEOF returns the bare file name, !TRUE gives "(1 = 1)" without inner spaces, and
        ' !PROCESSNAME returns the project's Name.
        Assert.Equal(Format(Now, "yyyyMMdd") & " hello.txt (1 = 1) " & P.Name, Mail.DXCP($"#DX(!TODAY_UTC) #DX(!FILENAMEOF, {FilePath}) #DX(!TRUE) #DX(!PROCESSNAME)"))
        ' !FROMBASE64 writes the decoded bytes to the given path and returns a confirmation, not
        ' the decoded text.
        Assert.Equal($"Base64 string decrypted to {FilePath}", Mail.DXCP($"#DX(!FROMBASE64, {FilePath}, aGVsbG8=)"))
        Assert.Equal("hello", File.ReadAllText(FilePath))
        ' !READFILEASBASE64 reads the file back and gives the same Base64 text that was written.
        Assert.Equal("aGVsbG8=", Mail.DXCP($"#DX(!READFILEASBASE64, {FilePath})"))
    End Sub

    <Fact>
    Public Sub Json_ReadsAProperty_OrBuildsTheOpenJsonSelect()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        ' A plain parameter holding a JSON object with a string member and a nested object.
        P.UserConstants.Add(New BL_USERConstants With {.Key = "Doc", .InputType = BL_USERConstants.EnumInputType.None, .Value = "{""a"":""1"",""b"":{""c"":2}}"})
        ' The two-argument form reads one member, either from a resolved parameter or from a
        ' quoted literal with doubled inner quotes. A nested object comes back as raw JSON text.
        Assert.Equal("1 {""c"":2}", Mail.DXCP("#JSON(#DX(Doc), a) #JSON(""{""""a"""":""""1"""",""""b"""":{""""c"""":2}}"", b)"))
        Dim Orders = CType(P.AddToRegistry(New BLTI_SQLLocalDB With {.ObjectName = "Orders"}, BL_Project.EnumScenario.NewObject), BLTI_SQLLocalDB)
        Orders.Fields.Add(New BLF_Field With {.FieldName = "Id", .Key = True})
        Orders.Fields.Add(New BLF_Field With {.FieldName = "Doc"})
        ' The three-argument form on a table builds a SQL select. The table's key fields come from
        ' m, and each listed member becomes an nvarchar(max) column read by openjson from the
        ' named field.
        Assert.Equal("Select m.[Id],s.[a],s.[b] from dbo.[Orders] m cross apply openjson( m.[Doc] )  WITH ( a nvarchar(max) '$.a',b nvarchar(max) '$.b' ) s",
                     Mail.DXCP("#JSON([Orders], Doc, ""a,b"")", DXStatement.ResolutionDepth.DXStatementsOnly, New DXLanguageSQLExpression))
        ' Spaces after the commas in the member list are trimmed, so the same SQL is produced.
        Assert.Equal("Select m.[Id],s.[a],s.[b] from dbo.[Orders] m cross apply openjson( m.[Doc] )  WITH ( a nvarchar(max) '$.a',b nvarchar(max) '$.b' ) s",
                     Mail.DXCP("#JSON([Orders], Doc, ""a, b"")", DXStatement.ResolutionDepth.DXStatementsOnly, New DXLanguageSQLExpression))
        ' A single argument fails the text and logs the argument count.
        Assert.Null(Mail.DXCP("#JSON(x)"))
        Assert.Contains("#JSON needs two parameters, but count of arguments is 1", Messages(Mail))
    End Sub

    <Fact>
    Public Sub Translate_StaysForItsStep_AndAutoNumber_BecomesARowNumber()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        Mail.DXstatus.CurrentDataRow = Row("Name", "Ann")
        ' DXTRANSLATE and the field token inside it are left as they are, while the field token
        ' outside it is resolved.
        Assert.Equal("DXTRANSLATE(#[Name]#) Ann", Mail.DXCP("DXTRANSLATE(#[Name]#) #[Name]#"))
        ' Without an argument DXAUTONUMBER numbers rows in no particular order. With a column it
        ' partitions and orders by that column.
        Assert.Equal("select ( ROW_NUMBER() OVER( order by (select NULL)) ), (ROW_NUMBER() OVER( PARTITION BY [Dept] order by [Dept]) )",
                     Mail.DXCP("select DXAUTONUMBER(), DXAUTONUMBER([Dept])"))
    End Sub

    <Fact>
    Public Sub Scriplet_TakesItsArguments_AndIsResolvedInItsOwnLanguage()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        Mail.DXstatus.CurrentDataRow = Row("Name", "Ann")
        P.UserConstants.Add(New BL_USERConstants With {.Key = "Base", .InputType = BL_USERConstants.EnumInputType.None, .Value = "5"})
        ' &1 and &2 in the body take the call's arguments in order. The body is General_Text, and
        ' its own #DX tokens are resolved too.
        P.Scriplets.Add(New DXScriplet With {.Name = "#Greet(who,dept)", .Scriplet = "Hi &1 of &2 at #DX(Base)", .ScriptLanguage = "General_Text"})
        ' The call matches the scriplet although its case differs. The field token argument is
        ' resolved from the row, the quoted "HR" loses its quotes, and #DX(Base) gives 5.
        Assert.Equal("<Hi Ann of HR at 5>", Mail.DXCP("<#greet(#[Name]#, ""HR"")>"))
    End Sub

    <Fact>
    Public Sub Scriplet_IsEscapedForTheTargetLanguage()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        P.Scriplets.Add(New DXScriplet With {.Name = "#Who()", .Scriplet = "O'Neil ""Jr""", .ScriptLanguage = "General_Text"})
        P.Scriplets.Add(New DXScriplet With {.Name = "#Doc()", .Scriplet = "{""a"":""x""}", .ScriptLanguage = "JSON"})
        ' Inserted into SQL, the single quote is doubled and the double quotes are kept.
        Assert.Equal("where n = 'O''Neil ""Jr""'", Mail.DXCP("where n = '#Who()'", DXStatement.ResolutionDepth.DXStatementsOnly, New DXLanguageSQLExpression))
        Assert.Equal("{""n"":""O\u0027Neil \u0022Jr\u0022""}", Mail.DXCP("{""n"":""#Who()""}", DXStatement.ResolutionDepth.DXStatementsOnly, New DXLanguageJSON))
        ' A JSON scriplet inserted into PartiQL has its double quotes turned into single quotes.
        Assert.Equal("INSERT INTO t VALUE {'a':'x'}", Mail.DXCP("INSERT INTO t VALUE #Doc()", DXStatement.ResolutionDepth.DXStatementsOnly, New DXLanguagePartiQL))
        P.Scriplets.Add(New DXScriplet With {.Name = "#Person()", .Scriplet = "{""n"":""O'Neil""}", .ScriptLanguage = "JSON"})
        ' An apostrophe inside the JSON value is doubled once the value is single-quoted for
        ' PartiQL.
        Assert.Equal("INSERT INTO t VALUE {'n':'O''Neil'}", Mail.DXCP("INSERT INTO t VALUE #Person()", DXStatement.ResolutionDepth.DXStatementsOnly, New DXLanguagePartiQL))
    End Sub

    <Fact>
    Public Sub WebScript_FindsCommands_AndCommentLines()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        Mail.DXstatus.CurrentDataRow = Row("Name", "Ann")
        ' Three lines: a command, a line starting with "* ", and a command with a field token.
        Dim Script = "URL(http://x)" & vbLf & "* TYPE(skipped)" & vbLf & "TYPE(#[Name]#)" & vbLf
        Dim Found As New List(Of DXStatement)
        Dim Position = 0
        ' Each search starts just past the previous statement's end and stops when FindNext
        ' returns Nothing, so every statement is seen once, in order.
        Do
            ' The scan the web automation run makes over its script.
            Dim S = DXStatement.FindNext(Mail, Script, Position, False, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, New DXLanguageWebScripting, -1)
            If S Is Nothing Then Exit Do
            Found.Add(S)
            Position = S.StatementEnds + 1
        Loop
        ' The "* " line is classified as a comment, and both commands as DXOther.
        Assert.Equal({DXStatement.DXStatementTypes.DXOther, DXStatement.DXStatementTypes.DXComments, DXStatement.DXStatementTypes.DXOther}, Found.Select(Function(x) x.DXStatementType).ToArray)
        Assert.Equal("* TYPE(skipped)", Found(1).StatementScript)
        ' Arguments are resolved at this depth, so the field token comes back as the row's value.
        Assert.Equal("Ann", Found(2).Arguments(0))
        ' A comment on the last line, with no line feed after it, is still found as a whole
        ' statement.
        Assert.Equal("* last", DXStatement.FindNext(Mail, "* last", 0, False, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, New DXLanguageWebScripting, -1).StatementScript)
        ' The editor paints the comment gray.
        Using Box As New RichTextBox
            Box.Text = Script
            Dim Language As New DXLanguageWebScripting
            Language.HighlightDXStatements(Box, Language.OnlyDXTokens)
            ' Selects a character inside the comment text, two places after its "*".
            Box.Select(Script.IndexOf("*") + 2, 1)
            Assert.Equal(Color.Gray.ToArgb, Box.SelectionColor.ToArgb)
            Box.Text = "* last"
            Language.HighlightDXStatements(Box, Language.OnlyDXTokens)
            ' The last character of "* last" is gray as well, so the comment colour reaches the
            ' end of a text that has no line feed.
            Box.Select(5, 1)
            Assert.Equal(Color.Gray.ToArgb, Box.SelectionColor.ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub TableTokens_GoThroughTheInternalDatabase()
        Dim P = NewScript()
        Dim Mail = NewMail(P, "Mail")
        ' A table the script knows about but cannot read, since the internal database is
        ' unreachable.
        Dim Rates = P.AddToRegistry(New BLTI_SQLLocalDB With {.ObjectName = "Rates"}, BL_Project.EnumScenario.NewObject)
        ' The scriplet's language marks it as SQL to be executed for its value.
        P.Scriplets.Add(New DXScriplet With {.Name = "#Stamp()", .Scriplet = "GETDATE()", .ScriptLanguage = "Executed_SQL_Expression"})
        ' The single-row lookup reads the table from the internal database, which cannot be reached here.
        Assert.Null(Mail.DXCP("x #[Rates.Value]# y"))
        ' The read failure is logged on the table's own status, while the resolution failure goes
        ' on Mail.
        Assert.Contains(Rates.DXstatus.MyMessages, Function(m) m.MessageText = "Internal Table Error" AndAlso m.TechnicalDetail.Contains("Aborting process"))
        Assert.Contains("DXObject DX Table:Rates datatable either does not exist", Messages(Mail))
        ' The table check above left no row count: the table counts as missing.
        Assert.Equal("( 1 = 0 ) No Data", Mail.DXCP("#DX(!TABLEEXISTS, rates) #DX(!TABLEROWCOUNT, Rates)"))
        ' An unknown table makes the row count token fail the whole text.
        Assert.Null(Mail.DXCP("#DX(!TABLEROWCOUNT, Ghost)"))
        ' An executed SQL scriplet asks the database for its value.
        Assert.Equal("at ", Mail.DXCP("at #Stamp()"))
        Assert.Contains("SQL error", Messages(Mail))
    End Sub

#End Region

#Region "L2 the editor"

    ''' <summary>
    ''' Stands in for the property grid's dialog service: ShowDialog hands the form to the test instead of showing it.
    ''' </summary>
    Private Class GridDialogService
        Implements IWindowsFormsEditorService, IServiceProvider, ITypeDescriptorContext
        Public Property Instance As Object Implements ITypeDescriptorContext.Instance
        ''' <summary>
        ''' Must be set before the editor opens its dialog; ShowDialog calls it directly.
        ''' </summary>
        Public Property OnDialog As Func(Of Form, DialogResult)
        Public Function ShowDialog(dialog As Form) As DialogResult Implements IWindowsFormsEditorService.ShowDialog
            Return OnDialog(dialog)
        End Function
        Public Sub DropDownControl(control As Control) Implements IWindowsFormsEditorService.DropDownControl
        End Sub
        Public Sub CloseDropDown() Implements IWindowsFormsEditorService.CloseDropDown
        End Sub
        ''' <summary>
        ''' Only the editor service is provided, by this object itself; any other requested service
        ''' gets Nothing.
        ''' </summary>
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType Is GetType(IWindowsFormsEditorService), Me, Nothing)
        End Function
        Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        ''' <summary>
        ''' Always True, so the editor is never stopped from changing the value.
        ''' </summary>
        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
    End Class

    ''' <summary>
    ''' OfType skips separators and other non-menu items. Single throws unless exactly one menu item
    ''' has that text.
    ''' </summary>
    Private Shared Function Item(Items As ToolStripItemCollection, Text As String) As ToolStripMenuItem
        Return Items.OfType(Of ToolStripMenuItem).Single(Function(x) x.Text = Text)
    End Function

    <Fact>
    Public Sub DXLanguageProperty_OpensTheEditor_WithItsMenus_AndInsertsFromThem()
        Dim P = NewScript()
        P.UserConstants.Add(New BL_USERConstants With {.Key = "Rate", .Caption = "Rate", .InputType = BL_USERConstants.EnumInputType.Text})
        P.Scriplets.Add(New DXScriplet With {.Name = "#Greet(who)", .Scriplet = "Hi &1", .ScriptLanguage = "General_Text", .Documentation = "Greets"})
        Dim Orders = CType(P.AddToRegistry(New BLTI_SQLLocalDB With {.ObjectName = "Orders"}, BL_Project.EnumScenario.NewObject), BLTI_SQLLocalDB)
        Orders.Fields.Add(New BLF_Field With {.FieldName = "Id"})
        Orders.Fields.Add(New BLF_Field With {.FieldName = "Amount"})

        ' The editor comes from the table's SQLInstructions property, and the language class
        ' itself serves as the UITypeEditor.
        Dim Prop = TypeDescriptor.GetProperties(Orders)("SQLInstructions")
        Dim Editor = CType(Prop.GetEditor(GetType(UITypeEditor)), UITypeEditor)
        Assert.IsType(Of DXLanguageSQLExpression)(Editor)
        Assert.Equal(UITypeEditorEditStyle.Modal, Editor.GetEditStyle(Nothing))

        Dim Seen As New List(Of String)
        ' Instance is the table, which is where the editor finds the fields it offers under Source
        ' Field Variables.
        Dim Grid As New GridDialogService With {.Instance = Orders}
        ' Runs in place of showing the dialog. It inspects the menus, inserts through them, checks
        ' the colours and returns OK so the edited text is accepted.
        Grid.OnDialog = Function(Dialog)
                            Dim TextBox = CType(Dialog, NiceTextEditorForm).textbox
                            ' The toolbar button and the right-click menu are one menu.
                            Dim Button = Dialog.Controls.OfType(Of ToolStrip).Single.Items.OfType(Of ToolStripDropDownButton).Single
                            Assert.Equal("Available Script Commands", Button.Text)
                            Dim Menu = Button.DropDownItems
                            Assert.Same(TextBox.ContextMenuStrip, Button.DropDown)
                            ' Top-level item texts are kept for the order check after the editor
                            ' closes.
                            Seen.AddRange(Menu.Cast(Of ToolStripItem).Select(Function(x) x.Text))
                            ' The SQL commands come from the language's syntax file.
                            Dim SqlMenu = Item(Menu, "SQL")
                            Assert.Contains(SqlMenu.DropDownItems.OfType(Of ToolStripMenuItem), Function(x) x.Text = "DX Tokens")
                            Assert.Equal({"Script Functions", "Local Scriplets"}, Item(Menu, "Additional Functions").DropDownItems.Cast(Of ToolStripItem).Select(Function(x) x.Text).ToArray)
                            ' Insert a field at the start, a parameter and a scriplet at the end.
                            TextBox.SelectionStart = 0
                            ' With the caret at the start, the field is inserted there as
                            ' #[Amount]#.
                            Item(Item(Menu, "Source Field Variables").DropDownItems, "Amount").PerformClick()
                            TextBox.SelectionStart = TextBox.TextLength
                            ' With the caret at the end, the parameter is appended as #DX(Rate).
                            Item(Item(Menu, "Parameters").DropDownItems, "Rate").PerformClick()
                            TextBox.SelectionStart = TextBox.TextLength
                            Item(Item(Item(Menu, "Additional Functions").DropDownItems, "Local Scriplets").DropDownItems, "#Greet(who)").PerformClick()
                            ' The language's highlighting: field variables blue, #DX green. (The editor copies it through
                            ' Rtf, which keeps no colours under Mono, so it is checked on the box itself.)
                            CType(Editor, DXLanguageBase).HighlightDXStatements(TextBox, DXLanguageInterface.EnumTokenSearch.DXTokensOnly)
                            ' This position is inside the #[Amount]# token inserted at the start.
                            TextBox.Select(2, 1)
                            Assert.Equal(Color.Blue.ToArgb, TextBox.SelectionColor.ToArgb)
                            TextBox.Select(TextBox.Text.IndexOf("#DX(") + 1, 1)
                            Assert.Equal(Color.Green.ToArgb, TextBox.SelectionColor.ToArgb)
                            Return DialogResult.OK
                        End Function
        ' Starting from " * 2 ", the result is the field before it and the parameter and scriplet
        ' name after it, in the order they were inserted.
        Dim Result = Editor.EditValue(Grid, Grid, " * 2 ")
        Assert.Equal("#[Amount]# * 2 #DX(Rate)#Greet(who)", Result)
        ' The WordWrap item's text depends on its state, so it is normalised before the menu order
        ' is compared.
        Assert.Equal({"Source Field Variables", "SQL", "Parameters", "Additional Functions", "WordWrap (Off)", "Edit Parameters and Scriplets..."}, Seen.Select(Function(x) If(x.StartsWith("WordWrap"), "WordWrap (Off)", x)).ToArray)
    End Sub

    <Fact>
    Public Sub EveryScriptLanguageFile_BuildsACommandMenu()
        ' Three syntax files come from the language classes and one from the resources as UTF-8
        ' bytes.
        Dim Files As New Dictionary(Of String, String) From {
            {"SQLLanguage", New DXLanguageSQLExpression().LanguageSyntaxJSON},
            {"SQLConditionLanguage", System.Text.Encoding.UTF8.GetString(Global.BririNia.My.Resources.SDResources.SQLConditionLanguage)},
            {"SAPBatchScriptLanguage", New DXLanguageSAPBatch().LanguageSyntaxJSON},
            {"SeleniumLanguage", New DXLanguageWebScripting().LanguageSyntaxJSON}}
        For Each F In Files
            Dim Menu As New ToolStripMenuItem(F.Key)
            ' Built with a click handler that does nothing, since only the menu's shape and tags
            ' are checked.
            BL_DXMenuBuilder.Add_ContextMenu(Menu, F.Value, Sub(s, e) Return)
            ' Flattened one level: an item with no children counts as a command itself, and
            ' otherwise its children are counted.
            Dim Commands = Menu.DropDownItems.OfType(Of ToolStripMenuItem).SelectMany(Function(x) If(x.DropDownItems.Count = 0, {x}, x.DropDownItems.OfType(Of ToolStripMenuItem)))
            Assert.True(Commands.Count > 3, F.Key)
            ' Each command must carry a non-empty Tag. The file name and item text are given in
            ' the failure message.
            Assert.All(Commands, Sub(x) Assert.False(String.IsNullOrEmpty(CStr(x.Tag)), F.Key & ": " & x.Text))
        Next
    End Sub

#End Region

End Class
