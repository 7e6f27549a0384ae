' Defines a text-file connection that treats each file in one directory as a table. DirectoryPath
' is held in a private field, and SmartDirectoryPath turns it into the directory actually used,
' falling back to the script worker's current directory when it is blank. GetTables lists the
' files there, returning either bare names or full paths, and reports failures to DXStatus instead
' of throwing. Check and Connect both return True, so listing is the first point where the
' directory is read.
Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

''' <summary>
''' Txt File Wokring with a Folder for containing Multiple Text files as Tables
''' </summary>
Public Class BLC_Text
	Inherits _BLC_Connection_BaseClass

	<Browsable(False)>
	<JsonIgnore>
	<XmlIgnore>
	Overrides ReadOnly Property objecttype As String
		Get
			Return ConstObjectType
		End Get
	End Property
	Public Const ConstObjectType As String = "DXCText"
	Public Const ConstTypeName As String = "Text"
	Private _Typename As String
	Private _Version As String
	Private _image As Image
	Private _ConnectionType As EnumConnectiontype
	Private _ConnectionKind As EnumConnectionKind
	Private _UserParameterList As List(Of ParameterKeyPair)
	''' <summary>
	''' Plain backing field for DirectoryPath; unlike the folder connection, the value is not kept
	''' in the base class's connection-property store.
	''' </summary>
	Private _DirectoryPath As String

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

	<DisplayName("Directory Path (Leave empty for Script directory)")>
	<ComponentModel.Category("Text")>
	<Description("Path to the folder the Text Files are located. Leave empty for the generated Script Directory that is automatically cleaned after the project is closed.")>
	Public Property DirectoryPath As String
		Get
			Return _DirectoryPath
		End Get
		Set(value As String)
			_DirectoryPath = value
		End Set
	End Property

	<DisplayName("Generated Directory name")>
	<Browsable(True)>
	<JsonIgnore>
	<Description("This is the generated script directory if no explicit directory was given")>
	Public ReadOnly Property SmartDirectoryPath As String
		Get
			' Nothing, empty or whitespace-only paths fall back to the script worker directory,
			' which is returned without going through DXCP.
			If DirectoryPath Is Nothing OrElse DirectoryPath.Trim = "" Then
				Return CScriptWorker.ScriptWorkerCurrentDirectory
			End If
			Return DXCP(DirectoryPath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
		End Get
	End Property

	Public Sub New()
		MyBase.New()
		_Typename = ConstTypeName
		_Version = "2017/001"
		_image = My.Resources.SDResources.Folder
		ConnectionType = EnumConnectiontype.Text
		ConnectionKind = EnumConnectionKind.LocalDirectory
		' The list starts empty, so this connection declares no user parameters.
		UserParameterList = New List(Of ParameterKeyPair)
		ObjectName = "Folder for Text File"
	End Sub

	''' <summary>
	''' A non-blank DirectoryPath is resolved by DXCP twice, once inside SmartDirectoryPath and
	''' again here, while the fallback directory goes through it once.
	''' </summary>
	<XmlIgnore>
	<JsonIgnore>
	Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
		Get
			' Uses SmartDirectoryPath, including its empty-path fallback.
			Return DXCP(SmartDirectoryPath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
		End Get
	End Property

	<DebuggerStepThrough>
	Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
		Return True
	End Function

	''' <summary>
	''' Lists only the files directly in the resolved directory, with no extension filter; with
	''' FullName False, "D:\data\a.txt" is returned as "a.txt".
	''' </summary>
	Public Function GetTables(Optional FullName As Boolean = False) As List(Of String)
		Try
			If FullName Then
				Return My.Computer.FileSystem.GetFiles(DXCP(SmartDirectoryPath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)).ToList
			End If
			Return My.Computer.FileSystem.GetFiles(DXCP(SmartDirectoryPath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)).Select(Function(x) My.Computer.FileSystem.GetName(x)).ToList
		Catch ex As Exception
			' Any failure, such as a missing folder, is logged with the resolved path and full
			' exception text, and an empty list is returned, so callers see the same result as for
			' an empty folder.
			DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Could not get file list from folder {DXCP(SmartDirectoryPath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)}", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
			Return New List(Of String)
		End Try
	End Function

	<DXNotYetImplemented>
	Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
		' Not needed for Folder
		Return True
	End Function
End Class
