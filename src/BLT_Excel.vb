Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Validation
Imports BririNia.BLC_Folder


Partial Public Class BLT_Excel 'Note this Export/Import class uses Excel Core Library from Microsoft (nuget DocumentFormat.OpenXml)
    Inherits _BLT_Table_BaseClass

    Public Const ConstTypeName As String = "Excel"
    Public Const ConstObjectType As String = "DXTExcel"

    Public Enum EnumXLHeaderType
        SingleHeader
        DoubleHeader
        SingleHeaderOnSecondLine
        SingleHeaderOnThirdLine
        SingleHeaderOnFourthLine
        SingleHeaderOnFifthLine
        SingleHeaderOnSixthLine
        SingleHeaderOnSeventhLine
    End Enum

    'Note: in Excel, the first sheet starts with Column "A", second sheet with "Z"

    'Example of usage
    'https://www.codeproject.com/Articles/31983/Export-DataTable-to-Excel

    Private Shared TransArray(100, 100) As Integer
    Private Shared ReadOnly TransArrayLock As New Object

    ''' <summary>
    ''' Checked against the number format id of a cell's style. Custom format ids go through
    ''' LooksLikeDateFormat instead.
    ''' </summary>
    Private Shared ReadOnly BuiltInDateIds As New HashSet(Of UInteger) From {
        14UI, 15UI, 16UI, 17UI, 18UI, 19UI, 20UI, 21UI, 22UI,
        27UI, 28UI, 29UI, 30UI, 31UI, 32UI, 33UI, 34UI, 35UI, 36UI,
        45UI, 46UI, 47UI,
        50UI, 51UI, 52UI, 53UI, 54UI, 55UI, 56UI, 57UI, 58UI}

    Private _Typename As String = ConstTypeName
    Private _Version As String = "2017_01_19"
    Private _image As System.Drawing.Image = My.Resources.SDResources.Excel

    <Category("Data")>
    <DisplayName("Header Type")>
    Public Property HeaderType As EnumXLHeaderType = EnumXLHeaderType.SingleHeader

    ''' <summary>
    ''' Applies on import only; the writers never add these rows.
    ''' </summary>
    <Category("Data")>
    <DisplayName("Skip rows before header")>
    Public Property SkipTheFirstLines As Integer = 0

    <Browsable(False)>
    <Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    <Browsable(False), Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property

    <Browsable(False), Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    <Browsable(False)>
    <Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property IconName As System.Drawing.Image
        Get
            Return _image
        End Get
    End Property

    <Category("Excel Workbook")>
    <DisplayName("Tab Name")>
    <Description("Name of the WorkSheet (Tab). If left empty, the first Tab of the workbook will be defaulted")>
    Public Property ExcelTab As String

    <Category("Excel Workbook")>
    <DisplayName("File Name")>
    <Description("Name of the Excel File without the Folder. If the connection Points to a Folder only, this is the actual Excel File name.")>
    <Editor(GetType(V_UIFileDialog), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property ExcelFileName As String

    ''' <summary>
    ''' On JSON load, the file path is taken from the connection stored under the key, then the key
    ''' is cleared. XML loads go through the base class.
    ''' </summary>
    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
        Select Case SerializationType
            Case BL_Project.SerializationType.Json
                Dim c = CType(FindMyDXobjectIfexists(_GenericConnectionJsonKey), _BLC_Connection_BaseClass)
                ' A missing path becomes "".
                If TypeOf c Is BLC_Excel Then ExcelFileName = NZ(DirectCast(c, BLC_Excel).ExcelFilePath, "")
                _GenericConnectionJsonKey = Nothing
            Case BL_Project.SerializationType.XML
                MyBase.SerializationFollowUp(Scenario, SerializationType)
            Case Else

        End Select
    End Sub

    <Xml.Serialization.XmlIgnore, Json.Serialization.JsonIgnore, Browsable(False)>
    Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            ' This object keeps its file in ExcelFileName, so it has no connection object, and
            ' assignments are ignored.
            Return Nothing
        End Get
        Set(value As _BLC_Connection_BaseClass)
        End Set
    End Property

    <Category("Location")>
    <DisplayName("Full Path")>
    <Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Private ReadOnly Property MyRealPath As String
        Get
            ' Never returns empty: a blank resolved path falls back to ConstTypeName.
            Dim dd As String = BLC_Folder.FinalFilePath(ExcelFileName)
            If dd Is Nothing OrElse dd.Trim = "" Then dd = ConstTypeName
            Return dd
        End Get
    End Property

    <Xml.Serialization.XmlIgnore>
    <Browsable(False)>
    <Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromConnection
    <Xml.Serialization.XmlIgnore>
    <Browsable(False)>
    <Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.Manual


    <DisplayName("Generated Final Path")>
    <Category("Location")>
    <Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            ' For example, "Book.xlsx  [Data]", or the first-tab marker when no tab is set.
            Return MyRealPath & "  " & If(NZ(ExcelTab, "").Trim = "", "[<use first Tab found>]", $"[{ExcelTab}]")

        End Get
    End Property

    <DebuggerStepThrough()>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True 'for now
    End Function

    <DebuggerStepThrough>
    Public Overrides Async Function AddNewWizard(CT As Threading.CancellationToken) As Task(Of Boolean)

        ' On the target side the file does not need to exist yet, and the tab name is fixed.
        If IsTarget Then
            'Target workbook: ask for a folder and a file name
            Dim FolderPath As String = ""
            FolderPath = V_File_Utility.LocateDirectory("Specify the Excel Workbook location", Nothing)
            If FolderPath = "" Then Return False

            ' InputBox returns "" when cancelled, which ends the wizard.
            Dim WorkbookName As String = InputBox("Specify the name of the Excel Workbook", DefaultResponse:="Excel.xlsx")
            If WorkbookName = "" Then Return False

            ExcelFileName = Path.Combine(FolderPath, WorkbookName)
            Await Rename(WorkbookName)
            ExcelTab = "DX Excel Export"
            Return True
        End If

        'Source workbook: pick an existing file
        Dim FileName As String = V_File_Utility.OpenFileName("Find Excel Workbook", "Excel WorkSheets|*.xlsx;", "")
        If FileName = "" Then Return False

        ExcelFileName = FileName

        Try
            Using document As SpreadsheetDocument = SpreadsheetDocument.Open(FileName, False)
                Dim wbPart As WorkbookPart = document.WorkbookPart
                Dim sheetList As IEnumerable(Of Sheet) = wbPart.Workbook.GetFirstChild(Of Sheets).Elements(Of Sheet)()
                ' The source side defaults to the first tab. A workbook with no sheets makes First
                ' throw, and the wizard returns False.
                ExcelTab = sheetList.First.Name
            End Using

            Await Rename(ExcelTab)
            ' The file is opened with the full path before it is stored as a relative one.
            ExcelFileName = BLC_Folder.GetRelativeFilePath(FileName)
        Catch ex As Exception
            Return False
        End Try

        ' If fields are found, a full import runs once and its result is returned; without fields
        ' the wizard still returns True.
        Dim FieldsFound As Boolean = Await GetFields(CT)
        If FieldsFound Then
            Return Await AsyncImportExportWithLock(EnumImportMode.ImportAll, CT)
        End If

        Return True
    End Function

    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        Return Nothing
    End Function

    Public Sub New()
        ObjectName = "New " & TypeName
    End Sub


    ''' <summary>
    ''' Opens the file read-only and returns the package Version property, which can be Nothing.
    ''' </summary>
    Public Shared Function GetExtendedVersionProperty(path As String) As String
        Using document As SpreadsheetDocument = SpreadsheetDocument.Open(path, False)
            Return document.PackageProperties.Version
        End Using
    End Function

    ''' <summary>
    ''' Implementation of the Export function when called from a Datatable (in-memory)
    ''' to something else (here an Excel Workbook/worksheet)
    ''' </summary>
    ''' <param name="p_mode"></param>
    ''' <param name="CT"></param>
    ''' <returns></returns>
    <DebuggerStepThrough>
    Public Overrides Async Function [Export](p_mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of Boolean)

        ' Retrieve the DataTable and write its content to an Excel Workbook
        Using Dtable = Await GetData(p_mode)
            ' The target file is rewritten from scratch, with the tab name resolved from ExcelTab.
            DataTableToExcel(Dtable, MyRealPath, DXCP(ExcelTab, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
        End Using

        Return Await Task.FromResult(True)
    End Function

    <DebuggerStepThrough>
    Public Overrides Async Function [Import](p_Mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of DataTable)

        Return Await ExcelToDataTableFast(p_Mode, MyRealPath, DXCP(ExcelTab, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), CT)

    End Function

    ''' <summary>
    ''' Fills a lookup indexed by the character codes of the first two characters of a cell
    ''' reference, giving the 1-based column number. A letter followed by a digit is a one-letter
    ''' column: "C5" gives 67 - 64 = 3. Two letters give (first - 64) * 26 + (second - 64): "AB7"
    ''' gives 1 * 26 + 2 = 28. Any other pair of characters stays 0.
    ''' </summary>
    Public Shared Sub CreateExcelCellReferenceTranslation()

        ' The "AA" entry holds 27 once the table is filled, so a nonzero value means the shared
        ' table is already built and the work is done only once.
        SyncLock TransArrayLock
            If TransArray(Asc("A"), Asc("A")) <> 0 Then Exit Sub

            Dim Col As Integer
            Dim Row As Integer

            ReDim Preserve TransArray(100, 100)

            ' The loops cover codes 48 ('0') to 90 ('Z') only. Lowercase codes are never filled, which
            ' is why references are upper-cased before the lookup.
            For Col = Asc("0") To Asc("Z")
                For Row = Asc("0") To Asc("Z")

                    Select Case True
                        Case Char.IsLetter(Chr(Col)) And Char.IsNumber(Chr(Row))
                            TransArray(Col, Row) = Col - 64
                        Case Char.IsLetter(Chr(Col)) And Char.IsLetter(Chr(Row))
                            TransArray(Col, Row) = (Col - 64) * 26 + (Row - 64)
                    End Select
                Next
            Next
        End SyncLock
    End Sub

    Private Shared Function CellReferenceToIndex(cell As Cell) As Integer
        If cell.CellReference Is Nothing Then
            ' With no reference, the cell's position within its row serves as the column. This
            ' matches the rows CreateSheetData writes, which carry no references.
            Return cell.Parent.ChildElements.ToList.IndexOf(cell)
        Else
            Dim buf As String = cell.CellReference.ToString.ToUpper
            ' Only the first two characters are read. The result is 0-based, so "A1" gives 0 and
            ' "AB7" gives 27, while a pair that was never filled gives -1.
            Return TransArray(Asc(buf(0)), Asc(buf(1))) - 1
        End If
    End Function

    '-----------
    'Collecting Column Info...
    '----------

    <DebuggerStepThrough>
    Public Overrides Async Function GetFields(CT As Threading.CancellationToken) As Task(Of Boolean)

        Dim MyLock As IDisposable = Nothing
        ' The lock is keyed to this object and the current task. A second caller gets False
        ' instead of waiting.
        Dim IsLocked As Boolean = LockManagement.LockObject(Me, MyLock, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))

        If Not IsLocked Then
            DXstatus.Add(C_Message.Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        Try
            ConfigLastChanged = Now.ToUniversalTime

            Using FieldTable = Await ExcelToDataTableFast(EnumImportMode.GetFields, MyRealPath, DXCP(ExcelTab, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), CT)
            End Using

            ' Success is judged by Fields, which the field extraction fills as a side effect.
            If Fields.Count = 0 Then Return False

            Return Await Task.FromResult(True)
        Catch ex As Exception
            Return False
        Finally
            ' Released on every path, including failures.
            MyLock.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="p_mode"></param>
    ''' <param name="filename"></param>
    ''' <param name="TabName"></param>
    ''' <returns></returns>
    <DebuggerStepThrough>
    Public Async Function ExcelToDataTableFast(p_mode As EnumImportMode, filename As String, TabName As String, CT As Threading.CancellationToken) As Task(Of DataTable)

        Dim result As DataTable

        CreateExcelCellReferenceTranslation()

        Dim StartLine = 1

        ' DoubleHeader and SingleHeader both read names from row 1; the DoubleHeader caption row
        ' is handled later.
        Select Case HeaderType
            Case EnumXLHeaderType.SingleHeaderOnSecondLine
                StartLine = 2
            Case EnumXLHeaderType.SingleHeaderOnThirdLine
                StartLine = 3
            Case EnumXLHeaderType.SingleHeaderOnFourthLine
                StartLine = 4
            Case EnumXLHeaderType.SingleHeaderOnFifthLine
                StartLine = 5
            Case EnumXLHeaderType.SingleHeaderOnSixthLine
                StartLine = 6
            Case EnumXLHeaderType.SingleHeaderOnSeventhLine
                StartLine = 7
            Case Else
                StartLine = 1
        End Select

        ' Skipped lines push the header further down: SingleHeaderOnThirdLine with 2 skipped lines
        ' reads the header from row 5.
        StartLine += SkipTheFirstLines

        Try
            'No Tab specified: default to the first Tab of the workbook
            If NZ(TabName, "").Trim = "" Then
                Using tabDocument As SpreadsheetDocument = SpreadsheetDocument.Open(MyRealPath, False)
                    Dim tabWorkbookPart As WorkbookPart = tabDocument.WorkbookPart
                    Dim tabSheets As IEnumerable(Of Sheet) = tabWorkbookPart.Workbook.GetFirstChild(Of Sheets).Elements(Of Sheet)()
                    TabName = tabSheets.First.Name
                End Using
            End If

