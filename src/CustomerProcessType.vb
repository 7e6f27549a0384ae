' Holds a customer's use of a process type: a key to the process type or version, validity dates,
' input and output parameter lists, and an image key. ReferencedObjects exposes that key to the
' base class, and after loading, FollowUpDeserialization replaces it with what
' SSObjectKey.GetObjectKey returns. GetComparableObjectWithName finds the process type version for
' this object, loads its script, and packs it with the name and parameters into a plain Comparable
' object.
Imports System.ComponentModel
Imports System.IO

Public Class CustomerProcessType
    Inherits _SSObject
    Implements IExecutableSSObject
    Implements ISDWithParameters


#Region "Properties"

    Public Const ConstObjectType As String = "CPT"


    <Category("ProcessType")> <DisplayName("ProcessTypeM or ProcessTypeVersion")>
    <Browsable(True), [ReadOnly](True)>
    <Text.Json.Serialization.JsonInclude>
    Public Property ProcessTypeSSObjectKey As SSObjectKey
    ''' <summary>
    ''' The default is evaluated when the object is created: today's date with the time at midnight.
    ''' Finish gets the same default, so a new object starts valid for one day.
    ''' </summary>
    <Category("Validity")> <DisplayName("Valid From")>
    <Text.Json.Serialization.JsonInclude>
    Public Property Start As New Date(Now.Year, Now.Month, Now.Day)
    <Category("Validity")> <DisplayName("Valid to")>
    <Text.Json.Serialization.JsonInclude>
    Public Property Finish As New Date(Now.Year, Now.Month, Now.Day)

    ''' <summary>
    ''' The property name matches the ISDWithParameters member it implements, so both must change
    ''' together.
    ''' </summary>
    <Browsable(False)>
    <Text.Json.Serialization.JsonInclude>
    Public Property InputParamaters As List(Of ParameterKeyPair) = New List(Of ParameterKeyPair) Implements ISDWithParameters.InputParamaters

    <Browsable(False)> Public Property OutputParameters As List(Of ParameterKeyPair) = New List(Of ParameterKeyPair) Implements IExecutableSSObject.OutputParameters


    <Text.Json.Serialization.JsonInclude>
    <Browsable(True)>
    Public Property ImageKey As String = "Report"

    ''' <summary>
    ''' Reference to the object key of objects being referred to
    ''' </summary>
    <Browsable(False)>
    <Text.Json.Serialization.JsonInclude> Public Overrides Property ReferencedObjects As SSObjectKey
        Get
            Return Me.ProcessTypeSSObjectKey
        End Get
        Set(value As SSObjectKey)
            ' The setter ignores every value once a key is present, so the first key assigned wins
            ' and later writes are dropped.
            If Me.ProcessTypeSSObjectKey Is Nothing Then
                Me.ProcessTypeSSObjectKey = value
            End If
        End Set
    End Property
#End Region

#Region "Functions"
    <Browsable(False), Xml.Serialization.XmlIgnore, Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property ObjectType As String
        Get
            Return ConstObjectType
        End Get
    End Property

    <Category("General")> <DisplayName("Status")>
    <Browsable(True)>
    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    Public Property StatusEnum As _SSObject.EnumGenericStatus
        Get
            Dim result As _SSObject.EnumGenericStatus
            ' The TryParse result is not checked; when Status does not parse, result keeps the
            ' enum's zero value.
            System.Enum.TryParse(Me.Status, result)
            Return result
        End Get
        Set(value As _SSObject.EnumGenericStatus)
            Me.Status = value.ToString
        End Set
    End Property
    ''' <summary>
    ''' Encodes the image as JPEG into an in-memory stream and returns a copy of its bytes; the
    ''' Using block disposes the stream after ToArray.
    ''' </summary>
    Private Shared Function GetJpegBytes(imageValue As Image) As Byte()
        Using ms As New MemoryStream
            imageValue.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
            Return ms.ToArray
        End Using

    End Function
    Public Overrides Function ToString() As String
        Return String.Format("{0}", Name)
    End Function
    ''' <summary>
    ''' Called by the deserializer after loading object
    ''' </summary>
    Public Overrides Sub FollowUpDeserialization()
        ' Runs after loading so the deserialized key is replaced by the one GetObjectKey returns
        ' for it.
        Me.ProcessTypeSSObjectKey = SSObjectKey.GetObjectKey(Me.ProcessTypeSSObjectKey, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' A plain data holder returned by GetComparableObjectWithName, carrying only the parts used
    ''' when comparing.
    ''' </summary>
    Public Class Comparable
        Public Property Name As String
        Public Property ProcessTypeVersion As String
        Public Property ProcessTypeVersionScript As BL_Project
        Public Property InputParameters As List(Of ParameterKeyPair)
        Public Property OutputParameters As List(Of ParameterKeyPair)

    End Class
    Public Overrides Async Function GetComparableObjectWithName() As Task(Of Object)
        ' Finds the process type version key for this object, searching locally and then in the
        ' cloud as the retrieval mode allows.
        Dim Key As SSObjectKey = Await SDProcessTypeVersion.GetPTVFromProcessExecutionObject(Me.MyObjectKey, SSObjectKey.EnumRetrievalMode.LocalOrCloud)
        Dim aComp As New Comparable
        ' The inner await loads the version object from the key; the outer await loads that
        ' version's script.
        Dim aP As BL_Project = Await (Await Key.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)).LoadScript
        aComp.Name = $"CPT {Me.Name} with Script {Key.KeyName}"
        aComp.ProcessTypeVersion = $"{Key.ToString}"
        aComp.ProcessTypeVersionScript = aP
        ' Both lists are assigned by reference, so changes to them also show up in this object.
        aComp.InputParameters = Me.InputParamaters
        aComp.OutputParameters = Me.OutputParameters

        Return aComp
    End Function
#End Region

End Class
