' Reads and writes delimited text files as a table step, and guesses a new source file's layout
' from its extension or first lines. AddNewWizard sets FileName, then DeriveFileType sets
' Delimiter and HeaderType, then GetFields reads field names, and then the first import runs.
' HeaderType and Delimiter steer every later step: GetFieldsFromHeader reads names from the
' leading lines, Import skips those lines before reading data, and Export writes them back before
' the rows. FileName is kept relative and resolved through BLC_Folder.FinalFilePath each time a
' file is opened.
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO


Partial Public Class BLT_Text
    Inherits _BLT_Table_BaseClass

    ''' <summary>
    ''' Becomes TypeName in the constructor, so a new step is named "New Text File".
    ''' </summary>
    Public Const ConstTypeName As String = "Text File"
    Public Const ConstObjectType As String = "DXTText"
    Private _Typename As String
    Private _Version As String
    Private _image As Image

    ''' <summary>
    ''' Sets the leading lines: None has none, SingleHeader has one line of names,
    ''' SuccessFactors_Template has names then captions, and SAP_SE16_extract has two lines with the
    ''' names on the second.
    ''' </summary>
    Public Enum EnumHeaderType
        None
        SingleHeader
        SuccessFactors_Template
        SAP_SE16_extract
    End Enum

    ''' <summary>
    ''' Each delimiter's value is its character code (Chr(Delimiter)).
    ''' </summary>
    Public Enum EnumDelimiters
        Dynamic = 0
        FixedWidth = 1
        Tab = 9
        Comma = 44
        Pipe = 124
    End Enum

#Region "Properties and Methods shared less frequently between Workers"
    <System.ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' Please avoid changing the Typename for existing Classes, as the DXP depends on the Typename.
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property
    <System.ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property
    <System.ComponentModel.Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property
#Region "Serialization"
    ''' <summary>
    ''' For Json, FileName is stored relative to a saved text connection and is rebuilt here; for
    ''' XML the base class does the follow-up; for any other type nothing happens.
    ''' </summary>
    Public Overrides Sub SerializationFollowUp(ByVal Scenario As BL_Project.EnumScenario, ByVal SerializationType As BL_Project.SerializationType)
        Select Case SerializationType
            Case BL_Project.SerializationType.Json
                Dim c As _BLC_Connection_BaseClass = CType(FindMyDXobjectIfexists(_GenericConnectionJsonKey), _BLC_Connection_BaseClass)
                Select Case True
                    Case TypeOf c Is BLC_Text
                        ' Example: a DirectoryPath of "Data" and a FileName of "out.txt" give
                        ' "Data\out.txt"; a connection of another type leaves FileName unchanged.
                        FileName = CType(c, BLC_Text).DirectoryPath & "\" & FileName
                End Select
                ' The key is cleared whether or not a text connection was found.
                _GenericConnectionJsonKey = Nothing
            Case BL_Project.SerializationType.XML
                MyBase.SerializationFollowUp(Scenario, SerializationType)
            Case Else
        End Select
    End Sub

#End Region
#End Region

#Region "Properties not shared between workers"


    ''' <summary>
    ''' Stored as a path relative to the script folder; Export, Import and GetFinalPathForUser all
    ''' resolve it through BLC_Folder.FinalFilePath.
    ''' </summary>
    <ComponentModel.DisplayName("File Name (Do not use the full Directory)")>
    <ComponentModel.Category("Text File")>
    <ComponentModel.Editor(GetType(V_UIFileDialog), GetType(Drawing.Design.UITypeEditor))>
    <ComponentModel.Description("Use a unique file name here. DX will automatically add the script directory in front of it. You may use a full path here, but it is not recommended.")>
    Public Property FileName As String
    <ComponentModel.DisplayName("Type Of Header")>
    <ComponentModel.Category("Text File")>
    <ComponentModel.Description("If the first row has the Header line, choose SingleHeader. SuccessFactors Templates use the SuccessFactors Template")>
    Public Property HeaderType As EnumHeaderType
    <ComponentModel.DisplayName("Delimiter")>
    <ComponentModel.Category("Text File")>
    <ComponentModel.Description("The delimiter that separates the fields On the same record (Sometimes called 'Separator')")>
    Public Property Delimiter As EnumDelimiters
    <ComponentModel.DisplayName("Template File Name")>
    <ComponentModel.Category("Text File")>
    <ComponentModel.Editor(GetType(System.Windows.Forms.Design.FileNameEditor), GetType(Drawing.Design.UITypeEditor))>
    <ComponentModel.Description("Path to the Template File. For Target Text Files, DX will use this Template file to determine the fields and the file type automatically.")>
    Public Property TemplateName As String
    ''' <summary>
    ''' Only for display; it is not serialized and is recomputed from FileName on each read.
    ''' </summary>
    <ComponentModel.DisplayName("Generated Final Path")>
    <ComponentModel.Category("Text File")>
    <System.Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            Return BLC_Folder.FinalFilePath(FileName)
        End Get
    End Property