#Disable Warning BC42358 ' Because this call is not awaited, execution of the current method continues before the call is completed
            ' Other processes may read the file while it is open here, but they cannot write to
            ' it.
            Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
#Enable Warning BC42358 ' Because this call is not awaited, execution of the current method continues before the call is completed

                Using document As SpreadsheetDocument = SpreadsheetDocument.Open(fs, False)

                    Dim workbookPart1 As WorkbookPart = document.WorkbookPart
                    Dim sheets1 As IEnumerable(Of Sheet) = workbookPart1.Workbook.GetFirstChild(Of Sheets).Elements(Of Sheet)()
                    Dim foundSheets = sheets1.Where(Function(sh) sh.Name = TabName)

                    If foundSheets Is Nothing OrElse Not foundSheets.Any Then
                        DXstatus.Add(C_Message.Level.xError, "Cannot find Excel Tab", C_Message.InteractionLevel.TechnicalSilent)
                        Return Nothing
                    End If

                    ' The sheet's Id is the relationship id that locates its worksheet part.
                    Dim relationshipId As String = foundSheets.First.Id.Value
                    Dim worksheetpart As WorksheetPart = CType(document.WorkbookPart.GetPartById(relationshipId), WorksheetPart)

                    '      Step 1	- extract the fields
                    '-------------------------------

                    Await ExcelToDataTableFastFields(p_mode, document, worksheetpart, StartLine, CT)

                    ' Only ImportAll goes on to read data; every other mode ends once the fields
                    ' are extracted.
                    If p_mode <> EnumImportMode.ImportAll Then Return Nothing

                    '	Step 2 Extract the Data
                    '-------------------------------

                    If p_mode = EnumImportMode.ImportAll Then
                        result = Await ExcelToDataTableFastDataAsync(document, worksheetpart, StartLine, CT)
                    Else
                        Return Nothing
                    End If
                    '-------------------------------

                End Using
            End Using

            Return result

        Catch ex As Exception
            ' Errors are logged and Nothing is returned; nothing is rethrown.
            DXstatus.Add(C_Message.Level.xError, $"Unable to process Excel Spreadsheet {filename}", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Load the fields (data header) of the targeted <BLT__Table>
    ''' This is used either to execute an import with the mode ImportAll
    ''' or to produce the target data object fields when mode is GetFields.
    ''' 
    ''' Note: In Excel, the first sheet starts with Column "A", second sheet with "Z"
    ''' 
    ''' Note: Since a Datatable does not describe the fields with actual information but rather
    '''       as "generic Text" by default, we build an internal GetFields list to store the
    '''       actual import information since it may drive the way we validate the data and
    '''       the type of data to pass to a BLT_SQL. Rather, the template of the target Datatable
    '''       is created only when mode is EnumImportMode.ImportAll 
    ''' 
    ''' Note for xslx 
    ''' Note: To avoid misery with Excel coordinates and letter conversion-> advice to use LinqToExcel for fast questions:
    ''' So, using https://www.codeproject.com/Articles/682496/The-fastest-way-to-import-large-Excel-files, we could 
    ''' </summary>
    ''' <param name="p_mode"></param>
    ''' <param name="Doc">Loaded Excel workbook, in memory document.</param>
    ''' <param name="WorkSheetPart">Worksheet object containing all raw data (including data not necessarily described as a Field)</param>
    ''' <param name="HeaderLineRowIndex">ordinal number of the Header line in the Excel worksheet (usually 1)
    ''' If Mode is GetFields, this indicates how many lines we load and parse to find all possible column values.
    ''' If Mode is ImportAll, this corresponds to an actual Header line found in this line index.
    ''' </param>
    ''' <returns>The Row object of the Data row Or nothing if not found</returns>
    <DebuggerStepThrough>
    Public Async Function ExcelToDataTableFastFields(p_mode As EnumImportMode, Doc As SpreadsheetDocument, WorkSheetPart As WorksheetPart,
                                                     HeaderLineRowIndex As Integer, CT As Threading.CancellationToken) As Task(Of DataTable)

        Dim hl_FieldsAllImported As New List(Of BLF_Field)
        hl_FieldsAllImported.Clear()

        Dim SD = LoadDictionary(Doc.WorkbookPart.SharedStringTablePart)
        ' This reader is forward-only and both loops below share it. The type scan therefore
        ' resumes right after the header row, and rows above the header are never type-checked.
        Dim reader = OpenXmlReader.Create(WorkSheetPart)

        Try

            'Finding the line containing the Header...

            Dim HeaderRow1 As Spreadsheet.Row = Nothing
            Dim RowNumber As Integer = 0

            Do While reader.Read
                If reader.ElementType <> GetType(Spreadsheet.Row) Then Continue Do

                'We only care about the text values here, not the numeric cell references (e2)
                Dim theRow = CType(reader.LoadCurrentElement(), Row)

                ' RowIndex is the 1-based Excel row number, not the position in the XML. Fully
                ' empty rows are usually absent from the file, so matching by number keeps the
                ' header on the right row.
                RowNumber = If(theRow.RowIndex IsNot Nothing, CInt(theRow.RowIndex.Value), RowNumber + 1)
                If RowNumber = HeaderLineRowIndex Then
                    HeaderRow1 = theRow
                    Exit Do
                End If

            Loop

            If HeaderRow1 Is Nothing Then
                DXstatus.Add(C_Message.Level.xError, $"Header line cannot be found on row {HeaderLineRowIndex}", C_Message.InteractionLevel.TechnicalSilent)
                Return Nothing
            End If

            'Going through the identified line to get Field name list
            For Each cell As Cell In HeaderRow1
                Dim fn As String = GetCellValue(Doc, cell, SD)

                ' The field list ends at the first blank or all-space header cell, so a named
                ' column to its right is not imported. Header cells are taken in file order, not
                ' by their references.
                If NZ(fn, "") = "" OrElse fn.All(Function(x) x = " ") Then Exit For
                Dim fd As New BLF_Field With {.Include = True, .FieldName = fn, .FieldType = Nothing}

                hl_FieldsAllImported.Add(fd)
            Next

            'Defining the Field Type
            Dim currentRowCount1 As Integer = 0
            Do While reader.Read
                If reader.ElementType <> GetType(Spreadsheet.Row) Then Continue Do

                Dim theRow As Row = CType(reader.LoadCurrentElement(), Row)

                RowNumber = If(theRow.RowIndex IsNot Nothing, CInt(theRow.RowIndex.Value), RowNumber + 1)
                If RowNumber > HeaderLineRowIndex Then
                    currentRowCount1 += 1
                    For i = 0 To theRow.Descendants(Of Cell).Count - 1

                        Dim ccell As Cell = theRow.Descendants(Of Cell)().ElementAt(i)

                        ' Data cells are placed by their reference, so blank cells left out of the
                        ' XML do not shift later values into the wrong field.
                        Dim index As Integer = CellReferenceToIndex(ccell)
                        If index >= hl_FieldsAllImported.Count Then
                            Exit For '*** we exit the reading of current record if no more Fields are expected.
                        End If

                        ' With a double header, the first row below the names holds captions. It
                        ' fills Caption and is kept out of type detection.
                        If currentRowCount1 = 1 AndAlso HeaderType = EnumXLHeaderType.DoubleHeader Then
                            hl_FieldsAllImported(index).Caption = GetCellValue(Doc, ccell, SD)
                            Continue For
                        End If

                        Dim ft As String = GetCellValueType(Doc, ccell)

                        'Finding the type. Since the original declaration is weak (a field is normally declared Text, but can contain anything),
                        Select Case hl_FieldsAllImported(index).FieldType
                            Case "Text"
                                'all good, Nothing more to infer
                                'note: Do not type cast to Text here as the initial fields may have already been identified via their type
                            Case "Number"
                                If ft = "Text" Then hl_FieldsAllImported(index).FieldType = "Text"
                            Case "Date"
                                If ft = "Text" Then hl_FieldsAllImported(index).FieldType = "Text"
                                If ft IsNot Nothing AndAlso ft.StartsWith("Number") Then hl_FieldsAllImported(index).FieldType = "Number"
                            Case "TrueFalse"
                                If ft = "Text" Then hl_FieldsAllImported(index).FieldType = "Text"
                            ' FieldType is still Nothing here, so the first cell with a detectable
                            ' type sets the starting type.
                            Case Else
                                If ft.StartsWith("Number") Then
                                    hl_FieldsAllImported(index).FieldType = "Number"
                                    'get the decimals (after the , in the ftype)

                                    hl_FieldsAllImported(index).Decimals = CByte(ft.Split(","c, StringSplitOptions.None)(1))
                                Else
                                    ' A Nothing type means detection failed. The field stays
                                    ' undecided so a later row can set it.
                                    If ft IsNot Nothing Then hl_FieldsAllImported(index).FieldType = ft
                                End If

                        End Select
                    Next

                End If
            Loop


        Finally
            reader?.Dispose()
        End Try


        'Making sure there are no fields without a type - we force Text
        'This could happen if all rows contained nothing else but empty cells.

        For Each f In hl_FieldsAllImported.Where(Function(x) x.FieldType Is Nothing)
            f.FieldType = "Text"
        Next


        ' Step 3 - Adjust the targeted datatable to represent the new column list
        '-----------------

        If p_mode = EnumImportMode.GetFields Or Generated Then
            'When adding the field list information to the current BLT_..., the target table is also automatically regenerated
            Await GetFields(hl_FieldsAllImported, True, CT)

        Else
            'This serve to provide a preview view in the UI - some UI element may refer to a field not yet detected.

            Dim sl As New List(Of String)

            ' Fields are compared by position up to the longer list, and the case order matters.
            ' An empty list on either side aborts first. Surplus positions are then reported as
            ' missing or extra, excluded fields skip the remaining checks, and names are compared
            ' after FixDXObjectName. Type differences are not reported.
            For i As Integer = 1 To System.Math.Max(hl_FieldsAllImported.Count, Fields.Count)
                Select Case True
                    Case Fields.Count = 0
                        DXstatus.Add(C_Message.Level.xError, "No Fields are specified in the current table", C_Message.InteractionLevel.TechnicalSilent)
                        Return Nothing

                    Case hl_FieldsAllImported.Count = 0
                        DXstatus.Add(C_Message.Level.xError, "No Fields found in the loaded data", C_Message.InteractionLevel.TechnicalSilent)
                        Return Nothing

                    Case hl_FieldsAllImported.Count < i
                        sl.Add($"Missing Field: {Fields(i - 1).FieldName}")
                    Case Fields.Count < i
                        sl.Add($"Extra Field: {MiscUIUtilities.FixDXObjectName(hl_FieldsAllImported(i - 1).FieldName)}")
                    Case Fields(i - 1).Include = False
                        Continue For
                    Case Fields(i - 1).FieldName <> MiscUIUtilities.FixDXObjectName(hl_FieldsAllImported(i - 1).FieldName)
                        sl.Add($"Fieldname is different: {Fields(i - 1).FieldName} -> {MiscUIUtilities.FixDXObjectName(hl_FieldsAllImported(i - 1).FieldName)} ")
                    Case Fields(i - 1).FieldType <> hl_FieldsAllImported(i - 1).FieldType
                        Continue For
                End Select
            Next

            ' At most 15 differences are listed, while the count in the message gives the total.
            If sl.Count <> 0 Then DXstatus.Add(C_Message.Level.xWarning, $"Mismatch on the Excel Field List ({sl.Count} differences):{vbCrLf}{vbCrLf}{String.Join(vbCrLf, sl.Take(15))}", C_Message.InteractionLevel.TechnicalForceInteraction)

        End If

        ' Always returns Nothing. The detected fields reach the rest of the object through
        ' GetFields or the status messages.
        Return Nothing


    End Function


    ''' <summary>
    ''' Load the data of the targeted <BLT__Table>
    ''' </summary>
    ''' <param name="Doc">Excel document in memory</param>
    ''' <param name="worksheetpart">Worksheet containing the tab to process</param>
    ''' <param name="HeaderLineRowIndex">Row where the headers are located - The data records start right after.</param>
    ''' <returns></returns>
    <DebuggerStepThrough>
    Public Async Function ExcelToDataTableFastDataAsync(Doc As SpreadsheetDocument, worksheetpart As WorksheetPart, HeaderLineRowIndex As Integer, CT As Threading.CancellationToken) As Task(Of DataTable)

        Dim result As New DataTable

        If Fields.Count = 0 Then Return Nothing

        Dim nbr As Integer

        ' Holds one entry per field: the output column ordinal, or -1 when the field is excluded.
        ' Include flags True, False, True give 0, -1, 1, so excluded fields take no column in the
        ' result table.
        Dim MappingList As New List(Of Integer)

        'Identifying the position of the Fields in the Excel list (some fields may be left out of the process)
        For Each ff In Fields

            If ff.Include = False Then
                MappingList.Add(-1)
            Else
                MappingList.Add(nbr)
                nbr += 1
            End If
        Next

        ' Counts excluded fields too, because it bounds the worksheet column index, not the output
        ' ordinal.
        Dim TotalFieldNbr As Integer = Fields.Count

        Dim SD = LoadDictionary(Doc.WorkbookPart.SharedStringTablePart)

        Using reader = OpenXmlReader.Create(worksheetpart)

            Dim currentRowCount1 As Integer = 0
            Dim RowNumber As Integer = 0
            ' With a double header, the caption row sits directly under the names and must not be
            ' read as data.
            If HeaderType = EnumXLHeaderType.DoubleHeader Then HeaderLineRowIndex += 1
            result = Await MyScript.MyIntDataConn.GetEmptyDataTable(Me)

            Dim RowFilteredOut As Boolean = False


            If result Is Nothing Then
                DXstatus.Add(C_Message.Level.xError, $"Could not create initial data table - maybe invalid or duplicate fields?", C_Message.InteractionLevel.TechnicalSilent)
                Return Nothing
            End If

            Do While reader.Read

                If reader.ElementType <> GetType(Spreadsheet.Row) Then Continue Do

                Dim theRow As Row = CType(reader.LoadCurrentElement(), Row)

                RowNumber = If(theRow.RowIndex IsNot Nothing, CInt(theRow.RowIndex.Value), RowNumber + 1)
                If RowNumber > HeaderLineRowIndex Then

                    currentRowCount1 += 1
                    ' Progress is reported every 500 rows (500, 1000, ...) rather than on each
                    ' row.
                    If currentRowCount1 Mod 500 = 0 Then Await DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, $"Imported {currentRowCount1}", False)
                    Dim newRow = result.NewRow()

                    RowFilteredOut = False ' set to False for the current row till a filter rejects it
                    For i = 0 To theRow.Descendants(Of Cell).Count - 1

                        Dim hl_Cell As Cell = theRow.Descendants(Of Cell)().ElementAt(i)

                        Dim fi As Integer = CellReferenceToIndex(hl_Cell)

                        If fi >= TotalFieldNbr Then
                            Exit For '*** we exit the reading of current record if no more Fields are expected.
                        End If

                        ' The worksheet column index selects the field, so Fields must be in the
                        ' same order as the worksheet columns.
                        Dim ColumnOrdinal As Integer = MappingList(fi)

                        If ColumnOrdinal = -1 Then Continue For

                        Dim value As String = GetCellValue(Doc, hl_Cell, SD)
                        Dim FT As String = Fields(fi).FieldType

                        Select Case FT
                            Case "Number"
                                If Fields(fi).Decimals = 0 Then
                                    ' Decimals 0 stores a Long; otherwise a Decimal is stored. A
                                    ' blank cell leaves the column at its default.
                                    If NZ(value, "") <> "" Then newRow(ColumnOrdinal) = CLng(Decimal.Parse(value, NumberStyles.Float, CultureInfo.InvariantCulture))
                                Else
                                    If NZ(value, "") <> "" Then newRow(ColumnOrdinal) = Decimal.Parse(value, NumberStyles.Float, CultureInfo.InvariantCulture)
                                End If
                            Case "Date"
                                ' Date cells hold OLE Automation serial numbers: whole days plus a
                                ' fraction of a day, so .25 adds six hours.
                                If NZ(value, "") <> "" Then newRow(ColumnOrdinal) = Date.FromOADate(Double.Parse(value, NumberStyles.Float, CultureInfo.InvariantCulture))
                            Case "TrueFalse"
                                ' Boolean cells store 1 or 0, which CBool turns into True or
                                ' False.
                                If NZ(value, "") <> "" Then newRow(ColumnOrdinal) = CBool(value)
                            Case Else
                                ' Text and any other type keep the raw string, including empty
                                ' strings from blank cells.
                                newRow(ColumnOrdinal) = value
                        End Select

                    Next

                    ' Each included field with a non-empty filter is tested against the value just
                    ' read. The first failing filter rejects the row, and later filters are not
                    ' run.
                    For Each ff In Fields.Where(Function(x) x.Include And NZ(x.Filter, "") > "")
                        If ff.ProcessFilter(NZ(newRow(ff.FieldName), ""), Me) = False Then
                            RowFilteredOut = True
                            Exit For
                        End If
                    Next

                    'Rows rejected by a filter are skipped
                    If RowFilteredOut = False Then
                        ' For generated tables, a row whose first column is blank is dropped.
                        If Generated And NZ(newRow(0), "").Trim = "" Then
                        Else
                            result.Rows.Add(newRow)
                        End If
                    End If

                End If
            Loop

        End Using

        SD = Nothing

        Return result

    End Function

    ''' <summary>
    ''' The key is the item's position in the shared string table, which is what a shared-string
    ''' cell stores as its value. InnerText joins rich-text runs into one plain string.
    ''' </summary>
    Public Function LoadDictionary(SSTP As DocumentFormat.OpenXml.Packaging.SharedStringTablePart) As Dictionary(Of Integer, String)
        Dim result As New Dictionary(Of Integer, String)
        ' A workbook this class writes has no shared string part.
        If SSTP Is Nothing Then Return result
        Dim i As Integer = 0

        Using r As OpenXmlReader = OpenXmlReader.Create(SSTP)
            While r.Read()
                If r.ElementType = GetType(SharedStringItem) Then
                    Dim ssi As SharedStringItem = CType(r.LoadCurrentElement(), SharedStringItem)
                    result.Add(i, ssi.InnerText)
                    i += 1
                End If
            End While

        End Using
        Return result
    End Function


    Public Shared Function GetCellValue(document As SpreadsheetDocument, cell As Cell, SD As Dictionary(Of Integer, String)) As String

        ' Returns "" for a missing cell or a cell with no value.
        If cell Is Nothing OrElse IsNothing(cell.CellValue) Then Return ""

        Dim value As String = cell.CellValue.InnerXml

        ' Shared-string cells store an index into SD. Every other type returns its raw text:
        ' numbers in invariant form, booleans as 1 or 0, and dates as serial numbers.
        If cell.DataType IsNot Nothing AndAlso cell.DataType.Value = CellValues.SharedString Then
            Return SD(Integer.Parse(value))
        Else
            Return value
        End If

    End Function


    Public Shared Function GetCellValueType(document As SpreadsheetDocument, cell As Cell) As String
        Dim result As String
        Try
            result = DetectFieldType(cell, document)
        Catch ex As Exception
            ' Any failure yields Nothing, which leaves the field type undecided for the caller.
            result = Nothing
        End Try
        Return result

    End Function

