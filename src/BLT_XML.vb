' Represents a table stored in an XML file, used either as a source that is read into a DataTable
' or as a target that rows are written into. As a source, Import loads the file resolved by
' MyRealPath, optionally narrows it with an XPath from XMLSubTableName, infers a DataSet and
' flattens one table from it. As a target, GetFields builds the field list from bracketed
' placeholders in the body template, and Export writes the envelope header, one filled-in copy of
' that body per row, then the envelope footer. FileName is kept relative and resolved through
' BLC_Folder on every use.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Reflection
Imports System.Windows.Forms.Design
Imports System.Xml
Imports System.Xml.Serialization


Public Class BLT_XML
    Inherits _BLT_Table_BaseClass

    Public Const ConstTypeName As String = "XML File"
    Public Const ConstObjectType As String = "DXTXML"

    ''' <summary>
    ''' Interactive setup. Each cancelled or blank choice ends the wizard with False, and a blank
    ''' file name is treated the same as a cancel.
    ''' </summary>
    Public Overrides Async Function AddNewWizard(CT As Threading.CancellationToken) As Task(Of Boolean)
        If IsTarget Then
            Dim myChoice = ""
            myChoice = V_File_Utility.LocateDirectory("Locate the directory the XML file should be exported to", Nothing)
            If myChoice = "" Then Return False
            Dim newfilename As String = InputBox("Name of the XML File", DefaultResponse:="XML.xml")
            If newfilename = "" Then Return False
            Me.FileName = BLC_Folder.GetRelativeFilePath(IO.Path.Combine(myChoice, newfilename))
            ' Answering No ends the wizard with False after FileName has already been assigned,
            ' and before any fields exist.
            If MessageBox.Show("Would you like DX to import the structure and the table properties from a template file?", "Add Table Wizard", MessageBoxButtons.YesNo) = DialogResult.No Then
                Return False
            End If
            Dim choicefile As String = V_File_Utility.OpenFileName("Find Template Text File", "Text Files|*.csv;*.tab;*.dat;*.txt;*.sftemplate|All Files|*.*;", "")
            If DXC.NZ(choicefile, "") <> "" Then
                Me.TemplateName = choicefile
            End If
            ' The object name is taken from the file name without its extension, for example
            ' "orders.xml" gives a name derived from "orders".
            Await Me.Rename(MiscUIUtilities.FixDXObjectName(System.IO.Path.GetFileNameWithoutExtension(Me.FileName)))
            Return Await Me.GetFields(CT)
        Else ' It is a source
            Dim choicefile As String = V_File_Utility.OpenFileName("Find Text File to Import", "Text Files|*.csv;*.tab;*.dat;*.txt;*.sftemplate|All Files|*.*;", "")
            If DXC.NZ(choicefile, "") = "" Then Return False
            Me.FileName = BLC_Folder.GetRelativeFilePath(choicefile)
            Await Me.Rename(MiscUIUtilities.FixDXObjectName(System.IO.Path.GetFileNameWithoutExtension(Me.FileName)))
            Dim res = Await Me.GetFields(CT)
            If Not res Then Return False
            ' A source is imported in full right after its fields are read, so the wizard succeeds
            ' only if both steps succeed.
            Return Await Me.AsyncImportExportWithLock(EnumImportMode.ImportAll, CT)
        End If
    End Function

    Public Sub New()
        MyBase.New()
        ' TypeName is initialised before this body runs, so new objects start out named "New XML
        ' File".
        Me.ObjectName = "New " & Me.TypeName
    End Sub

    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        Return Nothing
    End Function

    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Dim x As Boolean
        x = Await MyBase.Check(p_DeepCheck)
        If Not x Then Return False
        ' Only an empty resolved path fails here; whether the file exists is not checked.
        If DXC.NZ(Me.MyRealPath, "") = "" Then
            DXstatus.Add(C_Message.Level.xError, "Filename is Missing", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If
        Return True
    End Function

    Public Overrides Async Function Export(p_mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of Boolean)
        ' The writer is created before any validation, so the target file is opened for writing
        ' even when the envelope check below fails.
        Dim wtr As New System.IO.StreamWriter(System.IO.Path.Combine(Me.MyRealPath))
        Using wtr
            Dim tempResult As Data.DataTable = Await Me.GetData(p_mode)
            Dim mySourceData As Data.DataTable = tempResult
            Using mySourceData
                Dim myXMLTemplate = IO.File.ReadAllText(Me.DXCP(Me.XMLEnvelopeName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
                Dim myXMLBody = IO.File.ReadAllText(Me.DXCP(Me.TemplateName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
                ' The envelope must contain [XMLTEMPLATE] after DXCP resolution. That marker
                ' splits the envelope into the header and the footer.
                If InStr(1, Me.DXCP(myXMLTemplate, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "[XMLTEMPLATE]") < 1 Then
                    DXstatus.Add(C_Message.Level.xError, "No [XMLTEMPLATE] keyword is found within the envelope", C_Message.InteractionLevel.TechnicalForceInteraction)
                    Return Await Task.FromResult(False)
                End If
                ' The header is the resolved envelope text up to, but not including, the marker.
                wtr.WriteLine(Left(Me.DXCP(myXMLTemplate, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), InStr(1, Me.DXCP(myXMLTemplate, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "[XMLTEMPLATE]") - 1))
                For Each myrow As DataRow In mySourceData.Rows
                    Dim myPlace As Integer = 1
                    Dim myStart As Integer
                    Dim myEnd As Integer
                    Dim myFinal As String = myXMLBody
                    Do
                        ' Each [name] in the body is replaced by the XML-escaped value of that
                        ' column in the row, with null written as "". For example, body
                        ' "<a>[Id]</a>" with Id=5 gives start 4, end 7, field "Id" and result
                        ' "<a>5</a>". A "[" with no closing "]" stops the replacement. A name that
                        ' is not a column makes the DataRow indexer throw, and that exception
                        ' leaves Export.
                        myStart = InStr(myPlace, myFinal, "[", vbTextCompare)
                        If myStart = 0 Then Exit Do
                        myEnd = InStr(myStart, myFinal, "]", vbTextCompare)
                        If myEnd = 0 Then Exit Do
                        Dim myFieldName As String = Mid(myFinal, myStart + 1, myEnd - myStart - 1)
                        myFinal = Left(myFinal, myStart - 1) & System.Security.SecurityElement.Escape(DXC.NZ(myrow(myFieldName), "")) & Mid(myFinal, myEnd + 1, 999999)
                        ' The next search resumes just past the inserted value, so brackets inside
                        ' data are never treated as placeholders. In the example, myPlace becomes
                        ' 4+1=5.
                        myPlace = myStart + Len(System.Security.SecurityElement.Escape(DXC.NZ(myrow(myFieldName), "")))
                    Loop
                    wtr.WriteLine(myFinal)
                Next
                ' The footer is everything after the 13-character marker, taken from the envelope
                ' text as read rather than from the DXCP-resolved text.
                wtr.WriteLine(Mid(myXMLTemplate, InStr(1, myXMLTemplate, "[XMLTEMPLATE]") + 13))
                wtr.Flush()
                wtr.Close()
            End Using
        End Using
        Return Await Task.FromResult(True)
    End Function

    Public Overrides Async Function Import(p_Mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of Data.DataTable)
        Dim myDataTable As New Data.DataTable
        Dim myxmlDoc As New Xml.XmlDocument
        Dim myFinalTableName As String
        Try
            myxmlDoc.Load(Me.MyRealPath)
            Dim myxmlNod As New Xml.XmlDocument
            ' A sub-table name starting with "/" is treated as XPath. Each matching node is
            ' deep-copied into a fresh document, and only that document is read.
            If DXC.NZ(Me.DXCP(Me.XMLSubTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "").Trim.StartsWith("/"c) Then
                For Each nod As XmlNode In myxmlDoc.SelectNodes(Me.DXCP(Me.XMLSubTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
                    myxmlNod.AppendChild(myxmlNod.ImportNode(nod, True))
                Next
            Else
                myxmlNod = myxmlDoc
            End If
            Dim myDataSet As New Data.DataSet
            ' ReadXml infers tables and relations from the node structure.
            Using XNR = New System.Xml.XmlNodeReader(myxmlNod)
                myDataSet.ReadXml(XNR)
            End Using
            ' For a blank or XPath setting, the first inferred table is used. Otherwise the
            ' setting itself names the table to flatten.
            If DXC.NZ(Me.DXCP(Me.XMLSubTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "").Trim = "" OrElse Me.DXCP(Me.XMLSubTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing).Trim.StartsWith("/"c) Then
                myFinalTableName = myDataSet.Tables.Item(0).TableName
            Else
                myFinalTableName = Me.DXCP(Me.XMLSubTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
            End If
            ' The flattened table is copied and stripped of constraints, its key and the
            ' Entries_Id column. If the resolver returns Nothing, an empty table is returned
            ' instead.
            Dim tempDT = UnstructuredDataResolver.DenormalizeRelationships(myDataSet, myFinalTableName)
            If Not tempDT Is Nothing Then
                myDataTable = tempDT.Copy
                myDataTable.Constraints.Clear()
                myDataTable.PrimaryKey = Nothing
                If myDataTable.Columns.Contains("Entries_Id") Then myDataTable.Columns.Remove("Entries_Id")
            End If
            Return Await Task.FromResult(myDataTable)
        Catch ex As Exception
            ' Any load, XPath or inference failure is logged silently, and the method then returns
            ' Nothing rather than an empty table.
            Me.DXstatus.Add(C_Message.Level.xError, "Unable to import XML Table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
        Return Await Task.FromResult(Of Data.DataTable)(Nothing)
    End Function


    Public Overrides Async Function GetFields(CT As System.Threading.CancellationToken) As Task(Of Boolean)
        If Me.IsTarget Then
            ' Target tables derive their fields from the body template, so a template must be set
            ' first.
            If Me.TemplateName Is Nothing Then
                Me.DXstatus.Add(C_Message.Level.xAbort, "Template file is missing", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If
            Dim myTempLocker As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
            ' The lock is taken outside the Try, so the Finally only disposes a releaser that was
            ' actually obtained.
            If Not LockManagement.LockObject(Me, myTempLocker, If(TaskContext.GetCurrentTaskId, Guid.Empty)) Then
                Me.DXstatus.Add(C_Message.Level.xAbort, "DX Table is already locked", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If
            Try
                Dim myTemplateText As String = My.Computer.FileSystem.ReadAllText(Me.DXCP(Me.TemplateName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
                If myTemplateText Is Nothing Then
                    Me.DXstatus.Add(C_Message.Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
                    Return False
                End If
                Dim fields As New List(Of BLF_Field)
                Dim myStartPos As Integer
                Dim myEndPos As Integer
                myEndPos = 1
                Do
                    ' Every bracketed name becomes a field, in the order found. For example,
                    ' "<r>[A][B]</r>" finds A at 4–6, then searches from 6 and finds B at 7–9. A
                    ' placeholder that appears twice yields two fields.
                    myStartPos = InStr(myEndPos, myTemplateText, "[", CompareMethod.Text)
                    If myStartPos = 0 Then Exit Do
                    myEndPos = InStr(myStartPos, myTemplateText, "]", CompareMethod.Text)
                    If myEndPos = 0 Then Exit Do
                    Dim myFieldObject = Me.NewScriptField(Mid(myTemplateText, myStartPos + 1, myEndPos - myStartPos - 1))
                    fields.Add(myFieldObject)
                Loop
                Me.ConfigLastChanged = Microsoft.VisualBasic.DateAndTime.Now.ToUniversalTime
                ' Finding no placeholders is only logged; the empty list is still passed on to the
                ' overload.
                If fields.Count = 0 Then Me.DXstatus.Add(C_Message.Level.xError, "Unable to find variables in the XML Template file", C_Message.InteractionLevel.TechnicalSilent)
                Return Await Me.GetFields(fields, False, CT)
            Catch ex As Exception
                Me.DXstatus.Add(C_Message.Level.xError, "Unable to get fields for XML Table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                Return False
            Finally
                myTempLocker.Dispose()
            End Try
        Else
            ' Source tables use the base field discovery.
            Return Await MyBase.GetFields(CT)
        End If
    End Function



    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' Every template field is an included Text field of length 132, captioned with its own name.
    ''' </summary>
    Public Function NewScriptField(FieldName As String) As BLF_Field
        Dim MyNewField As New BLF_Field
        With MyNewField
            .Caption = FieldName
            .FieldLength = 132
            .FieldName = FieldName
            .FieldType = "Text"
            .Include = True
        End With
        Return MyNewField
    End Function

    ''' <summary>
    ''' On Json load, a linked BLC_XML connection's directory is prefixed onto FileName, and the key
    ''' is then cleared. The base follow-up runs only for XML.
    ''' </summary>
    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
        Select Case SerializationType
            Case BL_Project.SerializationType.XML
                MyBase.SerializationFollowUp(Scenario, SerializationType)
            Case BL_Project.SerializationType.Json
                Dim x As _BLC_Connection_BaseClass = Nothing
                x = FindMyDXobjectIfexists(Me._GenericConnectionJsonKey)
                If TypeOf x Is BLC_XML Then
                    Me.FileName = DirectCast(x, BLC_XML).DirectoryPath & "\" & Me.FileName
                End If
                Me._GenericConnectionJsonKey = Nothing
        End Select
    End Sub

    <Category("XML File"), DisplayName("File Name"), Description("Name of the XML File (with the extension, and with no slashes)."), Editor(GetType(V_UIFileDialog), GetType(UITypeEditor))>
    Public Property FileName As String


    ''' <summary>
    ''' In the code shown, this path is read by Export and by target GetFields, while Import uses
    ''' XMLSubTableName instead.
    ''' </summary>
    <Category("XML Export"), DisplayName("XML Body"), Description("For Target Tables only: Template for the XML body - use field variables as needed. For Import Tables, this determines the highest level node name for the main denormalized table or use xpath commands (if it starts with / or //)"), Editor(GetType(DXLanguageXML), GetType(UITypeEditor))>
    Public Property TemplateName As String

    <Category("XML Import"), DisplayName("XML Table Name"), Description("For Source Tables only: This field determines the sub table name or use xpath commands (if it starts with / or //)")>
    Public Property XMLSubTableName As String

    ''' <summary>
    ''' A file path resolved through DXCP, whose text must contain [XMLTEMPLATE].
    ''' </summary>
    <Category("XML Export"), DisplayName("XML Template Envelope"), Description("XML Envelope Template that determines the XML Header and Footer"), Editor(GetType(DXLanguageXML), GetType(UITypeEditor))>
    Public Property XMLEnvelopeName As String


    <XmlIgnore>
    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromScript

    <XmlIgnore>
    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromTemplate


    ''' <summary>
    ''' The table needs no connection object, so reads return Nothing and assignments are discarded.
    ''' </summary>
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            Return Nothing
        End Get
        Set(value As _BLC_Connection_BaseClass)
        End Set
    End Property

    ''' <summary>
    ''' Resolves the relative FileName to the path actually read and written.
    ''' </summary>
    <DisplayName("Full Path")>
    <Category("Location")>
    <Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Private ReadOnly Property MyRealPath As String
        Get
            Return BLC_Folder.FinalFilePath(FileName)
        End Get
    End Property


    <DisplayName("Generated Final Path")>
    <Category("XML")>
    <Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            Return MyRealPath
        End Get
    End Property


    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String = ConstTypeName
    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String = "2017_01_19"
    <Browsable(False)>
    <XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image = My.Resources.SDResources.XML
End Class
