Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Text.Json.Serialization
Imports System.Windows.Forms.Design

Partial Public Class BLC_Excel
    Inherits _BLC_Connection_BaseClass


    ''' <summary>
    ''' Hidden from the property grid and left out of JSON and XML output, so every instance reports
    ''' ConstObjectType and no stored value can change it.
    ''' </summary>
    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' ConstTypeName is copied into _Typename by the constructor, so it becomes TypeName and the
    ''' suffix of the default ObjectName.
    ''' </summary>
    Public Const ConstObjectType As String = "DXCExcel"
    Public Const ConstTypeName As String = "Excel"
    ''' <summary>
    ''' In the shown code, _Typename, _Version and _image are assigned only in the constructor, so
    ''' TypeName, Version and IconName stay fixed for the life of an instance.
    ''' </summary>
    Private _Typename As String
    Private _Version As String
    Private _image As Image
    Private _ConnectionType As EnumConnectiontype
    Private _ConnectionKind As EnumConnectionKind
    Private _UserParameterList As List(Of ParameterKeyPair)

    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property

    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property


    ''' <summary>
    ''' Because this is left out of JSON and XML, a deserialized instance keeps the value its
    ''' parameterless constructor assigned, which is EnumConnectiontype.Excel.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Overrides Property ConnectionType As EnumConnectiontype
        Get
            Return _ConnectionType
        End Get
        Set(value As EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property

    ''' <summary>
    ''' Like ConnectionType, this is not serialized, so it comes back as the constructor's
    ''' LocalDirectory after loading.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Overrides Property ConnectionKind As EnumConnectionKind
        Get
            Return _ConnectionKind
        End Get
        Set(value As EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property

    ''' <summary>
    ''' Not serialized either, so a loaded instance has the constructor's empty list rather than any
    ''' list assigned before saving.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Overrides Property UserParameterList As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property


    ''' <summary>
    ''' Either a directory or a full file path is accepted. The text may contain #DX statements.
    ''' </summary>
    <DisplayName("Directory (or Filepath) of the Excel Workbook")>
    <Category("Excel")>
    <Editor(GetType(FileNameEditor), GetType(UITypeEditor))>
    <ComponentModel.Description("Directory to the Excel Workbook. Optionally, the filepath to the Excel Workbook can be stored here for backward compatibility purposes ")>
    Public Property ExcelFilePath() As String
    ''' <summary>
    ''' Not stored; it is worked out again from ExcelFilePath on each read, so changing the path
    ''' changes the displayed value at once.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property UserDisplayGeneratedFinalPath() As String
        Get
            ' Only #DX statements in the path are resolved for display. The path is not checked
            ' for existence.
            Return DXCP(ExcelFilePath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
        End Get
    End Property


    ''' <summary>
    ''' An auto-property that defaults to False and, unlike the connection properties, is serialized
    ''' and shown in the Excel category.
    ''' </summary>
    <DisplayName("Open Workbook after Export")>
    <Category("Excel")>
    <ComponentModel.Description("Leave this empty if the Excel document needs to be displayed so the User can save it")>
    Public Property OpenforUser() As Boolean

    ''' <summary>
    ''' _Typename must be set before ObjectName is built, because TypeName reads it; the default
    ''' name then comes out as "New Excel".
    ''' </summary>
    Sub New()

        _Typename = ConstTypeName
        _Version = "2016/001"

        _image = My.Resources.SDResources.Excel
        ConnectionType = EnumConnectiontype.Excel
        ConnectionKind = EnumConnectionKind.LocalDirectory
        ' An empty list, so no user parameters are offered.
        UserParameterList = New List(Of ParameterKeyPair)

        ObjectName = "New " & TypeName
    End Sub


    ''' <summary>
    ''' There is no await, so the returned task is already complete when the method returns.
    ''' </summary>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' A missing, empty or whitespace-only path fails the check. Any other text passes, whether
        ' or not the file or directory exists, and p_DeepCheck makes no difference.
        If Trim(DXC.NZ(ExcelFilePath, "")) = "" Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True for every argument combination; neither ConnectToServerOnly nor
    ''' ConnStringOverride is read and nothing is opened.
    ''' </summary>
    <DXNotYetImplemented>
    Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
        Return True
    End Function

End Class