#Disable Warning IDE0051
    Private Shared Function IsBuiltInScientific(nfId As UInteger) As Boolean
        Return nfId = 11UI
    End Function

    ''' <summary>
    ''' Returns True only for token combinations that mark a date or time, since "m" alone could be
    ''' month or minutes. For example, "dd/mm/yyyy" and "h:mm" give True, while "General" and "0.00"
    ''' give False.
    ''' </summary>
    Private Shared Function LooksLikeDateFormat(fmt As String) As Boolean
        If String.IsNullOrEmpty(fmt) Then Return False

        ' Remove literals in quotes (they can contain letters that aren't tokens)
        Dim s = System.Text.RegularExpressions.Regex.Replace(fmt, """[^""]*""", "")

        ' Also remove any [ ... ] groups for currency/color/locale (they may contain letters)
        s = System.Text.RegularExpressions.Regex.Replace(s, "\[[^\]]+\]", "")

        ' ✅ Strip backslash escapes like "\-" or "\/" so their letters can't look like tokens
        s = s.Replace("\-", "") _
         .Replace("\/", "") _
         .Replace("\:", "") _
         .Replace("\ ", "")

        ' Now it's safe to check tokens
        s = s.ToLowerInvariant()

        Dim hasY As Boolean = s.Contains("y")
        Dim hasD As Boolean = s.Contains("d")
        Dim hasM As Boolean = s.Contains("m")
        Dim hasH As Boolean = s.Contains("h")
        Dim hasS As Boolean = s.Contains("s")
        Dim hasAMPM As Boolean = s.Contains("am/pm") OrElse s.Contains("a/p")

        ' Require sane combos:
        ' - Year + (Month or Day)
        ' - Day + Month
        ' - Time-of-day markers + (Month or Seconds)
        Return (hasY AndAlso (hasM OrElse hasD)) OrElse
               (hasD AndAlso hasM) OrElse
               (hasAMPM) OrElse
               (hasH AndAlso (hasM OrElse hasS))
    End Function


    ''' <summary>
    ''' For example, "0.00E+00" gives True. Quoted text and bracket groups are removed first so
    ''' their letters cannot match.
    ''' </summary>
    Private Shared Function LooksLikeScientificFormat(fmt As String) As Boolean
        If String.IsNullOrEmpty(fmt) Then Return False
        Dim s = fmt.ToUpperInvariant()

        ' Strip quoted literals and [brackets]
        s = System.Text.RegularExpressions.Regex.Replace(s, """[^""]*""", "")
        s = System.Text.RegularExpressions.Regex.Replace(s, "\[[^\]]+\]", "")

        ' Look for E+ / E-
        Return s.Contains("E+") OrElse s.Contains("E-")
    End Function

    ''' <summary>
    ''' Counts digit placeholders after the first dot. "#,##0.00" gives 2 and "0.0%" gives 1.
    ''' "0.00;[Red]-0.00" gives 2 because counting stops at the section separator. "0" gives 0, and
    ''' Nothing gives -1.
    ''' </summary>
    Private Shared Function DecimalPlaceCount(fmt As String) As Integer
        If String.IsNullOrEmpty(fmt) Then Return -1

        ' Strip quoted literals and [brackets]
        Dim s = System.Text.RegularExpressions.Regex.Replace(fmt, """[^""]*""", "")
        s = System.Text.RegularExpressions.Regex.Replace(s, "\[[^\]]+\]", "")

        Dim dotIdx = s.IndexOf("."c)
        If dotIdx < 0 Then Return 0 ' no decimal part -> 0 places

        ' Count digit placeholders (0, #, ?) after the dot; stop at semicolon (sections), space (thousands sep), or underscore (pad width)
        Dim count = 0
        For i = dotIdx + 1 To s.Length - 1
            Select Case s(i)
                Case "0"c, "#"c, "?"c : count += 1
                Case ";"c, " "c, "_"c, "*"c, "%"c : Exit For
                    ' other characters ignored
            End Select
        Next
        Return count
    End Function

    ''' <summary>
    ''' Stored cell values always use the invariant format, so the invariant culture is used
    ''' whatever the machine settings are. A cell with no value returns False.
    ''' </summary>
    Private Shared Function TryGetDouble(cell As Cell, ByRef value As Double) As Boolean
        Dim raw = cell.CellValue?.InnerText
        Return Double.TryParse(raw,
                               NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
                               NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or
                               NumberStyles.AllowThousands Or NumberStyles.AllowExponent,
                               CultureInfo.InvariantCulture,
                               value)
    End Function

    ''' <summary>
    ''' Values within 1e-10 of a whole number count as whole, e.g. 3.00000000001. Above 2^53 a
    ''' Double cannot hold every integer, so such values are rejected.
    ''' </summary>
    Private Shared Function IsEffectivelyInteger(x As Double, Optional eps As Double = 0.0000000001) As Boolean
        Dim r = System.Math.Round(x)
        Return System.Math.Abs(x - r) <= eps AndAlso System.Math.Abs(r) <= 9007199254740992.0 ' 2^53 (double-safe integer range)
    End Function