#Region "Special Properties for Target Tables"
    ''' <summary>
    ''' Nothing or a value of zero or less writes a single file; see Export for how JoinName fields
    ''' can push a file past this count.
    ''' </summary>
    <ComponentModel.DisplayName("Split Export File after")>
    <ComponentModel.Category("Text File")>
    <ComponentModel.Description(("Splits the export file into separate files after this many number of records. Related Records can be kept together in the same file, by using appropriate primary keys (for sorting) and JoinNames (for the unbreakable values) in the Target Table field definition. For example, keeping all the records for the same employee in the same file, could be achieved by setting the personnel number and a sequence number as the key and adding a JoinName to the personnel number field of the target table. "))>
    Public Property SplitAtRows As Integer?
#End Region

#End Region

#Region "Enum Definitions"
#End Region

    ''' <summary>
    ''' Fields come from the file itself only when it has a header and no template is set;
    ''' HeaderType None, or any template, gives FromTemplate.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    <ComponentModel.Browsable(False)>
    Overrides ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType
        Get
            If HeaderType <> EnumHeaderType.None And DXC.NZ(TemplateName, "").Trim = "" Then
                Return EnumFieldCatalogDerivationType.FromConnection
            Else
                Return EnumFieldCatalogDerivationType.FromTemplate
            End If
        End Get
    End Property
    ''' <summary>
    ''' A non-blank TemplateName drives target fields; without one they are entered by hand.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    <ComponentModel.Browsable(False)>
    Overrides ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType
        Get
            Dim a = DXC.NZ(TemplateName, "").Trim
            If a <> "" Then Return EnumFieldCatalogDerivationType.FromTemplate
            Return EnumFieldCatalogDerivationType.Manual
        End Get
    End Property

#Region "Public Functions"
    ''' <summary>
    ''' No separate connection object exists for this step; GenericConnection below also returns
    ''' Nothing and ignores any value set.
    ''' </summary>
    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        Return Nothing
    End Function
    <Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <ComponentModel.Browsable(False)>
    Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get

            Return Nothing
        End Get
        Set(value As _BLC_Connection_BaseClass)
            Return

        End Set
    End Property
    <DebuggerStepThrough()>
    Public Overrides Async Function AddNewWizard(ByVal CT As Threading.CancellationToken) As Task(Of Boolean)
        If IsTarget Then
            Dim a As String = ""
            a = V_File_Utility.LocateDirectory("Locate the directory the Text File should be exported to", Nothing)

            If a = "" Then Return False
            Dim b As String = InputBox("Name of the Text File", DefaultResponse:="SmartData Text Export.txt")
            If b = "" Then Return False
            ' Folder and name are joined and then stored relative, matching how FileName is
            ' resolved later.
            FileName = BLC_Folder.GetRelativeFilePath(Path.Combine(a, b))
            Return True
        End If
        Dim sourceFile As String = V_File_Utility.OpenFileName("Find Text File to Import", "Text Files|*.csv;*.tab;*.dat;*.txt;*.sftemplate|All Files|*.*;", "")
        If DXC.NZ(sourceFile, "") = "" Then Return False
        FileName = BLC_Folder.GetRelativeFilePath(sourceFile)
        ' The step is renamed after the file's base name before the type is guessed, so a failed
        ' guess still leaves the new name.
        Await Rename(MiscUIUtilities.FixDXObjectName(Path.GetFileNameWithoutExtension(FileName)))
        If Not DeriveFileType(sourceFile) Then Return False
        ' When GetFields fails the wizard still returns True and skips the first import.
        If Await GetFields(CT) Then
            Return Await AsyncImportExportWithLock(EnumImportMode.ImportAll, CT)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sets Delimiter and HeaderType for DeriveFileName and returns whether the guess can be used.
    ''' Known extensions decide at once; other files are sniffed from their first three lines, and
    ''' any exception gives False.
    ''' </summary>
    Private Function DeriveFileType(ByVal DeriveFileName As String) As Boolean

        Try

            HeaderType = EnumHeaderType.None
            Delimiter = EnumDelimiters.Dynamic
            ' Extension match ignores case and the leading dot, e.g. ".Csv" becomes "CSV".
            Select Case Path.GetExtension(DeriveFileName).Trim(".").ToUpper

                Case "SFTEMPLATE"

                    HeaderType = EnumHeaderType.SuccessFactors_Template
                    Delimiter = EnumDelimiters.Comma
                    Return True
                Case "CSV"


                    HeaderType = EnumHeaderType.SingleHeader
                    Delimiter = EnumDelimiters.Comma
                    Return True

                Case "TAB"
                    HeaderType = EnumHeaderType.SingleHeader
                    Delimiter = EnumDelimiters.Tab
                    Return True
                Case Else

            End Select
            ' Delimiters are counted over the first three lines joined; the one with the highest
            ' count wins.
            Dim lines As IEnumerable(Of String) = File.ReadLines(DeriveFileName).Take(3)
            If lines.Count < 1 Then
                Return False
            End If
            Dim delimitersFound As New Dictionary(Of String, Integer)
            delimitersFound.Add(",", String.Join("", lines).Count(Function(x) x = ","))
            delimitersFound.Add(vbTab, String.Join("", lines).Count(Function(x) x = vbTab))
            delimitersFound.Add("|", String.Join("", lines).Count(Function(x) x = "|"))
            ' Ties go to comma first, then tab. Example: 5 commas and 5 tabs give Comma; 0 commas,
            ' 2 tabs and 6 pipes give Pipe. With all three counts at zero there is no delimiter
            ' and the result is False.
            Dim maxdelimeterCount As Integer = delimitersFound.Max(Function(x) x.Value)
            If maxdelimeterCount > 0 Then
                Select Case True
                    Case maxdelimeterCount = delimitersFound(",")
                        Delimiter = EnumDelimiters.Comma
                    Case maxdelimeterCount = delimitersFound(vbTab)
                        Delimiter = EnumDelimiters.Tab
                    Case delimitersFound("|") > 0
                        Delimiter = EnumDelimiters.Pipe
                    Case Else
                        Return False
                End Select
            Else
                Return False
            End If

            ' Digit and letter counts per line, each divided by three and floored. Example:
            ' "Name,City,Country" has 15 letters and 0 digits, giving 5 and 0.
            Dim avgSpacePerLine = Math.Floor(lines(0).Where(Function(x) Char.IsDigit(x)).Count / 3)
            Dim avgSpacePerLine1 = Math.Floor(lines(1).Where(Function(x) Char.IsDigit(x)).Count / 3)
            Dim avgSpacePerLine2 = Math.Floor(lines(2).Where(Function(x) Char.IsDigit(x)).Count / 3)
            Dim avgCharPerLine = Math.Floor(lines(0).Where(Function(x) Char.IsLetter(x)).Count / 3)
            Dim avgCharPerLine1 = Math.Floor(lines(1).Where(Function(x) Char.IsLetter(x)).Count / 3)
            Dim avgCharPerLine2 = Math.Floor(lines(2).Where(Function(x) Char.IsLetter(x)).Count / 3)

            ' Cases are tried in order. A letter-heavy first line with no digits, followed by two
            ' lines holding digits, is SingleHeader. Two letter-heavy, digit-free lines followed
            ' by a line with digits is SuccessFactors_Template. A first line with as many digits
            ' as letters has no header.
            Select Case True
                Case avgCharPerLine > 2 And avgSpacePerLine = 0 And avgSpacePerLine1 > 0 And avgSpacePerLine2 > 0
                    HeaderType = EnumHeaderType.SingleHeader
                Case avgCharPerLine > 2 And avgCharPerLine1 > 2 And avgSpacePerLine = 0 And avgSpacePerLine1 = 0 And avgSpacePerLine2 > 0
                    HeaderType = EnumHeaderType.SuccessFactors_Template
                Case avgCharPerLine > 2 And avgSpacePerLine1 > 2
                    HeaderType = EnumHeaderType.SingleHeader
                Case avgCharPerLine > 2 And avgCharPerLine1 > 2 And avgSpacePerLine2 > avgSpacePerLine1
                    HeaderType = EnumHeaderType.SuccessFactors_Template
                Case avgSpacePerLine >= avgCharPerLine
                    HeaderType = EnumHeaderType.None
                Case Else
                    HeaderType = EnumHeaderType.SingleHeader
                    ' Here HeaderType is set but the guess is still reported as unusable.
                    Return False
            End Select
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Defaults give a comma file named "TextFile.txt" with HeaderType at None, the enum's first
    ''' value.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        _Typename = ConstTypeName

        _Version = "2017_01_19"
        _image = My.Resources.SDResources.Text

        FileName = "TextFile.txt"
        Delimiter = EnumDelimiters.Comma
        ObjectName = "New " & TypeName

    End Sub

    <DebuggerStepThrough()>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)

        If Not Await MyBase.Check(p_DeepCheck) Then Return False

        If DXC.NZ(FileName, "") = "" Then
            DXstatus.Add(C_Message.Level.xError, "Filename is Missing", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        Return True

    End Function
#End Region

#Region "CRUD"


    <DebuggerStepThrough()>
    Public Overrides Async Function Export(ByVal p_mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of Boolean)

        Dim WriteDT = Await GetData(p_mode)
        Dim linePointer As Integer = 0
        Dim filePointer = 1
        Using WriteDT
            Do
                Dim FinalFileName As String
                ' The first file uses the resolved FileName. Later files pass the extension, and
                ' "_" plus the file number plus the extension, to BLC_Folder.ReplaceSuffix, e.g.
                ' ".txt" and "_2.txt".
                If filePointer <= 1 Then
                    FinalFileName = BLC_Folder.FinalFilePath(FileName)
                Else
                    FinalFileName = BLC_Folder.ReplaceSuffix(
                                    BLC_Folder.FinalFilePath(FileName),
                                    $"{System.IO.Path.GetExtension(DXCP(FileName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))}",
                                    $"_{filePointer}{System.IO.Path.GetExtension(DXCP(FileName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))}",
                                    StringComparison.OrdinalIgnoreCase)
                End If
                Try
                    ' Overwrites any existing file and writes UTF-8 without a byte order mark.
                    Using sw As StreamWriter = New StreamWriter(FinalFileName, False, New UTF8Encoding(False))
                        ' Header lines are repeated at the top of every split file: column names
                        ' first, then, for SuccessFactors_Template, column captions.
                        If HeaderType = EnumHeaderType.SingleHeader _
                            Or HeaderType = EnumHeaderType.SuccessFactors_Template Then
                            Dim arrHeaders As New List(Of String)
                            For Each dc As DataColumn In WriteDT.Columns
                                arrHeaders.Add(FormatExportField(dc.ColumnName))
                            Next
                            sw.WriteLine(String.Join(Chr(Delimiter), arrHeaders.ToArray))

                            arrHeaders.Clear()
                            If HeaderType = EnumHeaderType.SuccessFactors_Template Then
                                For Each dc As DataColumn In WriteDT.Columns
                                    arrHeaders.Add(FormatExportField(dc.Caption))
                                Next
                                sw.WriteLine(String.Join(Chr(Delimiter), arrHeaders.ToArray))
                            End If
                        End If
                        Dim arrFields() As String
                        Dim MyCount = 0
                        Dim keyvalue As String = ""
                        Dim previouskeyvalue As String = ""
                        ' Rows already written to earlier files are skipped.
                        For Each myRow As DataRow In WriteDT.AsEnumerable.Skip(linePointer)

                            ' Example with SplitAtRows = 3: rows 0 and 1 are written directly, and
                            ' row 2 records its join key. From row 3 on, a new file starts when
                            ' the key is empty or differs from the previous row's key. So rows
                            ' sharing a key stay in one file even past the limit, and with no
                            ' JoinName fields the split falls exactly every 3 rows.
                            If SplitAtRows IsNot Nothing AndAlso SplitAtRows > 0 Then
                                If MyCount >= SplitAtRows - 1 Then
                                    ' The key joins the values of included, non-virtual fields
                                    ' that have a JoinName.
                                    keyvalue = String.Join("", Fields.Where(Function(x) x.Include = True And x.IsVirtual = False And x.JoinName > "").Select(Function(o) myRow.Item(o.FieldName)).ToArray)
                                    If MyCount >= SplitAtRows Then
                                        If DXC.NZ(keyvalue, "") = "" Or previouskeyvalue <> keyvalue Then
                                            filePointer += 1
                                            Exit For
                                        End If
                                    End If
                                    previouskeyvalue = keyvalue
                                End If
                            End If
                            arrFields = myRow.ItemArray.Select(Function(o) FormatExportField(o)).ToArray
                            sw.WriteLine(String.Join(Chr(Delimiter), arrFields))
                            MyCount += 1
                        Next
                        ' Advances by the rows written here; the row that triggered the split is
                        ' not counted, so it starts the next file.
                        linePointer += MyCount
                        sw.Flush()
                    End Using
                Catch ex As Exception
                    Throw
                Finally
                    ' Each file is added to the clean-up list even when writing throws.
                    DXstatus.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.LocalGeneratedFile, ObjectName, FinalFileName)
                End Try
            Loop Until linePointer >= WriteDT.Rows.Count

        End Using
        Return Await Task.FromResult(True)
    End Function


    ''' <summary>
    ''' Dates, and decimals outside comma files, are matched before the delimiter rules, so they
    ''' are never quoted or cleaned. "d" gives the current culture's short date. For comma files,
    ''' quotes are doubled, and the value is wrapped in quotes when it holds a comma or a line
    ''' break. For other delimiters, the delimiter becomes a space and line breaks become
    ''' "&lt;br&gt;".
    ''' </summary>
    Private Function FormatExportField(ByVal o As Object) As String


        Select Case True
            Case TypeOf o Is DateTime
                Return CDate(o).ToString("d")
            Case TypeOf o Is Decimal AndAlso Delimiter <> EnumDelimiters.Comma
                Return CDec(o).ToString("G")
            Case Delimiter = EnumDelimiters.Comma
                Dim myStr = o.ToString.Replace("""", """""")
                ' Example: He said "hi", ok becomes "He said ""hi"", ok", with the outer quotes
                ' added because of the comma.
                If myStr.Contains(",") Or myStr.Contains(vbLf) Or myStr.Contains(vbCrLf) Then
                    myStr = """" & myStr & """"
                End If
                Return myStr
            Case Else
                ' Example for a pipe file: a value "a|b" followed by a line feed and then "c" is
                ' written as "a b<br>c".
                Return o.ToString.Replace(Chr(Delimiter), " ").Replace(vbNewLine, "<br>").Replace(vbLf, "<br>")
        End Select
    End Function
    <DebuggerStepThrough()>
    Public Overrides Async Function GetFields(ByVal CT As Threading.CancellationToken) As Task(Of Boolean)
        Dim lockHandle As IDisposable = Nothing
        ' The lock is keyed to the current task id, or Guid.Empty when there is none; if it can't
        ' be taken, nothing is read and False is returned.
        Dim isLocked As Boolean = LockManagement.LockObject(Me, lockHandle, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
        If Not isLocked Then
            DXstatus.Add(C_Message.Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If
        Try
            ' The change time is set before reading, so it moves even when reading fails.
            ConfigLastChanged = Now.ToUniversalTime
            Return Await GetFieldsFromHeader(CT)
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Unable to get fields for Text Table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            ' Runs only once the lock was taken, since a failed lock returns before the Try.
            lockHandle.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds the field list from the template when one resolves, otherwise from the data file's
    ''' own header lines. Each name becomes a Text field; captions come from the second line for
    ''' SuccessFactors_Template and otherwise default to the name.
    ''' </summary>
    <DebuggerStepThrough()>
    Private Async Function GetFieldsFromHeader(ByVal CT As Threading.CancellationToken) As Task(Of Boolean)
        Dim fieldIndex As Integer = 0
        Dim arrDescriptions() As String = Nothing
        Dim dupFldCount As Integer = 2
        Dim headerFile As String
        ' A template always wins over the data file. Without one, HeaderType None has no names to
        ' read, so it is rejected.
        If DXC.NZ(BLC_Folder.FinalFilePath(TemplateName), "") <> "" Then
            headerFile = BLC_Folder.FinalFilePath(TemplateName)
        Else
            If HeaderType = EnumHeaderType.None Then
                DXstatus.Add(C_Message.Level.xError, "Please use a Comma Delimited Template File or enter the field names manually", "Nothing", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If
            headerFile = BLC_Folder.FinalFilePath(FileName)
        End If
        ' Opened with FileShare.ReadWrite so a file still open for writing elsewhere can be read.
        Using sr = New FileIO.TextFieldParser(New StreamReader(New FileStream(headerFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
            Dim headerFields As New List(Of BLF_Field)
            sr.TextFieldType = FileIO.FieldType.Delimited
            sr.HasFieldsEnclosedInQuotes = True
            ' Headers are always parsed as delimited, even when Delimiter is FixedWidth.
            sr.SetDelimiters(Chr(Delimiter))
            sr.TrimWhiteSpace = False
            headerFields.Clear()
#Region "Headers"
            Dim arrMap() As String
            Select Case Me.HeaderType
                Case EnumHeaderType.SingleHeader
                    arrMap = sr.ReadFields
                Case EnumHeaderType.SuccessFactors_Template
                    arrMap = sr.ReadFields
                    If sr.EndOfData = True Then
                        DXstatus.Add(C_Message.Level.xError, "Missing Second Header Line", C_Message.InteractionLevel.TechnicalSilent)
                        Return False
                    End If
                    arrDescriptions = sr.ReadFields
                ' The first line is skipped and the second holds the names; Import skips both
                ' before the data.
                Case EnumHeaderType.SAP_SE16_extract
                    For i As Integer = 1 To 1
                        sr.ReadFields()
                    Next
                    arrMap = sr.ReadFields ' Name of the Fields
                Case EnumHeaderType.None
                    arrMap = sr.ReadFields
                Case Else
                    Return False
            End Select

#End Region

            ' Duplicate names get a number, and the counter is shared across all names. Example:
            ' ID, ID, ID, Name, Name become ID, ID2, ID3, Name, Name4.
            For Each fld As String In arrMap
                Dim trimmedFld = Trim(fld)
                Do Until Not headerFields.Exists(Function(x) x.FieldName = trimmedFld)
                    trimmedFld = Trim(fld) & dupFldCount
                    dupFldCount += 1
                    DXstatus.Add(C_Message.Level.xInformation, "Duplicate Field Found and appended with a sequence number " & fld, C_Message.InteractionLevel.TechnicalSilent)
                Loop
                ' An empty name or one longer than 50 characters stops the whole read with False,
                ' and no fields are passed on.
                If trimmedFld Is Nothing OrElse trimmedFld = "" OrElse trimmedFld.Length > 50 Then
                    Return False
                End If


                ' Captions pair with names by position; names past the end of the caption line use
                ' the name as caption.
                If Not arrDescriptions Is Nothing AndAlso fieldIndex < arrDescriptions.Length Then

                    headerFields.Add(New BLF_Field With {.FieldName = trimmedFld, .FieldType = "Text", .FieldLength = 0, .Caption = Trim(DXC.NZ(arrDescriptions(fieldIndex), "")), .Include = True})
                Else
                    headerFields.Add(New BLF_Field With {.FieldName = trimmedFld, .FieldType = "Text", .FieldLength = 0, .Caption = trimmedFld, .Include = True})
                End If
                fieldIndex += 1
            Next
            ' The new list is passed to the GetFields overload with False; its result is not
            ' checked, so this path returns True.
            Await GetFields(headerFields, False, CT)
            Return True
        End Using

    End Function

    ''' <summary>
    ''' Returns a table of the file's rows, or Nothing when the file name is missing, the mode is
    ''' invalid, fields can't be read, the file has no data or any exception occurs. Preview stops
    ''' at DX.ScriptWorker.PreviewRecords rows.
    ''' </summary>
    <DebuggerStepThrough()>
    Public Overrides Async Function Import(ByVal p_Mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of DataTable)

        Dim myRowCount As Integer = 0
        Try
            If DXC.NZ(FileName, "") = "" Then
                DXstatus.Add(C_Message.Level.xError, "Filename is missing", C_Message.InteractionLevel.TechnicalSilent)
                Return Nothing
            End If

            Dim iLimit As Integer
            Select Case p_Mode
                Case EnumImportMode.ImportAll
                    iLimit = Integer.MaxValue
                Case EnumImportMode.Preview
                    iLimit = DX.ScriptWorker.PreviewRecords
                Case Else
                    Me.DXstatus.Add(C_Message.Level.xError, "Invalid Import mode", C_Message.InteractionLevel.TechnicalSilent)
                    Return Nothing
            End Select
            ' Fields are re-read from the header whenever none exist or the step is marked
            ' Generated.
            If Fields.Count = 0 Or Me.Generated Then

                If Await GetFields(CT) = False Then
                    Return Nothing
                End If
            End If
            Using sr As New FileIO.TextFieldParser(New StreamReader(New FileStream(BLC_Folder.FinalFilePath(FileName), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))

                Dim iLen As Integer

                Dim deliman = Delimiter
                Select Case deliman
                    ' Fixed-width columns take their widths from FieldLength, so each field needs
                    ' a positive length.
                    Case EnumDelimiters.FixedWidth
                        sr.TextFieldType = FileIO.FieldType.FixedWidth
                        ' Widths come from all fields, in field order.
                        sr.SetFieldWidths(Me.Fields.Select(Function(x) x.FieldLength).ToArray)

                    Case Else
                        sr.TextFieldType = FileIO.FieldType.Delimited
                        sr.SetDelimiters(Chr(Delimiter))
                        sr.HasFieldsEnclosedInQuotes = True

                End Select

                sr.TrimWhiteSpace = False
                ' The header lines skipped here match those read in GetFieldsFromHeader; for
                ' SAP_SE16_extract both lines are skipped.
                Select Case HeaderType

                    Case EnumHeaderType.None
                    Case EnumHeaderType.SingleHeader
                        sr.ReadFields()
                    Case EnumHeaderType.SuccessFactors_Template
                        sr.ReadFields() 'Headers
                        sr.ReadFields() 'Field Name => Coldefs
                    Case EnumHeaderType.SAP_SE16_extract
                        For i As Integer = 1 To 2
                            sr.ReadFields()
                        Next

                End Select
                ' A file holding only header lines also counts as empty here.
                If sr.EndOfData Then
                    DXstatus.Add(C_Message.Level.xInformation, "File is empty", C_Message.InteractionLevel.TechnicalSilent)
                    Return Nothing
                Else

                    ' iLen is the full record width, used below to skip short fixed-width lines.
                    iLen = Fields.Sum(Function(x) x.FieldLength)

                    Dim myWorkTable As DataTable = Await MyScript.MyIntDataConn.GetEmptyDataTable(Me)

                    If myWorkTable Is Nothing Then Return Nothing

                    Dim iCount As Integer
                    ' myRowCount counts only rows added, so rows skipped by errors or filters
                    ' don't use up the preview limit.
                    Do While Not sr.EndOfData And myRowCount < iLimit
                        iCount += 1
                        ' A progress update is sent every 1000 lines read, counting skipped lines
                        ' as well.
                        If iCount >= 1000 Then
                            Await DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, "Imported " & myRowCount, False)
                            iCount = 0
                        End If
                        Dim iFldCounter = 0
                        Dim mFldCounter = 0 ' position in field list
                        Dim mArrFLD As String()
                        Try
                            ' A line shorter than the full record width is consumed and dropped
                            ' instead of being parsed.
                            If Delimiter = EnumDelimiters.FixedWidth Then
                                Dim strLine = sr.PeekChars(iLen)
                                If strLine.Length < iLen Then
                                    sr.ReadLine()
                                    Continue Do
                                End If
                            End If

                            mArrFLD = sr.ReadFields
                        Catch ex As Exception
                            ' A line that fails to parse is logged with its line number and
                            ' skipped, and the import carries on.
                            DXstatus.Add(C_Message.Level.xError, "Unable to read line " & sr.ErrorLineNumber & " of Text File", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                            Select Case True
                                Case Else
                                    Continue Do
                            End Select
                        End Try

                        ' mFldCounter walks the field list and iFldCounter walks the table's
                        ' columns, which exist only for included fields. Example: with fields A
                        ' (included), B (excluded) and C (included), values go to columns 0 and
                        ' 2... of the field list, that is A into column 0 and C into column 1.
                        ' Values beyond the field list are ignored.
                        Dim r As DataRow = myWorkTable.NewRow
                        For Each m As String In mArrFLD
                            If Me.Fields.Count = mFldCounter Then Exit For
                            If Me.Fields(mFldCounter).Include = True Then
                                r(iFldCounter) = m
                                iFldCounter += 1
                            End If
                            ' The value is already stored, but a failed field filter drops the
                            ' whole row before it is added.
                            If Fields(mFldCounter).ProcessFilter(DXC.NZ(m, ""), Me) = False Then Continue Do
                            mFldCounter += 1

                        Next
                        myWorkTable.Rows.Add(r)
                        myRowCount += 1
                    Loop

                    ' The row filter is resolved through DXCP and applied with DataTable.Select;
                    ' when nothing matches, a new empty table from GetEmptyDataTable is returned
                    ' instead of Nothing.
                    If Filter IsNot Nothing AndAlso Filter.Trim > "" AndAlso
                    myWorkTable IsNot Nothing AndAlso myWorkTable.Rows.Count > 0 Then
                        Dim resultTable As DataTable = Await MyScript.MyIntDataConn.GetEmptyDataTable(Me)
                        Dim FilteredTable = myWorkTable.Select(DXCP(Filter, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))

                        If Not FilteredTable Is Nothing AndAlso FilteredTable.Count > 0 Then
                            resultTable = FilteredTable.CopyToDataTable
                        Else
                            Return resultTable
                        End If
                        Return resultTable
                    Else
                        Return myWorkTable
                    End If
                End If
            End Using
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Unable to import Text File", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try

    End Function
#End Region

End Class
