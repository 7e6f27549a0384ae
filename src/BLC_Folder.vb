' Defines a local-folder connection whose DirectoryPath lives in the base class's
' connection-property store, plus shared helpers that move file paths into and out of the script
' worker's current directory. The constructor sets the type name, version, icon, connection type
' and kind, and declares one required DirectoryPath user parameter. Check and Connect both return
' True, so the folder is not touched until a path is used. FinalFilePath anchors a relative path
' under CScriptWorker.ScriptWorkerCurrentDirectory, GetRelativeFilePath strips that prefix back
' off, and ReplaceSuffix is a standalone string helper.
#Region "Option Statements"

Option Strict On
Option Explicit On
Option Infer On

#End Region

#Region "Imports Statements"

Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

#End Region

''' <summary>
''' Folder and File Managing together as Static Methods. As the user download the file is normally located in the generated directory. But it can be a Textdirectory itself
''' </summary>
Public Class BLC_Folder
	Inherits _BLC_Connection_BaseClass

	<Browsable(False)>
	<JsonIgnore>
	<XmlIgnore>
	Overrides ReadOnly Property objecttype As String
		Get
			Return ConstObjectType
		End Get
	End Property
	Public Const ConstObjectType As String = "DXCFolder"
	Public Const ConstTypeName As String = "Folder"
	Private _Typename As String
	Private _Version As String
	Private _image As Image
	Private _ConnectionType As EnumConnectiontype
	Private _ConnectionKind As EnumConnectionKind
	Private _UserParameterList As List(Of ParameterKeyPair)

	<Browsable(False)>
	<JsonIgnore>
	Overrides ReadOnly Property TypeName As String
		Get
			Return _Typename
		End Get
	End Property
	<Browsable(False)>
	<JsonIgnore>
	Overrides ReadOnly Property Version As String
		Get
			Return _Version
		End Get
	End Property

	<Browsable(False)>
	<XmlIgnore>
	<JsonIgnore>
	Overrides ReadOnly Property IconName As Drawing.Image
		Get
			Return _image
		End Get
	End Property

	<JsonIgnore>
	<Browsable(False)>
	<XmlIgnore>
	Overrides Property ConnectionType As EnumConnectiontype
		Get
			Return _ConnectionType
		End Get
		Set(value As EnumConnectiontype)
			_ConnectionType = value
		End Set
	End Property

	<JsonIgnore>
	<Browsable(False)>
	<XmlIgnore>
	Overrides Property ConnectionKind As EnumConnectionKind
		Get
			Return _ConnectionKind
		End Get
		Set(value As EnumConnectionKind)
			_ConnectionKind = value
		End Set
	End Property

	<JsonIgnore>
	<Browsable(False)>
	<XmlIgnore>
	Overrides Property UserParameterList As List(Of ParameterKeyPair)
		Get
			Return _UserParameterList
		End Get
		Set(value As List(Of ParameterKeyPair))
			_UserParameterList = value
		End Set
	End Property

	<DisplayName("Directory Path (Leave empty for Main Process Directory)")>
	<ComponentModel.Category("LocalFolder")>
	<Description("Path to the folder the Files are located. Leave empty for the generated Script Directory that is automatically cleaned after the project is closed.")>
	Public Property DirectoryPath As String
		Get
			' Reads through GetConnectionPropertiesfromCloud and writes through
			' SetConnectionProperties, both under the key "DirectoryPath", the same Name as the
			' user parameter built in the constructor.
			Return GetConnectionPropertiesfromCloud("DirectoryPath")
		End Get
		Set(value As String)
			SetConnectionProperties("DirectoryPath", value)
		End Set
	End Property

	<Browsable(False)>
	<XmlIgnore>
	<JsonIgnore>
	Overrides ReadOnly Property IsInput As Boolean
		Get
			Return False
		End Get
	End Property

	Public Sub New()
		MyBase.New()
		_Typename = ConstTypeName
		_Version = "2025/001"
		_image = My.Resources.SDResources.Excel
		ConnectionType = EnumConnectiontype.Folder
		ConnectionKind = EnumConnectionKind.LocalDirectory

		UserParameterList = New List(Of ParameterKeyPair) From {
			New ParameterKeyPair() With {
				.Name = "DirectoryPath",
				.ParameterMetadata = New SDParameterMetadata() With {
					.Caption = "Directory",
					.ParameterType = BL_USERConstants.EnumInputType.Directory.ToString,
					.Required = True,
					.DefaultValue = ""
				}
			}
		}
		ObjectName = "Folder"
	End Sub


	<XmlIgnore>
	<JsonIgnore>
	Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
		Get
			' A Nothing or blank DirectoryPath is shown as the script worker directory in angle
			' brackets with a trailing space; any other value is resolved by DXCP at
			' DXStatementsOnly depth.
			If DXC.NZ(DirectoryPath, "").Trim = "" Then
				Return $"<{CScriptWorker.ScriptWorkerCurrentDirectory}> "
			End If
			Return DXCP(DirectoryPath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
		End Get
	End Property

	<DebuggerStepThrough>
	Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
		Return True
	End Function

	Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
		' Not needed for Folder
		Return True
	End Function

	''' <summary>
	''' Gets the final file path under the ScriptWorker root
	''' </summary>
	''' <param name="FilePath"></param>
	''' <returns></returns>
	Public Shared Function FinalFilePath(FilePath As String) As String
		' Leading backslashes are trimmed before DXCP resolves the text, so "\out\r.csv" is
		' treated as the relative "out\r.csv"; a Nothing FilePath is passed on as Nothing by the
		' ?. operator.
		Dim p_RelativeFilePath = DX.ScriptWorker.DXCP(FilePath?.TrimStart("\"c), DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
		If p_RelativeFilePath Is Nothing Then Return Nothing
		' Only fully qualified paths return unchanged: "C:\data\r.csv" has root "C:\" before and
		' after GetFullPath, but drive-relative "C:r.csv" has "C:" versus "C:\", so it falls
		' through and is combined under the root.
		If IO.Path.IsPathRooted(p_RelativeFilePath) AndAlso IO.Path.GetPathRoot(IO.Path.GetFullPath(p_RelativeFilePath)) = IO.Path.GetPathRoot(p_RelativeFilePath) Then Return p_RelativeFilePath
		' make sure the directory exists
		Dim F = My.Computer.FileSystem.CombinePath(CScriptWorker.ScriptWorkerCurrentDirectory, p_RelativeFilePath.TrimStart("\"c))
		' Creates the parent folder and any missing ancestors, doing nothing if it exists, so
		' callers can write to F at once.
		IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(F))
		Return F
	End Function

	''' <summary>
	''' Shortens down a Path into a relative path from the ScriptWorker Root
	''' </summary>
	''' <param name="FilePath"></param>
	''' <returns></returns>
	Public Shared Function GetRelativeFilePath(FilePath As String) As String
		If Not (IO.Path.IsPathRooted(FilePath) AndAlso IO.Path.GetPathRoot(IO.Path.GetFullPath(FilePath)) = IO.Path.GetPathRoot(FilePath)) Then Return FilePath
		' The prefix match ignores case; with root D:\work, "d:\WORK\out\r.csv" becomes
		' "out\r.csv", while relative input and paths elsewhere come back unchanged.
		If FilePath.StartsWith(CScriptWorker.ScriptWorkerCurrentDirectory, StringComparison.InvariantCultureIgnoreCase) Then
			Return FilePath.Substring(CScriptWorker.ScriptWorkerCurrentDirectory.Length).TrimStart("\"c, IO.Path.DirectorySeparatorChar)
		End If
		Return FilePath
	End Function


	''' <summary>
	''' Returns the value with Oldsuffix replaced with Newsuffix
	''' </summary>
	Public Shared Function ReplaceSuffix(
	value As String,
	oldSuffix As String,
	newSuffix As String,
	Optional comparison As StringComparison = StringComparison.OrdinalIgnoreCase
) As String

		' Nothing, or a value not ending in oldSuffix, is returned as is; by default case is
		' ignored, so ("Report.XLSX", ".xlsx", ".csv") gives "Report.csv". An empty oldSuffix
		' always matches, so newSuffix is appended.
		If value Is Nothing OrElse Not value.EndsWith(oldSuffix, comparison) Then
			Return value
		End If

		Return value.Substring(0, value.Length - oldSuffix.Length) & newSuffix
	End Function
End Class
