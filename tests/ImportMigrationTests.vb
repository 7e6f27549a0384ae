Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' Import (file tables into the internal database), migration (the SQL the internal database runs) and the
''' internal database's export / reattach. No SQL Server runs here, so each job goes as far as its SqlClient call,
''' which fails and is reported on the object's status the way the program reports it.
''' </summary>
Public Class ImportMigrationTests

    Private Const CloudPartition As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01"

    ''' <summary>
    ''' A script with a cloud process, made the way a script is opened for a run (CreateProcess for the seed's
    ''' scheduled process, then NewDXScriptStatusAsync, which also gives the script its internal database
    ''' connection). Messages on the script's objects are kept only when the script has a process. As in a
    ''' background run, messages that force interaction are logged rather than shown in a message box.
    ''' </summary>
    Private Shared Function NewScript() As BL_Project
        Assert.True(SignInToCloud(), "sign-in to the cloud stand-in failed")
        DX.InitialGlobalExecutionParameters.Background = True
        Dim Script As New BL_Project
        Script.DXstatus.MyOwner = Script
        Dim ProcessKey = Task.Run(Function() SDCustomerProcess.CreateProcess(SSObjectKey.GetObjectKey(CloudPartition & "#ScheduledProcess#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a07"), Nothing)).GetAwaiter.GetResult()
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Task.Run(Function() ProcessKey.Save(False)).GetAwaiter.GetResult())
        Script.MyLocalProcess.MyProcessKey = ProcessKey
        Assert.True(Task.Run(Function() Script.DXstatus.MyDXScriptStatus.NewDXScriptStatusAsync(ProcessKey)).GetAwaiter.GetResult())
        Return Script
    End Function

    Private Shared Function Messages(Item As _BL_GENERICITem_BaseClass) As String
        Return String.Join(vbLf, Item.DXstatus.MyMessages.Select(Function(m) m.MessageText & " " & m.TechnicalDetail))
    End Function

    Private Shared Function NewField(Name As String, Optional Type As String = "Text", Optional Key As Boolean = False, Optional JoinName As String = "") As BLF_Field
        Return New BLF_Field With {.FieldName = Name, .FieldType = Type, .Key = Key, .JoinName = JoinName, .Caption = Name, .Include = True, .Included = True}
    End Function

#Region "Table types"

    <Fact>
    Public Sub ScriptWorker_OffersTheFileTablesLocalDataAndTheFolderConnection()
        Dim W = DX.ScriptWorker
        For Each T In {GetType(BLT_Excel), GetType(BLT_Text), GetType(BLT_XML), GetType(BLTI_SQLLocalDB)}
            Assert.Contains(T, W.ListOfNewSourceTableTypes)
            Assert.Contains(T, W.ListOfNewTargetTableTypes)
        Next
        Assert.Contains(GetType(BLC_Folder), W.ListOfNewConnectionTypes)
        ' Types whose method is marked not yet implemented stay out.
        Assert.DoesNotContain(GetType(BLT_SQLLocalDB), W.ListOfNewSourceTableTypes)
        Assert.DoesNotContain(GetType(BLC_SQLLocalDB), W.ListOfNewConnectionTypes)
    End Sub

#End Region

#Region "W7 Import step and the file tables"

    <Fact>
    Public Async Function ImportStep_ImportsAnXmlTable_UpToTheInternalDatabase() As Task
        Dim Script = NewScript()
        Dim XmlFile = Path.Combine(NewTempFolder(), "people.xml")
        File.WriteAllText(XmlFile, "<People><Person><Id>1</Id><Name>Ann</Name></Person><Person><Id>2</Id><Name>Bob</Name></Person></People>")
        Dim ImportStep = CType(Script.AddToRegistry(New BLS_Import, BL_Project.EnumScenario.NewObject), BLS_Import)
        Dim Table = CType(Script.AddToRegistry(New BLT_XML With {.FileName = XmlFile}, BL_Project.EnumScenario.NewObject), BLT_XML)
        ImportStep.AddSourceTable(Table, Nothing)
        ' As the table wizard does: the fields come from the file.
        Assert.True(Await Table.GetFields(Nothing))
        Assert.Equal({"Id", "Name"}, Table.Fields.Select(Function(f) f.FieldName))

        ' The Import menu of the step (VS_Import.MENU_SOURCETABLE_IMPORT).
        Dim Id = Await CentralObjectDispatch.SyncUserExecuteDXTable(Table, _BLT_Table_BaseClass.EnumImportMode.ImportAll)
        Await DX.AwaitAllAsync(New List(Of Guid) From {Id})

        ' The rows were read and handed to the internal database, whose connection cannot open here.
        Assert.Contains("Unable to Import or Export Table", Messages(Table))
        Assert.Contains("Aborting process", Messages(Table))
    End Function

    <Fact>
    Public Async Function XmlImport_ReadsTheNamedSubTable_OrTheNodeAnXPathSelects() As Task
        Dim Script = NewScript()
        Dim XmlFile = Path.Combine(NewTempFolder(), "shop.xml")
        File.WriteAllText(XmlFile, "<Shop><Orders><Order><Id>1</Id><Customer><Name>Ann</Name></Customer></Order><Order><Id>2</Id><Customer><Name>Bob</Name></Customer></Order></Orders>" &
                                   "<Stock><Item><Sku>a</Sku></Item></Stock></Shop>")
        Dim Table = CType(Script.AddToRegistry(New BLT_XML With {.FileName = XmlFile, .XMLSubTableName = "Order"}, BL_Project.EnumScenario.NewObject), BLT_XML)

        ' A table name: the nested Customer is flattened into the Order rows.
        Using Orders = Await Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, Nothing)
            Assert.Equal({"1|Ann", "2|Bob"}, Orders.Rows.Cast(Of DataRow).Select(Function(r) r("Id").ToString & "|" & r("Customer/Name").ToString))
        End Using

        ' An XPath: only the selected node is read.
        Table.XMLSubTableName = "//Stock"
        Using Stock = Await Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, Nothing)
            Assert.NotNull(Stock)
            Assert.Equal("Item", Stock.TableName)
            Assert.Equal({"a"}, Stock.Rows.Cast(Of DataRow).Select(Function(r) r("Sku").ToString))
        End Using
    End Function

    <Fact>
    Public Async Function TextTable_ReadsItsFieldsFromTheHeader_AndHandsItsRowsToTheInternalDatabase() As Task
        Dim Script = NewScript()
        Dim Folder = NewTempFolder()

        ' Pipe delimited with one header line: the delimiter is the character code.
        Dim PipeFile = Path.Combine(Folder, "codes.txt")
        File.WriteAllText(PipeFile, "Code|Label" & vbLf & "A|Alpha, first" & vbLf)
        Dim Pipe = CType(Script.AddToRegistry(New BLT_Text With {.FileName = PipeFile, .HeaderType = BLT_Text.EnumHeaderType.SingleHeader, .Delimiter = BLT_Text.EnumDelimiters.Pipe}, BL_Project.EnumScenario.NewObject), BLT_Text)
        Assert.True(Await Pipe.GetFields(Nothing))
        Assert.Equal({"Code", "Label"}, Pipe.Fields.Select(Function(f) f.FieldName))

        ' A SuccessFactors template: names on line 1, captions on line 2; a repeated name is numbered.
        Dim TemplateFile = Path.Combine(Folder, "users.csv")
        File.WriteAllText(TemplateFile, "Id,Id,Name" & vbLf & "User Id,Manager Id,Full Name" & vbLf & "1,2,Ann" & vbLf)
        Dim Template = CType(Script.AddToRegistry(New BLT_Text With {.FileName = TemplateFile, .HeaderType = BLT_Text.EnumHeaderType.SuccessFactors_Template, .Delimiter = BLT_Text.EnumDelimiters.Comma}, BL_Project.EnumScenario.NewObject), BLT_Text)
        Assert.True(Await Template.GetFields(Nothing))
        Assert.Equal({"Id/User Id", "Id2/Manager Id", "Name/Full Name"}, Template.Fields.Select(Function(f) f.FieldName & "/" & f.Caption))

        ' The rows go into the empty table the internal database makes for the fields; that is where it stops here.
        Assert.Null(Await Template.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, Nothing))
        Assert.Contains("CREATE TABLE dbo.[" & Template.ObjectName & "] ( [Id] NVARCHAR (MAX),[Id2] NVARCHAR (MAX),[Name] NVARCHAR (MAX)", Messages(Template))
    End Function

    <Fact>
    Public Async Function ImportStep_StartsNoTableImport_OnceItsRunIsStopped() As Task
        Dim Script = NewScript()
        Dim TextFile = Path.Combine(NewTempFolder(), "staff.csv")
        File.WriteAllText(TextFile, "Id,Name" & vbLf & "1,Ann" & vbLf)
        Dim ImportStep = CType(Script.AddToRegistry(New BLS_Import, BL_Project.EnumScenario.NewObject), BLS_Import)
        Dim Table = CType(Script.AddToRegistry(New BLT_Text With {.FileName = TextFile, .HeaderType = BLT_Text.EnumHeaderType.SingleHeader, .Delimiter = BLT_Text.EnumDelimiters.Comma}, BL_Project.EnumScenario.NewObject), BLT_Text)
        ImportStep.AddSourceTable(Table, Nothing)
        Assert.True(Await Table.GetFields(Nothing))

        ' Stop, or Abort of the step in the running tasks, cancels the step's token: the table imports go with it.
        Dim Before = Messages(Table)
        Using Stopped As New Threading.CancellationTokenSource
            Stopped.Cancel()
            Assert.False(Await BLS_Import.ImportTablesAsync(ImportStep, _BLT_Table_BaseClass.EnumImportMode.ImportAll, False, ImportStep.SourceTables, Stopped.Token))
        End Using
        Assert.Equal(Before, Messages(Table))
        Assert.Contains("Import stopped due to", Messages(ImportStep))
    End Function

    ''' <summary>
    ''' An Excel-made workbook: shared strings, row and cell references, a title row above the header.
    ''' </summary>
    Private Shared Sub WriteWorkbook(FilePath As String)
        Using Doc = SpreadsheetDocument.Create(FilePath, SpreadsheetDocumentType.Workbook)
            Dim WorkbookPart = Doc.AddWorkbookPart()
            WorkbookPart.Workbook = New Workbook()
            Dim Strings = WorkbookPart.AddNewPart(Of SharedStringTablePart)()
            Strings.SharedStringTable = New SharedStringTable()
            Dim StylesPart = WorkbookPart.AddNewPart(Of WorkbookStylesPart)()
            ' Style 1: built-in date format 14; style 2: custom format 164 "0.00".
            StylesPart.Stylesheet = New Stylesheet(
                New NumberingFormats(New NumberingFormat With {.NumberFormatId = 164UI, .FormatCode = "0.00"}),
                New Fonts(New Font()), New Fills(New Fill()), New Borders(New Border()),
                New CellFormats(New CellFormat(), New CellFormat With {.NumberFormatId = 14UI}, New CellFormat With {.NumberFormatId = 164UI}))
            Dim SheetPart = WorkbookPart.AddNewPart(Of WorksheetPart)()
            Dim Data As New SheetData()
            SheetPart.Worksheet = New Worksheet(Data)
            WorkbookPart.Workbook.AppendChild(New Sheets(New Sheet With {.Id = WorkbookPart.GetIdOfPart(SheetPart), .SheetId = 1UI, .Name = "Staff"}))

            Dim TextCell = Function(Ref As String, Value As String)
                               Strings.SharedStringTable.AppendChild(New SharedStringItem(New Text(Value)))
                               Return New Cell With {.CellReference = Ref, .DataType = CellValues.SharedString, .CellValue = New CellValue((Strings.SharedStringTable.ChildElements.Count - 1).ToString)}
                           End Function
            Dim NumberCell = Function(Ref As String, Value As String, Style As UInteger) New Cell With {.CellReference = Ref, .CellValue = New CellValue(Value), .StyleIndex = Style}

            Data.Append(New Row(TextCell("A1", "Staff list")) With {.RowIndex = 1UI})
            Data.Append(New Row(TextCell("A2", "Name"), TextCell("B2", "Age"), TextCell("C2", "Rate"), TextCell("D2", "Start"), TextCell("E2", "Active"), TextCell("F2", "Code")) With {.RowIndex = 2UI})
            Data.Append(New Row(TextCell("A3", "Ann"), NumberCell("B3", "31", 0UI), NumberCell("C3", "2.5", 2UI), NumberCell("D3", "45000", 1UI),
                                New Cell With {.CellReference = "E3", .DataType = CellValues.Boolean, .CellValue = New CellValue("1")}, NumberCell("F3", "7", 0UI)) With {.RowIndex = 3UI})
            ' Row 4 leaves Age empty and puts text into Code.
            Data.Append(New Row(TextCell("A4", "Bob"), NumberCell("C4", "3", 2UI), NumberCell("D4", "45001", 1UI), TextCell("F4", "X7")) With {.RowIndex = 4UI})
            WorkbookPart.Workbook.Save()
        End Using
    End Sub

    <Fact>
    Public Async Function ExcelTable_TypesItsFieldsFromTheCells_BelowTheChosenHeaderLine() As Task
        Dim Script = NewScript()
        Dim Workbook = Path.Combine(NewTempFolder(), "staff.xlsx")
        WriteWorkbook(Workbook)
        Dim Table = CType(Script.AddToRegistry(New BLT_Excel With {.ExcelFileName = Workbook, .ExcelTab = "Staff", .HeaderType = BLT_Excel.EnumXLHeaderType.SingleHeaderOnSecondLine}, BL_Project.EnumScenario.NewObject), BLT_Excel)

        Assert.True(Await Table.GetFields(Nothing))
        Assert.Equal({"Name Text 0", "Age Number 0", "Rate Number 2", "Start Date 0", "Active TrueFalse 0", "Code Text 0"},
                     Table.Fields.Select(Function(f) $"{f.FieldName} {f.FieldType} {f.Decimals}"))

        ' The rows go into the empty table the internal database makes for the fields; that is where it stops here.
        Assert.Null(Await Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, Nothing))
        Assert.Contains("Could not create initial data table", Messages(Table))
    End Function

    <Fact>
    Public Sub DataTableToExcel_WritesOneSheet_WithTypedCells()
        Dim Table As New DataTable
        Table.Columns.Add("Name", GetType(String))
        Table.Columns.Add("Age", GetType(Long))
        Table.Columns.Add("Rate", GetType(Decimal))
        Table.Columns.Add("Start", GetType(Date))
        Table.Columns.Add("Active", GetType(Boolean))
        Table.Rows.Add("Ann", 31L, 2.5D, #2023-03-15#, True)
        Table.Rows.Add(DBNull.Value, 42L, 3D, #2023-03-16#, False)
        Dim Workbook = Path.Combine(NewTempFolder(), "out.xlsx")

        Call New BLT_Excel().DataTableToExcel(Table, Workbook, "Data: 2023/03")

        Using Doc = SpreadsheetDocument.Open(Workbook, False)
            Dim Sheet = Doc.WorkbookPart.Workbook.Descendants(Of Sheet)().Single()
            Assert.Equal("Data 202303", Sheet.Name.Value)
            Dim Rows = CType(Doc.WorkbookPart.GetPartById(Sheet.Id.Value), WorksheetPart).Worksheet.Descendants(Of Row)().ToList()
            Assert.Equal(3, Rows.Count)
            Assert.Equal({"Name", "Age", "Rate", "Start", "Active"}, Rows(0).Elements(Of Cell)().Select(Function(c) c.CellValue.Text))
            Dim Ann = Rows(1).Elements(Of Cell)().ToList()
            Assert.Equal({"Ann", "31", "2.5", #2023-03-15#.ToOADate.ToString(Globalization.CultureInfo.InvariantCulture), "1"}, Ann.Select(Function(c) c.CellValue.Text))
            Assert.Equal(CellValues.String, Ann(0).DataType.Value)
            Assert.Null(Ann(1).DataType)
            Assert.Equal(2UI, Ann(3).StyleIndex.Value)
            Assert.Equal(CellValues.Boolean, Ann(4).DataType.Value)
            Assert.Equal({"", "0"}, Rows(2).Elements(Of Cell)().Where(Function(c, i) i = 0 Or i = 4).Select(Function(c) c.CellValue.Text))
        End Using

        ' The table reads the fields of the workbook back, though its rows carry no row numbers and it has no shared
        ' string part.
        Dim Excel = CType(NewScript().AddToRegistry(New BLT_Excel With {.ExcelFileName = Workbook, .ExcelTab = "Data 202303"}, BL_Project.EnumScenario.NewObject), BLT_Excel)
        Assert.True(Task.Run(Function() Excel.GetFields(Nothing)).GetAwaiter.GetResult(), Messages(Excel))
        Assert.Equal({"Name Text", "Age Number", "Rate Text", "Start Date", "Active TrueFalse"}, Excel.Fields.Select(Function(f) $"{f.FieldName} {f.FieldType}"))
    End Sub

#End Region

#Region "W8 Migration step: the SQL it builds"

    ''' <summary>
    ''' A migration made the way the script window adds one (FinishNewMigrationFromTree with a Local Data target),
    ''' from Employees and Salaries joined by the join name Emp, into the target's four fields. Country is turned into
    ''' a code by a value translation. Unique values, a field filter and a table filter are set.
    ''' </summary>
    Private Shared Function PayrollMigration(Script As BL_Project) As BLS_Migration
        Dim Employees = CType(Script.AddToRegistry(New BLTI_SQLLocalDB With {.ObjectName = "Employees"}, BL_Project.EnumScenario.NewObject), BLTI_SQLLocalDB)
        Employees.Fields.AddRange({NewField("Id", "Number", True, "Emp"), NewField("Name"), NewField("Country")})
        Dim Salaries = CType(Script.AddToRegistry(New BLTI_SQLLocalDB With {.ObjectName = "Salaries"}, BL_Project.EnumScenario.NewObject), BLTI_SQLLocalDB)
        Salaries.Fields.AddRange({NewField("EmpId", "Number", False, "Emp"), NewField("Amount", "Number")})

        Dim Migration As New BLS_Migration
        Assert.True(Task.Run(Function() Migration.FinishNewMigrationFromTree(Script, GetType(BLTI_SQLLocalDB), Nothing)).GetAwaiter.GetResult())
        Migration.TargetTable.Fields.AddRange({NewField("Id", "Number", True), NewField("Name"), NewField("CountryCode"), NewField("Amount", "Number")})
        Migration.AddSourceTable(Employees, Nothing)
        Migration.AddSourceTable(Salaries, Nothing)

        With Migration.Translation
            .JoinType = BLF_JOIN.EnumJoinLogic.LeftJoin
            ' As the Translations button does before the editor opens.
            Assert.True(Task.Run(Function() .UpdateTranslations(Nothing)).GetAwaiter.GetResult())
            Assert.Equal({"Id", "Name", "CountryCode", "Amount"}, .FieldTranslations.Select(Function(x) x.TargetField))
            .FieldTranslations(0).SourceField_Expr = "[Employees].[Id]"
            .FieldTranslations(1).SourceField_Expr = "[Employees].[Name]"
            .FieldTranslations(2).SourceField_Expr = "DXTRANSLATE()"
            .FieldTranslations(2).VTK1 = "[Employees].[Country]"
            .FieldTranslations(2).ValueTranslationList.Add(New BL_ValueTranslation With {.TK1 = "Germany", .Value = "DE"})
            .FieldTranslations(2).ValueTranslationList.Add(New BL_ValueTranslation With {.TK1 = "Côte d'Ivoire", .Value = "CI"})
            .FieldTranslations(3).SourceField_Expr = "[Salaries].[Amount]"
            .UniqueValues = True
            .Filter = "[Employees].[Id] > 0"
            .SourceViewFields.Single(Function(x) x.FieldName = "[Salaries].[Amount]").Filter = "> 100"
        End With
        Return Migration
    End Function

    <Fact>
    Public Sub Migration_BuildsItsInsert_FromTheJoinAndTheValueTranslation()
        Dim Script = NewScript()
        Dim Migration = PayrollMigration(Script)
        Dim Target = Migration.TargetTable.ObjectName

        ' The join name became an automatic join on the second table's field.
        Assert.Equal("{AutoJoin} = [Employees].[Id]", Migration.Translation.SourceViewFields.Single(Function(x) x.FieldName = "[Salaries].[EmpId]").JoinName)

        Dim Select_ = "SELECT DISTINCT [Employees].[Id] AS [Id_Expr],[Employees].[Name] AS [Name_Expr]," &
                      "(CASE WHEN [Employees].[Country] = N'Germany' THEN 'DE' WHEN [Employees].[Country] = N'Côte d''Ivoire' THEN 'CI' END) AS [CountryCode_Expr]," &
                      "[Salaries].[Amount] AS [Amount_Expr]"
        Dim FromWhere = "FROM dbo.[Employees] LEFT JOIN dbo.[Salaries] On  ([Salaries].[EmpId] = [Employees].[Id]) " & vbLf &
                        "WHERE (([Salaries].[Amount]> 100)) AND ([Employees].[Id] > 0)"
        ' The statement the editor shows as "Generated SQL Statement".
        Assert.Equal($"INSERT INTO dbo.[{Target}] ( [Id], [Name], [CountryCode], [Amount]) " & vbLf & Select_ & vbLf & FromWhere, Migration.Translation.GetSQL())
        ' A preview takes the first rows only.
        Assert.Equal(Select_.Replace("DISTINCT", "DISTINCT TOP " & DX.ScriptWorker.PreviewRecords) & vbLf & FromWhere,
                     Script.MyIntDataConn.BuildSQL(Migration, _BLT_Table_BaseClass.EnumImportMode.Preview))
        ' An inner join changes only the join.
        Migration.Translation.JoinType = BLF_JOIN.EnumJoinLogic.InnerJoin
        Assert.Contains("FROM dbo.[Employees] INNER JOIN dbo.[Salaries] On  ([Salaries].[EmpId] = [Employees].[Id]) ", Migration.Translation.GetSQL())
        ' A value translation keyed on its second column only.
        Dim OnlySecond As New BL_FieldTranslation With {.VTK2 = "[Employees].[Country]"}
        OnlySecond.ValueTranslationList.Add(New BL_ValueTranslation With {.TK2 = "Germany", .Value = "DE"})
        Assert.Equal("(CASE WHEN [Employees].[Country] = N'Germany' THEN 'DE' END)", Migration.Translation.GetValueTranslationSQL(OnlySecond))
    End Sub

    <Fact>
    Public Sub Migration_ModesAndJoinTypes_ShapeTheSql()
        Dim Script = NewScript()
        Dim Migration = PayrollMigration(Script)
        Dim IntData = Script.MyIntDataConn

        ' Value combinations of the translation being edited, for the value translation grid.
        Migration.Translation.FieldTranslations(2).RetrieveValueCombinations = True
        Assert.StartsWith("SELECT DISTINCT 'CountryCode' AS TargetField, [Employees].[Country] AS VTK1, '' AS VTK2, '' AS VTK3, '' AS VTK4, '' AS [TValue]" & vbLf & "FROM dbo.[Employees] LEFT JOIN",
                          IntData.BuildSQL(Migration, _BLT_Table_BaseClass.EnumImportMode.FindCombination))
        Migration.Translation.FieldTranslations(2).RetrieveValueCombinations = False

        ' Duplicates are found on the target table's key fields.
        Dim Duplicates = IntData.BuildSQL(Migration, _BLT_Table_BaseClass.EnumImportMode.FindDuplicates)
        Assert.Contains("group by [Id_Expr] having count([Id_Expr])>1) grouped", Duplicates)
        Assert.EndsWith("On maintable.[Id_Expr]=grouped.[Id_Expr]", Duplicates)
        Migration.TargetTable.Fields(0).Key = False
        Assert.Null(IntData.BuildSQL(Migration, _BLT_Table_BaseClass.EnumImportMode.FindDuplicates))
        Assert.Contains("Unable to find duplicates without Target Table Key Fields!", Messages(IntData))

        ' Grouping: Group By fields go to GROUP BY, the others are aggregated, a result filter goes to HAVING.
        With Migration.Translation
            .AdvancedQuery = True
            .FieldTranslations(0).AdvancedOption = "Group By"
            .FieldTranslations(1).AdvancedOption = "Max"
            .FieldTranslations(2).AdvancedOption = "Max"
            .FieldTranslations(3).AdvancedOption = "SUM"
            .FieldTranslations(3).PostFilter = "> 1000"
        End With
        Dim Grouped = Migration.Translation.GetSQL()
        Assert.Contains("SUM([Salaries].[Amount]) AS [Amount_Expr]", Grouped)
        Assert.EndsWith(vbLf & "GROUP BY [Employees].[Id]" & vbLf & "HAVING ((SUM([Salaries].[Amount]) > 1000))", Grouped)
        Migration.Translation.AdvancedQuery = False

        ' A union reads every source table with the first table's bare field names; a field filter applies to each.
        With Migration.Translation
            .JoinType = BLF_JOIN.EnumJoinLogic.Union
            .RefreshSourceViewFields()
            .Filter = Nothing
            .SourceViewFields.Single(Function(x) x.FieldName = "[Name]").Filter = " <> ''"
        End With
        Dim Union = Migration.Translation.GetSQL()
        Assert.Contains(vbLf & "FROM dbo.[Employees]" & vbLf & "WHERE (([Name] <> ''))" & vbCrLf & " UNION ALL" & vbCrLf, Union)
        Assert.EndsWith(vbLf & "FROM dbo.[Salaries]" & vbLf & "WHERE (([Name] <> ''))", Union)
    End Sub

    <Fact>
    Public Async Function MigrationStep_PreviewsAndExecutes_UpToTheInternalDatabase() As Task
        Dim Script = NewScript()
        Dim Migration = PayrollMigration(Script)

        ' Preview (VS_FieldTranslation) runs the SQL on the internal database.
        Assert.Null(Await Migration.Translation.Translate(_BLT_Table_BaseClass.EnumImportMode.Preview, Nothing))
        Assert.Contains("Translation failed", Messages(Migration.Translation))
        Assert.Contains("Aborting process", Messages(Migration.Translation))

        ' Execute (VS_Migration) checks first; a check that cannot run reports errors.
        Assert.False(Await Migration.Translation.CheckTranslation())
        Dim Id = Await CentralObjectDispatch.SyncExecuteDXStep(Migration, _BLS_StepType_Interface.EnumSubStep.MigrationTranslationOnly)
        Await DX.AwaitAllAsync(New List(Of Guid) From {Id})
        Assert.Contains("Could not create Table", Messages(Migration.TargetTable))
        Assert.Contains("Translation failed as Target Table could not be created", Messages(Migration.Translation))

        ' A full run whose translation does not end well reports a failure, though its sources count as imported.
        Migration.SourceTables.ForEach(Sub(t) t.DXstatus.STATUSOVERRIDE = StatusHelper.SLevels.ExecutedOk)
        Assert.False(Await Migration.ASyncExecuteWithLock(_BLS_StepType_Interface.EnumSubStep.All, Nothing))
    End Function

#End Region

#Region "W8 Migration step: the translation editor"

    ''' <summary>
    ''' Opens a dialog the way the program does and works in it while it is open: a timer of this thread ticks in the
    ''' dialog's own message loop. The dialog is closed after the work; a failure inside is raised here.
    ''' </summary>
    Private Shared Sub InDialog(Of T As System.Windows.Forms.Form)(Open As Action, Work As Action(Of T))
        Dim Failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Using Watcher As New System.Windows.Forms.Timer With {.Interval = 50}
            AddHandler Watcher.Tick, Sub()
                                         Dim Dialog = System.Windows.Forms.Application.OpenForms.OfType(Of T).LastOrDefault(Function(x) x.Visible)
                                         If Dialog Is Nothing Then Return
                                         Watcher.Stop()
                                         Try
                                             Work(Dialog)
                                         Catch ex As Exception
                                             Failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                                         End Try
                                         Dialog.Close()
                                     End Sub
            Watcher.Start()
            Open()
        End Using
        Failure?.Throw()
    End Sub

    <Fact>
    Public Sub TranslationEditor_KeepsWhatIsTypedIntoEmptyCells()
        Dim Translation = PayrollMigration(NewScript()).Translation
        Translation.FieldTranslations(1).SourceField_Expr = Nothing
        InDialog(Of VS_FieldTranslation)(Sub() VS_FieldTranslation.ShowMe(Translation),
            Sub(Dialog)
                Dialog.TabControl_tablefilter.SelectedIndex = 1
                ' Entering an empty cell opens its edit box; the text typed there stays when the user moves on.
                For Each Grid In {Dialog.DataGridViewTranslations, Dialog.DataGridViewSourceView}
                    Grid.CurrentCell = Grid.Rows(1).Cells(1)
                    Grid.EditingControl.Text = If(Grid Is Dialog.DataGridViewSourceView, "<> ''", "[Employees].[Name]")
                    Grid.CurrentCell = Grid.Rows(2).Cells(1)
                Next
            End Sub)
        Assert.Equal("[Employees].[Name]", Translation.FieldTranslations(1).SourceField_Expr)
        Assert.Equal("<> ''", Translation.SourceViewFields(1).Filter)
    End Sub

    <Fact>
    Public Sub TranslationEditor_DoubleClickOnATranslationWithKeys_OpensItsValueTranslations()
        Dim Translation = PayrollMigration(NewScript()).Translation
        Dim Opened As String = Nothing
        InDialog(Of VS_FieldTranslation)(Sub() VS_FieldTranslation.ShowMe(Translation),
            Sub(Dialog)
                Dim Grid = Dialog.DataGridViewTranslations
                ' The first click enters the cell, which lays its edit box over it: the second click lands on the box.
                Dim Cell = Grid.GetCellDisplayRectangle(1, 2, False)
                Grid.CurrentCell = Grid.Rows(2).Cells(1)
                RaiseMouse(Grid, "OnMouseClick", Cell.X + 5, Cell.Y + 5)
                InDialog(Of VS_ValueTranslations)(Sub() RaiseMouse(Grid.EditingControl, "OnMouseDown", 5, 5), Sub(Values) Opened = Values.Text)
            End Sub)
        Assert.Equal(" Value Translations for CountryCode (2 rows)", Opened)
    End Sub

    <Fact>
    Public Sub ValueTranslations_TwoPairsTypedIntoTheNewRow_AreKeptAndTranslate()
        Dim Translation = PayrollMigration(NewScript()).Translation
        Dim CountryCode = Translation.FieldTranslations(2)
        CountryCode.ValueTranslationList.Clear()
        ' In the new row: the key, Tab, the value, Tab, twice.
        InDialog(Of VS_ValueTranslations)(Sub() VS_ValueTranslations.ShowMe(Translation, CountryCode),
            Sub(Dialog) TypeIntoNewRow(Dialog.DataGridViewValueTranslations, Dialog.TK1.Index, System.Windows.Forms.Keys.Tab, "Germany", "DE", "France", "FR"))
        Assert.Contains("(CASE WHEN [Employees].[Country] = N'Germany' THEN 'DE' WHEN [Employees].[Country] = N'France' THEN 'FR' END)", Translation.GetSQL())
    End Sub

#End Region

#Region "User SQL syntax check"

    <Fact>
    Public Sub CheckExpression_PassesGoodSql_AndExplainsBadSql()
        Dim Script = NewScript()
        Dim Migration = PayrollMigration(Script)
        Dim Check = Function(Expression As String, Type As _BLCI_Connection_Interface.EnumExpressionType) Script.MyIntDataConn.CheckExpression(Migration.Translation, Expression, Type)

        Assert.Equal("", Check("LEFT([Employees].[Name], 3) + ' -- x'", _BLCI_Connection_Interface.EnumExpressionType.Translation))
        Assert.Equal("", Check("[Employees].[Id] -- a comment", _BLCI_Connection_Interface.EnumExpressionType.Translation))
        Assert.Contains("Incorrect syntax", Check("LEFT([Employees].[Name], 3", _BLCI_Connection_Interface.EnumExpressionType.Translation))

        Assert.Equal("", Check("{AutoField} BETWEEN 100 AND 200", _BLCI_Connection_Interface.EnumExpressionType.Filter))
        Assert.Contains("Incorrect syntax", Check("> AND 3", _BLCI_Connection_Interface.EnumExpressionType.Filter))
        ' A bare value is made into a comparison, and the caller gets it back.
        Dim Value = "'DE'"
        Assert.Equal("", Script.MyIntDataConn.CheckExpression(Migration.Translation, Value, _BLCI_Connection_Interface.EnumExpressionType.Filter))
        Assert.Equal("= 'DE'", Value)

        Assert.Equal("", Check("1 = 1 AND 'a' <> 'b'", _BLCI_Connection_Interface.EnumExpressionType.Condition))
        Assert.NotEqual("", Check("1 = ", _BLCI_Connection_Interface.EnumExpressionType.Condition))
    End Sub

#End Region

#Region "W14 Internal database export and reattach"

    <Fact>
    Public Async Function InternalDatabase_ExportAndReattach_GoToTheDatabaseServer() As Task
        Dim Script = NewScript()
        Dim AppMessages = Function() String.Join(vbLf, DX.ScriptWorker.DXStatus.MyMessages.Select(Function(m) m.MessageText & " " & m.TechnicalDetail))
        Dim Folder = NewTempFolder()

        ' Export asks the server for the database's files first.
        Assert.False(Await DX.ScriptWorker.ForbiddenSaveDatabaseAs(Script, Path.Combine(Folder, "copy.mdf")))
        Assert.Contains("Unable to Save encrypted Database", AppMessages())
        Assert.Contains("SQL Error", Messages(Script.MyIntDataConn))

        ' Reattach takes the set of files sharing the name before "__", then takes the current database offline.
        File.WriteAllText(Path.Combine(Folder, "copy__data.mdf"), "")
        Assert.False(Await DX.ScriptWorker.ForbiddenReAttachDatabase(Script, Path.Combine(Folder, "copy__data.mdf")))
        Assert.Contains("Could not find all the database files", AppMessages())
        File.WriteAllText(Path.Combine(Folder, "copy__data_log.ldf"), "")
        Assert.False(Await DX.ScriptWorker.ForbiddenReAttachDatabase(Script, Path.Combine(Folder, "copy__data.mdf")))
        Assert.Contains("Unable to take the current database offline", AppMessages())
        Assert.False(Await DX.ScriptWorker.ForbiddenReAttachDatabase(Script, Path.Combine(Folder, "copy.mdf")))
        Assert.Contains("Invalid extension or file name", AppMessages())
    End Function

#End Region

End Class

''' <summary>
''' Runs alone: opening a script elsewhere moves the script folder (CScriptWorker.ScriptWorkerCurrentDirectory).
''' </summary>
<CollectionDefinition("Script folder", DisableParallelization:=True)>
Public Class ScriptFolderCollection
End Class

<Collection("Script folder")>
Public Class FileConnectionTests

    <Fact>
    Public Async Function FileConnections_WorkOnARealFolder() As Task
        ' A file under the script folder is kept relative to it and found again there.
        Dim Root = CScriptWorker.ScriptWorkerCurrentDirectory
        Dim Relative = BLC_Folder.GetRelativeFilePath(Path.Combine(Root, "in", "a.csv"))
        Assert.Equal(Path.Combine("in", "a.csv"), Relative)
        Assert.Equal(Path.Combine(CScriptWorker.ScriptWorkerCurrentDirectory, "in", "a.csv"), BLC_Folder.FinalFilePath(Relative))
        Dim Outside = Path.Combine(NewTempFolder(), "b.csv")
        Assert.Equal(Outside, BLC_Folder.GetRelativeFilePath(Outside))
        Assert.Equal(Outside, BLC_Folder.FinalFilePath(Outside))

        Dim Folder = NewTempFolder()
        File.WriteAllText(Path.Combine(Folder, "one.csv"), "")
        File.WriteAllText(Path.Combine(Folder, "two.txt"), "")
        Dim TextFolder As New BLC_Text With {.DirectoryPath = Folder}
        Assert.True(Await TextFolder.Check(True))
        Assert.Equal({"one.csv", "two.txt"}, TextFolder.GetTables().OrderBy(Function(x) x))

        Assert.True(Await New BLC_Folder().Check(True))
        Assert.False(Await New BLC_Excel().Check(True))
        Assert.True(Await New BLC_Excel With {.ExcelFilePath = Folder}.Check(True))
    End Function

End Class