#Enable Warning IDE0051
    ''' <summary>
    ''' Core function to specify the kind of information a Cell contains.
    ''' If multiple alternatives are mentioned, the most reliable ones are displayed first.
    ''' </summary>
    ''' <param name="cell"></param>
    ''' <param name="doc"></param>
    ''' <returns></returns>
    Public Shared Function DetectFieldType(cell As Cell, doc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument) As String
        ' The checks run in this order: explicit data type, date formats, scientific formats,
        ' non-numeric text, decimals shown by a custom format, zero-decimal formats, exponent in
        ' the raw value, and finally the whole-number test. Results are "Text", "Date",
        ' "TrueFalse", "Number,n", or Nothing on failure. A non-whole value with no style, such as
        ' 3.14, ends as Text.
        Try
            If cell Is Nothing OrElse doc Is Nothing Then Return Nothing

            ' 1) Explicit DataType wins
            If cell.DataType IsNot Nothing Then
                Select Case cell.DataType.Value
                    Case CellValues.Boolean : Return "TrueFalse"
                    Case CellValues.Date : Return "Date"
                    ' Explicit numbers fall through to the format checks below.
                    Case CellValues.Number
                        'resolved below by looking at the cell format

                    Case CellValues.SharedString, CellValues.String, CellValues.InlineString, CellValues.Error
                        'Text are considered the non-progressive default are they
                        '   1. Our progression starts with text
                        '   2. Number
                        '   3. Date
                        '   4. Boolean
                        '   5. Text formula? or is it treated lik text already.
                        Return "Text"
                    Case Else
                        Return "Text"
                End Select
            End If

            ' 2) No (or missing) DataType -> look at cell formatting
            Dim stylesheet2 = doc.WorkbookPart.WorkbookStylesPart?.Stylesheet
            ' 0 is the General format, used when the cell has no style.
            Dim nfId2 As UInteger = 0
            Dim fmt2 As String = Nothing

            If stylesheet2 IsNot Nothing AndAlso cell.StyleIndex IsNot Nothing Then
                Dim si = CInt(cell.StyleIndex.Value)
                Dim xf = stylesheet2.CellFormats?.Elements(Of CellFormat)()
                ' A style index outside the cell format list is ignored, and the cell is treated
                ' as General.
                If xf IsNot Nothing AndAlso si >= 0 AndAlso si < xf.Count Then
                    Dim cfm = xf(si)
                    If cfm.NumberFormatId IsNot Nothing Then nfId2 = cfm.NumberFormatId.Value
                    ' Ids from 164 up are custom formats whose code lives in NumberingFormats.
                    ' Lower ids are built-in and have no code in the file, so fmt2 stays Nothing
                    ' for them and only the id checks apply.
                    If nfId2 >= 164UI Then
                        Dim nf = stylesheet2.NumberingFormats?.Elements(Of NumberingFormat)().FirstOrDefault(Function(x) x.NumberFormatId IsNot Nothing AndAlso x.NumberFormatId.Value = nfId2)
                        fmt2 = nf?.FormatCode?.Value
                    End If
                End If
            End If

            '' Built-ins that are definitely dates: 14–22, 27–36, 45–47, 50–58
            '' nfId2 = 0 when no format is specified in excel Fileformat

            If BuiltInDateIds.Contains(nfId2) OrElse LooksLikeDateFormat(fmt2) Then Return "Date"
            ' Built-ins that are scientific: 11 (0.00E+00)
            If IsBuiltInScientific(nfId2) OrElse LooksLikeScientificFormat(fmt2) Then Return "Text" 'note: we discard numeric fields here to avoid confusions.

            ' 3) Fallback: infer from value & formatting
            Dim dv As Double
            If Not TryGetDouble(cell, dv) Then
                ' Not parseable as number (e.g., shared string or inline string without datatype) -> Text
                Return "Text"
            End If

            ' If a custom/numeric format explicitly shows decimals, honor that
            Dim decimals = If(fmt2 IsNot Nothing, DecimalPlaceCount(fmt2), -1) ' try 0.00, 0.0000, etc.
            ' A custom format that shows decimals decides the count, e.g. "#,##0.000" gives
            ' "Number,3".
            If decimals > 0 Then Return $"Number,{decimals}"

            ' If a numeric-ish built-in/custom format exists but shows 0 decimals -> integer
            If decimals = 0 AndAlso nfId2 <> 0UI Then
                ' Under a format with no decimals, 1234 gives "Number,0" but 12.5 gives Text.
                Return If(IsEffectivelyInteger(dv), $"Number,{0}", "Text")
            End If

            ' General/No style numeric: use XmlValue text + value
            Dim raw = cell.CellValue?.InnerText
            ' TryGetDouble accepts exponents, so a raw value such as "1E-05" would otherwise pass
            ' as a number.
            If Not String.IsNullOrEmpty(raw) AndAlso (raw.Contains("E"c) OrElse raw.Contains("e"c)) Then
                'Just to make sure we cover true scientific format
                Return "Text"
            End If

            Return If(IsEffectivelyInteger(dv), $"Number,{0}", "Text")
        Catch
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Any existing file is deleted, so other tabs it held are lost, and the returned document
    ''' never has a workbook part.
    ''' </summary>
    Private Function OpenOrCreateSpreadsheetDocument(destination As String) As SpreadsheetDocument
        If File.Exists(destination) Then
            File.Delete(destination)
        End If
        Return SpreadsheetDocument.Create(destination, SpreadsheetDocumentType.Workbook)
    End Function

    ''' <summary>
    '''  Create/Update the Excel file
    ''' </summary>
    ''' <param name="Dtable"></param>
    ''' <param name="destination"></param>
    Public Sub CreateExcelFile(Dtable As DataTable, destination As String)
        Try
            If Dtable Is Nothing Then Exit Sub
            Dim Sheetname As String

            'Determine the Excel Worksheet Name (Tab name)
            If NZ(Dtable.TableName, "") = "" Then
                If NZ(ExcelTab, "") > "" Then
                    Sheetname = DXCP(ExcelTab, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
                Else
                    Sheetname = "ExcelTable"
                End If
            Else
                Sheetname = Dtable.TableName
            End If

            Sheetname = ValidateSheetName(Sheetname)

            ' Create the spreadsheet
            Using document As SpreadsheetDocument = OpenOrCreateSpreadsheetDocument(destination)

                Dim workbookPart As WorkbookPart
                Dim sheets As Sheets
                Dim wsPart As WorksheetPart
                Dim stylePart As WorkbookStylesPart
                Dim sheet As Sheet

                If document.WorkbookPart Is Nothing Then
                    ' Create a new workbook if it doesn't exist
                    workbookPart = document.AddWorkbookPart()
                    workbookPart.Workbook = New Workbook()
                    sheets = document.WorkbookPart.Workbook.AppendChild(Of Sheets)(New Sheets())

                    stylePart = workbookPart.AddNewPart(Of WorkbookStylesPart)()
                    ' The StyleIndex values written later refer to this list: 2 for the header, 3
                    ' for dates, 4 for numbers and 0 for plain cells.
                    stylePart.Stylesheet = GetStyleSheet()
                    stylePart.Stylesheet.Save()

                Else
                    workbookPart = document.WorkbookPart
                    sheets = workbookPart.Workbook.Sheets
                End If

                ' Find or create the specified sheet
                sheet = CType(sheets.FirstOrDefault(Function(s) TypeOf s Is Sheet AndAlso CType(s, Sheet).Name = Sheetname), Sheet)

                ' If the sheet exists, delete it
                If sheet IsNot Nothing Then

                    ' Get the part object from the sheet
                    Dim sheetPart As OpenXmlPart = document.WorkbookPart.GetPartById(sheet.Id)
                    ' Delete the part
                    workbookPart.DeletePart(sheetPart)
                    ' Remove the sheet from the Sheets collection
                    sheet.Remove()
                End If

                ' Create a new worksheet (add at the last address of the list)
                wsPart = workbookPart.AddNewPart(Of WorksheetPart)()
                wsPart.Worksheet = New Worksheet()

                'Add Sheet and Table information
                Dim sheetData As SheetData = CreateSheetData(Dtable)

                'Add Column Formatting information
                Dim cols As Columns = AddColumnFormatting(Dtable)

                ' Freeze the header row
                FreezeHeaders(wsPart.Worksheet) 'This should always be done AFTER the header line was created.

                ' Append column and data information
                wsPart.Worksheet.Append(cols)
                ' The worksheet schema requires sheetViews, cols and sheetData in this order, so
                ' FreezeHeaders must run before the two appends.
                wsPart.Worksheet.Append(sheetData)

                ' Find the first free sheet ID in the workbook
                Dim newSheetId As Integer = 1
                ' Sheet ids must be unique in the workbook. The lowest unused id is taken, which
                ' is 1 in a new document.
                Do While sheets.Any(Function(x) CType(x, Sheet).SheetId.Value = CUInt(newSheetId))
                    newSheetId += 1
                Loop

                ' Append a new worksheet and associate it with the workbook.
                sheets.Append(New Sheet() With {
                            .Id = document.WorkbookPart.GetIdOfPart(wsPart),
                            .SheetId = CUInt(newSheetId),
                            .Name = Sheetname})

                ' Save the changes
                wsPart.Worksheet.Save()
                workbookPart.Workbook.Save()

                ' Close the document. Note this is done automatically thanks to the Using statement.

            End Using
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Unable to create Excel Workbook", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
    End Sub

    ''' <summary>
    '''  Create/Update the Excel File V5
    ''' </summary>
    ''' <param name="Dtable"></param>
    ''' <param name="destination"></param>
    Public Sub CreateExcelFileNew(Dtable As DataTable, destination As String)
        Try
            If Dtable Is Nothing Then Exit Sub
            Dim Sheetname As String

            'Determine the Excel Worksheet Name (Tab name)
            If NZ(Dtable.TableName, "") = "" Then
                If NZ(ExcelTab, "") > "" Then
                    Sheetname = DXCP(ExcelTab, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
                Else
                    Sheetname = "ExcelTable"
                End If
            Else
                Sheetname = Dtable.TableName
            End If

            Sheetname = ValidateSheetName(Sheetname)

            ' Create the spreadsheet
            Using document As SpreadsheetDocument = OpenOrCreateSpreadsheetDocument(destination)

                Dim workbookPart As WorkbookPart
                Dim sheets As Sheets
                Dim stylesPart As WorkbookStylesPart
                Dim sheet As Sheet
                Dim wsPart As WorksheetPart

                If document.WorkbookPart Is Nothing Then
                    ' Create a new workbook if it doesn't exist
                    workbookPart = document.AddWorkbookPart()
                    workbookPart.Workbook = New Workbook()
                    sheets = workbookPart.Workbook.AppendChild(Of Sheets)(New Sheets())
                    stylesPart = workbookPart.AddNewPart(Of WorkbookStylesPart)()
                    stylesPart.Stylesheet = GetStyleSheet()
                    stylesPart.Stylesheet.Save()
                Else
                    workbookPart = document.WorkbookPart
                    sheets = workbookPart.Workbook.Sheets
                    ' ✅ Ensure styles exist for existing workbook
                    stylesPart = workbookPart.WorkbookStylesPart
                    If stylesPart Is Nothing Then
                        stylesPart = workbookPart.AddNewPart(Of WorkbookStylesPart)()
                        stylesPart.Stylesheet = GetStyleSheet()
                        stylesPart.Stylesheet.Save()
                    Else
                        Dim ss = stylesPart.Stylesheet
                        ' The writers use StyleIndex values up to 4, so a list with fewer than 5
                        ' cell formats is replaced.
                        If ss Is Nothing OrElse ss.CellFormats Is Nothing OrElse ss.CellFormats.Count.Value < 5 Then
                            ' If styles are missing or too few, rebuild a known-good stylesheet
                            stylesPart.Stylesheet = GetStyleSheet()
                            stylesPart.Stylesheet.Save()
                        End If
                    End If
                End If

                ' Find or create the specified sheet
                sheet = CType(sheets.FirstOrDefault(Function(s) TypeOf s Is Sheet AndAlso CType(s, Sheet).Name = Sheetname), Sheet)

                ' If the sheet exists, delete it
                If sheet IsNot Nothing Then
                    ' Get the part object from the sheet
                    Dim sheetPart As OpenXmlPart = workbookPart.GetPartById(sheet.Id)
                    ' Delete the part
                    workbookPart.DeletePart(sheetPart)
                    ' Remove the sheet from the Sheets collection
                    sheet.Remove()
                End If

                ' Create a new worksheet
                wsPart = workbookPart.AddNewPart(Of WorksheetPart)()
                wsPart.Worksheet = New Worksheet()

                'Add Sheet and Table information
                Dim sheetData As SheetData = CreateSheetData(Dtable)

                'Add Column Formatting information
                Dim cols As Columns = AddColumnFormatting(Dtable)

                ' Freeze the header row
                FreezeHeaders(wsPart.Worksheet) 'This should always be done AFTER the header line was created.

                ' Append column and data information
                wsPart.Worksheet.Append(cols)
                wsPart.Worksheet.Append(sheetData)

                ' Find the first free sheet ID in the workbook to ensure uniqueness
                Dim newSheetId As Integer = 1
                Do While sheets.Any(Function(x) CType(x, Sheet).SheetId.Value = CUInt(newSheetId))
                    newSheetId += 1
                Loop

                sheets.Append(New Sheet() With {
                            .Id = workbookPart.GetIdOfPart(wsPart),
                            .SheetId = CUInt(newSheetId),
                            .Name = Sheetname})

                ' Save the changes
                wsPart.Worksheet.Save()
                workbookPart.Workbook.Save()

                ' Close the document. Note this is done automatically thanks to the Using statement.

            End Using
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Unable to create Excel Workbook", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
    End Sub


    ' Validate and sanitize sheet name
    Private Function ValidateSheetName(sheetName As String) As String
        ' Removes characters that are invalid in file names, plus all whitespace, then cuts the
        ' result to Excel's 31-character tab name limit. For example, "Sales Q1" becomes
        ' "SalesQ1".
        Dim invalidChars As Char() = Path.GetInvalidFileNameChars()
        Dim sanitizedName As String = New String(sheetName.Where(Function(c) Not invalidChars.Contains(c) And Not String.IsNullOrWhiteSpace(c)).ToArray())
        Dim MaxNbrChar = 31

        If sanitizedName.Length > MaxNbrChar Then
            sanitizedName = sanitizedName.Substring(0, MaxNbrChar)
        End If

        Return sanitizedName
    End Function

    ''' <summary>
    ''' Fills the content of the Excel workbook (re-using the same objects) to add content into a newly created sheet.
    ''' </summary>
    ''' <param name="DTable"></param>
    ''' <returns></returns>
    Public Function CreateSheetData(DTable As DataTable) As SheetData

        ' Add worksheet values within SheetData
        Dim sheetData As New SheetData

        Dim Flds As New List(Of Tuple(Of String, String))

        For Each col As DataColumn In DTable.Columns
            Flds.Add(New Tuple(Of String, String)(col.ColumnName, col.Caption))
        Next

        ' Blank rows are written before the header so it lands on the row the import expects.
        ' SingleHeaderOnThirdLine writes 2 blank rows and puts the header on row 3. DoubleHeader
        ' puts names on row 1 and captions on row 2.
        Dim Iterations As Integer
        Select Case HeaderType
            Case EnumXLHeaderType.SingleHeader
                Iterations = 0
            Case EnumXLHeaderType.SingleHeaderOnSecondLine
                Iterations = 1
            Case EnumXLHeaderType.SingleHeaderOnThirdLine
                Iterations = 2
            Case EnumXLHeaderType.SingleHeaderOnFourthLine
                Iterations = 3
            Case EnumXLHeaderType.SingleHeaderOnFifthLine
                Iterations = 4
            Case EnumXLHeaderType.SingleHeaderOnSixthLine
                Iterations = 5
            Case EnumXLHeaderType.SingleHeaderOnSeventhLine
                Iterations = 6
            Case EnumXLHeaderType.DoubleHeader
                Iterations = 0

        End Select


        For iter = 1 To Iterations
            Dim emptyRow As New Row()
            sheetData.AppendChild(emptyRow)
        Next

        ' With DoubleHeader, the captions row follows the names, matching the caption row the
        ' import reads just below them.
        sheetData.AppendChild(AddHeaderLine(Flds, EnumXLHeaderType.SingleHeader))

        If HeaderType = EnumXLHeaderType.DoubleHeader Then
            sheetData.AppendChild(AddHeaderLine(Flds, EnumXLHeaderType.DoubleHeader))
        End If

        ' Add Data Lines
        For Each row As DataRow In DTable.Rows
            ' Rows and cells carry no references, so readers place them by position.
            Dim wsRow As New Row()

            For Each col In Flds
                Dim hl_Value As CellValue
                Dim hl_Type As CellValues
                Dim newCell As New Cell()

                Select Case True
                    Case TypeOf row(col.Item1) Is Integer
                        hl_Value = New CellValue(CInt(row(col.Item1)))
                        hl_Type = CellValues.Number
                        With newCell
                            .StyleIndex = System.Convert.ToUInt32(4) '.000
                            .DataType = hl_Type
                            .CellValue = hl_Value
                        End With
                    Case TypeOf row(col.Item1) Is Double
                        hl_Value = New CellValue(CDbl(row(col.Item1)))
                        hl_Type = CellValues.Number
                        With newCell
                            .StyleIndex = System.Convert.ToUInt32(4) '.000
                            .DataType = hl_Type
                            .CellValue = hl_Value
                        End With
                    Case TypeOf row(col.Item1) Is Decimal
                        hl_Value = New CellValue(CDec(row(col.Item1)))
                        hl_Type = CellValues.Number
                        With newCell
                            .StyleIndex = System.Convert.ToUInt32(4) '.000
                            .DataType = hl_Type
                            .CellValue = hl_Value
                        End With
                    Case TypeOf row(col.Item1) Is Boolean
                        hl_Value = New CellValue(CBool(row(col.Item1)))
                        hl_Type = CellValues.Boolean
                        With newCell
                            .StyleIndex = Convert.ToUInt32(0)
                            .DataType = hl_Type
                            .CellValue = hl_Value
                        End With

                    Case TypeOf row(col.Item1) Is Date
                        hl_Value = New CellValue(CDate(row(col.Item1)))
                        hl_Type = CellValues.Date
                        With newCell
                            .StyleIndex = Convert.ToUInt32(3)
                            .DataType = hl_Type
                            .CellValue = hl_Value
                        End With
                    Case TypeOf row(col.Item1) Is String
                        hl_Value = New CellValue(row(col.Item1).ToString)
                        hl_Type = CellValues.String

                        With newCell
                            .StyleIndex = Convert.ToUInt32(0)
                            .DataType = hl_Type
                            .CellValue = hl_Value
                        End With
                    ' DBNull and other unlisted types land here; DBNull becomes an empty string
                    ' cell.
                    Case Else
                        Dim Temp As String
                        Temp = CleanForXml(row(col.Item1).ToString)
                        hl_Value = New CellValue(Temp)
                        hl_Type = CellValues.String
                        With newCell
                            .StyleIndex = Convert.ToUInt32(0)
                            .DataType = hl_Type
                            .CellValue = hl_Value
                        End With

                End Select

                wsRow.AppendChild(newCell)
            Next

            sheetData.AppendChild(wsRow)
        Next

        Return sheetData

    End Function

    ''' <summary>
    ''' Keeps only characters XML 1.0 allows: tab, line feed, carriage return, 0x20 to 0xD7FF, and
    ''' 0xE000 to 0xFFFD. Surrogate code units fall outside both ranges, so characters above U+FFFF
    ''' are dropped too.
    ''' </summary>
    Private Function CleanForXml(input As String) As String
        If input Is Nothing Then Return String.Empty

        Dim sb As New System.Text.StringBuilder(input.Length)

        For Each ch As Char In input
            Select Case AscW(ch)
                Case &H9, &HA, &HD  ' allowed: Tab, Line Feed, Carriage Return
                Case AscW(" ") To &HD7FF
                Case &HE000 To &HFFFD
                    ' allowed
                Case Else
                    Continue For ' skip invalid char
            End Select
            sb.Append(ch)
        Next

        Return sb.ToString()
    End Function


    ''' <summary>
    ''' The pane's top-left cell is the first cell under the header block. A header on row 3 gives
    ''' "A4", and a double header gives "A3".
    ''' </summary>
    Sub FreezeHeaders(WS As Worksheet)
        Dim headerReference As String
        Select Case HeaderType
            Case EnumXLHeaderType.DoubleHeader 'Header types for now
                headerReference = "A3"
            Case EnumXLHeaderType.SingleHeaderOnSecondLine
                headerReference = "A3"
            Case EnumXLHeaderType.SingleHeaderOnThirdLine
                headerReference = "A4"
            Case EnumXLHeaderType.SingleHeaderOnFourthLine
                headerReference = "A5"
            Case EnumXLHeaderType.SingleHeaderOnFifthLine
                headerReference = "A6"
            Case EnumXLHeaderType.SingleHeaderOnSixthLine
                headerReference = "A7"
            Case EnumXLHeaderType.SingleHeaderOnSeventhLine
                headerReference = "A8"
            Case Else
                headerReference = "A2"
        End Select


        Dim sheetViews As New SheetViews()
        Dim sheetView As New SheetView With {
            .TabSelected = False,
            .WorkbookViewId = Convert.ToUInt32(0)
        }

        Dim pane As New Pane With {
            .VerticalSplit = CDbl(Integer.Parse(headerReference.Substring(1), CultureInfo.InvariantCulture) - 1),
            .TopLeftCell = headerReference,
            .ActivePane = PaneValues.BottomLeft,
            .State = PaneStateValues.Frozen
        }

        sheetView.Append(pane)
        sheetViews.Append(sheetView)
        WS.Append(sheetViews)

    End Sub

    Public Function AddColumnFormatting(DTable As DataTable) As Columns

        ' Add column formatting
        Dim cols As New Columns()
        ' A single column element spans every table column at width 26.
        cols.Append(New Column() With {
                             .Min = System.Convert.ToUInt32(1),
                             .Max = System.Convert.ToUInt32(DTable.Columns.Count),
                             .Width = 26,
                             .CustomWidth = True
                     })

        Return cols

    End Function

    ''' <summary>
    ''' The parameter shadows the HeaderType property. SingleHeader writes column names and
    ''' DoubleHeader writes captions; any other value leaves the cells without a value. StyleIndex 2
    ''' is the bold header format from GetStyleSheet.
    ''' </summary>
    Public Function AddHeaderLine(XLColumns As List(Of Tuple(Of String, String)), HeaderType As EnumXLHeaderType) As Row

        ' Add Header Row
        Dim ExcelHeaderline As New Row()
        For Each column In XLColumns

            Dim cl As New Cell With {.StyleIndex = Convert.ToUInt32(2), .DataType = CellValues.String}

            Select Case HeaderType
                Case EnumXLHeaderType.SingleHeader
                    cl.CellValue = New CellValue(column.Item1)
                Case EnumXLHeaderType.DoubleHeader
                    cl.CellValue = New CellValue(column.Item2)
            End Select

            ExcelHeaderline.AppendChild(cl)

        Next

        Return ExcelHeaderline

    End Function

    ''' <summary>
    ''' Create the style (fonts, colors...)
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetStyleSheet() As Stylesheet

        ' Create stylesheet
        Dim stylesheet As New Stylesheet()

        ' Create fonts
        Dim fonts As New Fonts()
        fonts.Append(New Spreadsheet.Font()) ' plain
        fonts.Append(New Spreadsheet.Font() With {.Bold = New Bold()}) ' bold

        ' Each Count attribute must match the number of children appended.
        fonts.Count = System.Convert.ToUInt32(fonts.ChildElements.Count)

        ' Create fills
        Dim fills As New Fills()
        fills.Append(New Fill() With {.PatternFill = New PatternFill() With {.PatternType = PatternValues.None}})
        ' Excel reserves the first two fills for None and Gray125, so a custom fill starts at
        ' index 2.
        fills.Append(New Fill() With {.PatternFill = New PatternFill() With {.PatternType = PatternValues.Gray125}})
        'No idea on what this is used for - but leaving it.

        fills.Append(New Fill() With {.PatternFill = New PatternFill() With {
                         .PatternType = PatternValues.Solid,
                         .ForegroundColor = New ForegroundColor() With {.Rgb = HexBinaryValue.FromString("FFfFa0a0")},
                         .BackgroundColor = New BackgroundColor() With {.Indexed = 64UI}}})
        fills.Count = System.Convert.ToUInt32(fills.ChildElements.Count)

        ' Create borders
        Dim borders As New Borders()
        borders.Append(New Border() With {
                           .LeftBorder = New LeftBorder(),
                           .RightBorder = New RightBorder(),
                           .TopBorder = New TopBorder(),
                           .BottomBorder = New BottomBorder(),
                           .DiagonalBorder = New DiagonalBorder()
                       })
        borders.Count = System.Convert.ToUInt32(borders.ChildElements.Count)

        ' Cell Styles
        '----------------------
        Dim cellStyleFormats As New CellStyleFormats

        cellStyleFormats.Append(New CellFormat() With {
                                .NumberFormatId = 0,
                                .FontId = 0,
                                .FillId = 0,
                                .BorderId = 0,
                                .FormatId = 0
                                })

        cellStyleFormats.Count = System.Convert.ToUInt32(cellStyleFormats.ChildElements.Count)

        ' Create cell formats
        Dim cellFormats As New CellFormats

        ' Positions in this list are the StyleIndex values used by CreateSheetData and
        ' AddHeaderLine, so inserting or reordering entries shifts them.
        cellFormats.Append(New CellFormat With {
                          .Alignment = New Alignment With {.Horizontal = HorizontalAlignmentValues.Center}})


        cellFormats.Append(New CellFormat With {
                          .NumberFormatId = 0,
                          .FontId = 0,
                          .FillId = 0,
                          .BorderId = 0,
                          .FormatId = 0,
                          .ApplyNumberFormat = False,
                          .Alignment = New Alignment With {.Horizontal = HorizontalAlignmentValues.Center}})


        ' Index 2 is the bold font with fill 2, used for header cells.
        cellFormats.Append(New CellFormat With {
                             .NumberFormatId = 0,
                             .FontId = 1,
                             .FillId = 2,
                             .BorderId = 0,
                             .FormatId = 0,
                             .ApplyNumberFormat = False,
                             .Alignment = New Alignment With {.Horizontal = HorizontalAlignmentValues.Center}
                             })

        ' Index 3 is built-in date format 14, used for Date values.
        cellFormats.Append(New CellFormat With {
                             .NumberFormatId = 14,
                             .FontId = 0,
                             .FillId = 0,
                             .BorderId = 0,
                             .FormatId = 0,
                             .ApplyNumberFormat = True,
                             .Alignment = New Alignment With {.Horizontal = HorizontalAlignmentValues.Center}
                             })

        ' Index 4 is built-in format 4, used for Integer, Double and Decimal values.
        cellFormats.Append(New CellFormat With {
                             .NumberFormatId = 4,
                             .FontId = 0,
                             .FillId = 0,
                             .BorderId = 0,
                             .FormatId = 0,
                             .ApplyNumberFormat = True,
                             .Alignment = New Alignment With {.Horizontal = HorizontalAlignmentValues.Right}
                             })


        cellFormats.Count = System.Convert.ToUInt32(cellFormats.ChildElements.Count)

        ' Add stylesheet elements to stylesheet
        stylesheet.Append(fonts)
        stylesheet.Append(fills)
        stylesheet.Append(borders)
        stylesheet.Append(cellStyleFormats)
        stylesheet.Append(cellFormats)

        Dim cellStyles As New CellStyles
        cellStyles.Append(New CellStyle With {
                          .Name = StringValue.FromString("Normal"),
                          .FormatId = 0,
                          .BuiltinId = 0})
        cellStyles.Count = System.Convert.ToUInt32(cellStyles.ChildElements.Count)

        stylesheet.Append(cellStyles)

        Dim differentialFormats As New DifferentialFormats With {.Count = 0}

        stylesheet.Append(differentialFormats)

        Dim tableStyles As New TableStyles With {
            .Count = 0,
            .DefaultTableStyle = StringValue.FromString("TableStyleMedium9"),
            .DefaultPivotStyle = StringValue.FromString("PivotStyleLight16")}

        stylesheet.Append(tableStyles)


        Return stylesheet

    End Function

    Private Shared Function TranslateForeground(fillColor As System.Drawing.Color) As ForegroundColor
        Dim result As New ForegroundColor
        With result
            .Rgb = New HexBinaryValue With {.Value = System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(fillColor.A, fillColor.R, fillColor.G, fillColor.B)).Replace("#", "")}
        End With
        Return result
    End Function

    Private Sub ValidateExcel(Filepath As String)

        Dim result As String = ""

        Try
            Dim validator As New OpenXmlValidator()
            Dim count As Integer = 0

            For Each [error] As ValidationErrorInfo In
                validator.Validate(SpreadsheetDocument.Open(Filepath, True))
                count += 1

                result += $"Error Count : {count.ToString()}{vbCr}{vbLf}"
                result += $"Description : {[error].Description}{vbCr}{vbLf}"
                result += $"Path: {[error].Path.XPath}{vbCr}{vbLf}"
                result += $"Part: {[error].Part.Uri.ToString()}{vbCr}{vbLf}{vbCr}{vbLf}"
            Next

            validator = Nothing
        Catch ex As Exception
            result &= ex.Message
        End Try

        Debugger.Break()

    End Sub


    'Converts a DataTable to Excel file
    Public Sub DataTableToExcel(ByVal table As DataTable, ByVal filePath As String, Optional ByVal sheetName As String = Nothing)
        ' Writes a new workbook with a single sheet, replacing any file already at filePath.
        ' HeaderType is not used here: the header is always row 1, and the pane is frozen below
        ' it.
        If table Is Nothing Then Throw New ArgumentNullException("table")
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentNullException("filePath")

        ' The sheet name falls back from the argument to the table name, then to "Sheet1".
        If String.IsNullOrWhiteSpace(sheetName) Then sheetName = If(String.IsNullOrWhiteSpace(table.TableName), "Sheet1", table.TableName)
        sheetName = SanitizeSheetName(sheetName)

        Using document = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Create(filePath, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
            Dim workbookpart = document.AddWorkbookPart()
            workbookpart.Workbook = New Spreadsheet.Workbook

            Dim stylespart = workbookpart.AddNewPart(Of DocumentFormat.OpenXml.Packaging.WorkbookStylesPart)()
            stylespart.Stylesheet = CreateStylesheet()
            stylespart.Stylesheet.Save()

            Dim worksheetpart = workbookpart.AddNewPart(Of DocumentFormat.OpenXml.Packaging.WorksheetPart)()
            Dim sheetdata As New Spreadsheet.SheetData
            Dim sheet As New Spreadsheet.Worksheet

            'Freeze Rows (Paning)
            '-----------
            Dim shw As New DocumentFormat.OpenXml.Spreadsheet.SheetViews
            Dim sv As New DocumentFormat.OpenXml.Spreadsheet.SheetView With {.WorkbookViewId = 0UI}
            Dim sp = New DocumentFormat.OpenXml.Spreadsheet.Pane With {
                .VerticalSplit = 1,
                .TopLeftCell = "A2",
                .State = DocumentFormat.OpenXml.Spreadsheet.PaneStateValues.Frozen,
                .ActivePane = DocumentFormat.OpenXml.Spreadsheet.PaneValues.BottomLeft
            }

            sv.Append(sp)
            shw.Append(sv)

            ' sheetViews, cols, sheetData and autoFilter are appended in the order the worksheet
            ' schema requires.
            sheet.Append(shw)

            'Set Columns
            '-----------
            Dim cols = CreateFixedWidthColumns(table, 26)
            sheet.Append(cols)

            ' sheetdata is attached before it is filled; the rows added later go into this same
            ' element.
            sheet.Append(sheetdata)
            worksheetpart.Worksheet = sheet

            Dim allsheets = workbookpart.Workbook.AppendChild(Of DocumentFormat.OpenXml.Spreadsheet.Sheets)(New DocumentFormat.OpenXml.Spreadsheet.Sheets())
            Dim s As New DocumentFormat.OpenXml.Spreadsheet.Sheet
            s.Id = workbookpart.GetIdOfPart(worksheetpart)
            s.SheetId = 1UI
            s.Name = sheetName
            allsheets.Append(s)

            'Add Header line
            'First, add Column Names
            '-----------------------
            Dim headerRow As New DocumentFormat.OpenXml.Spreadsheet.Row

            For Each col As DataColumn In table.Columns
                Dim hl_Cell As New DocumentFormat.OpenXml.Spreadsheet.Cell
                hl_Cell.DataType = DocumentFormat.OpenXml.Spreadsheet.CellValues.String
                hl_Cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(col.ColumnName)
                ' StyleIndex 1 is the header format in CreateStylesheet. GetStyleSheet numbers its
                ' formats differently, so the indexes cannot be swapped between the two writers.
                hl_Cell.StyleIndex = 1UI
                headerRow.Append(hl_Cell)
            Next

            sheetdata.Append(headerRow)

            'Then add data
            '-------------
            For Each timerow As DataRow In table.Rows

                Dim wsRow As New Spreadsheet.Row

                ''While Excel will apply automatic formatting as control key is pressed on import, 
                '  in order to use the format to preserve digits, the leading ' (single quote) needs to be included in the cell value,
                ' but this breaks the real value, for example, the amount read by OpenXML is 'nn' instead of "nn"
                ' Therefore we need to use formatting to resolve the issue

                For Each c As DataColumn In table.Columns
                    Dim Val As Object = timerow(c)
                    Dim oXCell = CreateCellFromValue(Val)
                    wsRow.Append(oXCell)
                Next

                sheetdata.Append(wsRow)

            Next

            ' Add autofilter to header row
            Dim lastColumnLetter As String = GetColumnName(table.Columns.Count)
            ' For example, 28 columns give "A1:AB1".
            Dim rangeRef As String = String.Format("A1:{0}1", lastColumnLetter)
            Dim autoFilter = New DocumentFormat.OpenXml.Spreadsheet.AutoFilter With {.Reference = rangeRef}
            sheet.Append(autoFilter)

            workbookpart.Workbook.Save()
        End Using

    End Sub


    ' Create appropriate cell from value type
    Private Function CreateCellFromValue(ByVal value As Object) As DocumentFormat.OpenXml.Spreadsheet.Cell
        Dim cell As New DocumentFormat.OpenXml.Spreadsheet.Cell

        ' Null and DBNull become an empty string cell, so every row keeps one cell per column.
        If value Is Nothing OrElse value Is DBNull.Value Then
            cell.DataType = DocumentFormat.OpenXml.Spreadsheet.CellValues.String
            cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(String.Empty)
            Return cell
        End If

        Dim t = value.GetType()

        Select Case Type.GetTypeCode(t)

            ' Textual types → leave as String (do NOT convert DateTime to a string)
            Case TypeCode.String, TypeCode.Char
                cell.DataType = DocumentFormat.OpenXml.Spreadsheet.CellValues.String
                cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(CStr(value))

            Case TypeCode.Boolean
                cell.DataType = DocumentFormat.OpenXml.Spreadsheet.CellValues.Boolean
                cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(If(CBool(value), "1", "0"))

            ' --- Date & time → OADate number + date style (index 2)
            Case TypeCode.DateTime
                Dim dt = CDate(value)
                Dim oa As Double = dt.ToOADate() ' serial date (invariant)
                ' A cell with no data type is read as a number, and the date display comes from
                ' the style.
                cell.DataType = Nothing          ' numeric
                cell.StyleIndex = 2UI            ' use cellFormats index #2 (date)
                cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(oa.ToString(Globalization.CultureInfo.InvariantCulture))

            ' Numeric types → invariant string; leave dataType blank for numbers
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16,
             TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64,
             TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                cell.DataType = Nothing
                ' Every numeric type goes through Double, so digits beyond about 15 significant
                ' figures are rounded, e.g. a Decimal or Int64 above 2^53.
                Dim num = Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture)
                cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(num.ToString(Globalization.CultureInfo.InvariantCulture))
            Case Else
                cell.DataType = DocumentFormat.OpenXml.Spreadsheet.CellValues.String
                cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        End Select

        Return cell
    End Function


    ' Create stylesheet for formatting
    Private Function CreateStylesheet() As DocumentFormat.OpenXml.Spreadsheet.Stylesheet
        Dim stylesheet As New DocumentFormat.OpenXml.Spreadsheet.Stylesheet

        Dim fonts As New DocumentFormat.OpenXml.Spreadsheet.Fonts
        fonts.Append(New Spreadsheet.Font())
        fonts.Append(New Spreadsheet.Font(New DocumentFormat.OpenXml.Spreadsheet.Bold()))
        fonts.Count = CUInt(fonts.ChildElements.Count)

        '

        Dim fills As New DocumentFormat.OpenXml.Spreadsheet.Fills
        fills.Append(New Spreadsheet.Fill(New Spreadsheet.PatternFill With {.PatternType = DocumentFormat.OpenXml.Spreadsheet.PatternValues.None}))
        fills.Append(New Spreadsheet.Fill(New Spreadsheet.PatternFill With {.PatternType = DocumentFormat.OpenXml.Spreadsheet.PatternValues.Gray125}))
        fills.Append(New Spreadsheet.Fill(New Spreadsheet.PatternFill With {
                     .PatternType = DocumentFormat.OpenXml.Spreadsheet.PatternValues.Solid,
                     .ForegroundColor = New Spreadsheet.ForegroundColor With {.Rgb = DocumentFormat.OpenXml.HexBinaryValue.FromString("FFFFC0CB")},
                     .BackgroundColor = New Spreadsheet.BackgroundColor With {.Indexed = 64UI}}))

        fills.Count = CUInt(fills.ChildElements.Count)

        '

        Dim borders As New DocumentFormat.OpenXml.Spreadsheet.Borders
        borders.Append(New Spreadsheet.Border(New Spreadsheet.LeftBorder, New Spreadsheet.RightBorder, New Spreadsheet.TopBorder, New Spreadsheet.BottomBorder, New Spreadsheet.DiagonalBorder))
        borders.Count = CUInt(borders.ChildElements.Count)

        '

        Dim cellStyleFormats As New DocumentFormat.OpenXml.Spreadsheet.CellStyleFormats
        cellStyleFormats.Append(New Spreadsheet.CellFormat With {.NumberFormatId = 0UI, .FontId = 0UI, .FillId = 0UI, .BorderId = 0UI})
        cellStyleFormats.Count = CUInt(cellStyleFormats.ChildElements.Count)

        '

        Dim cellFormats As New DocumentFormat.OpenXml.Spreadsheet.CellFormats
        ' Index 0 is plain, 1 is the header and 2 is the date format. CreateCellFromValue and the
        ' header row depend on these positions.
        cellFormats.Append(New Spreadsheet.CellFormat With {.NumberFormatId = 0UI, .FontId = 0UI, .FillId = 0UI, .BorderId = 0UI})
        cellFormats.Append(New Spreadsheet.CellFormat With {.NumberFormatId = 0UI, .FontId = 1UI, .FillId = 2UI, .BorderId = 0UI, .ApplyFont = True, .ApplyFill = True, .Alignment = New DocumentFormat.OpenXml.Spreadsheet.Alignment With {.Horizontal = DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues.Center}})
        cellFormats.Append(New Spreadsheet.CellFormat With {.NumberFormatId = 14UI, .FontId = 0UI, .FillId = 0UI, .BorderId = 0UI, .ApplyNumberFormat = True})

        cellFormats.Count = CUInt(cellFormats.ChildElements.Count)

        '

        stylesheet.Append(fonts)
        stylesheet.Append(fills)
        stylesheet.Append(borders)
        stylesheet.Append(cellStyleFormats)
        stylesheet.Append(cellFormats)

        Dim cellStyles As New DocumentFormat.OpenXml.Spreadsheet.CellStyles
        cellStyles.Append(New DocumentFormat.OpenXml.Spreadsheet.CellStyle With {.Name = "Normal", .FormatId = 0UI, .BuiltinId = 0UI})
        cellStyles.Count = CUInt(cellStyles.ChildElements.Count)
        stylesheet.Append(cellStyles)

        stylesheet.Append(New DocumentFormat.OpenXml.Spreadsheet.DifferentialFormats With {.Count = 0UI})
        stylesheet.Append(New DocumentFormat.OpenXml.Spreadsheet.TableStyles With {.Count = 0UI, .DefaultTableStyle = "TableStyleMedium9", .DefaultPivotStyle = "PivotStyleLight16"})

        Return stylesheet
    End Function

    ' Sanitize sheet name
    Private Function SanitizeSheetName(name As String) As String
        ' The removed characters are those Excel forbids in tab names, and a name left empty
        ' becomes "Sheet1".
        If String.IsNullOrEmpty(name) Then Return "Sheet1"

        Dim invalidChars() As Char = {":"c, "\"c, "/"c, "?"c, "*"c, "["c, "]"c}
        Dim sanitized = New String(name.Where(Function(c) Not invalidChars.Contains(c)).ToArray())
        If sanitized.Length = 0 Then sanitized = "Sheet1"
        If sanitized.Length > 31 Then sanitized = sanitized.Substring(0, 31)

        Return sanitized
    End Function

    ' Get column name from index (1-based)
    Private Function GetColumnName(ByVal index As Integer) As String
        ' Uses bijective base 26: 1 gives "A", 26 gives "Z", 27 gives "AA", 28 gives "AB" and 703
        ' gives "AAA".
        If index <= 0 Then Throw New ArgumentOutOfRangeException("index")

        Dim name = String.Empty

        Dim dividend As Integer = index
        Do While dividend > 0
            ' Subtracting 1 first makes Z the last digit rather than a carry, since there is no
            ' zero letter.
            Dim modulo = (dividend - 1) Mod 26
            name = Convert.ToChar(65 + modulo) & name
            dividend = (dividend - 1) \ 26
        Loop

        Return name
    End Function

    ' Create fixed-width columns
    Private Function CreateFixedWidthColumns(ByVal table As DataTable, ByVal width As Double) As DocumentFormat.OpenXml.Spreadsheet.Columns
        Dim cols As New DocumentFormat.OpenXml.Spreadsheet.Columns()
        Dim colCount = table.Columns.Count
        For i = 1 To colCount
            ' Adds one column element per table column, each with its own width.
            cols.Append(New DocumentFormat.OpenXml.Spreadsheet.Column With {.Min = CUInt(i), .Max = CUInt(i), .Width = width, .CustomWidth = True})
        Next
        Return cols
    End Function

End Class
