' Defines a workflow step whose state is eight editable prompt sections for a language model. The
' constructor fills most of them with an HR analytics template. Its type name, object code,
' version and icon come from fixed values and are hidden from the property grid. Execute tests the
' step's condition, logs a note when it is false, and returns True in both cases. Deleting the
' step detaches it from every parent group and then from the script registry.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

Public Class BLS_AI
    Inherits _BLS_StepType_BaseClass

    ''' <summary>
    ''' Also used as the property-grid category for every prompt section, and as the start value of
    ''' _TypeName.
    ''' </summary>
    Public Const ConstTypeName As String = "AI Step"
    Public Const ConstObjectType As String = "DXSAI"
    ''' <summary>
    ''' Returns the constant for every instance, and the attributes keep it out of JSON and XML
    ''' output.
    ''' </summary>
    <Browsable(False), JsonIgnore, XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' Unlike its neighbours, this property has no XmlIgnore. It returns the backing field, which
    ''' starts as ConstTypeName.
    ''' </summary>
    <Browsable(False), JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _TypeName
        End Get
    End Property
    <Browsable(False), XmlIgnore, JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property
    <Browsable(False), XmlIgnore, JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image

        Get
            Return _image
        End Get
    End Property

    ''' <summary>
    ''' The eight prompt sections share this pattern: plain string auto-properties grouped under
    ''' ConstTypeName and edited through the DXLanguageODataURL editor.
    ''' </summary>
    <Category(ConstTypeName)>
    <DisplayName("Role")>
    <Description("Instruction about the Role")>
    <Editor(GetType(DXLanguageODataURL), GetType(UITypeEditor))>
    Public Property Role As String

    <Category(ConstTypeName)>
    <DisplayName("Goal")>
    <Description("Instruction about the Goal")>
    <Editor(GetType(DXLanguageODataURL), GetType(UITypeEditor))>
    Public Property Goal As String

    <Category(ConstTypeName)>
    <DisplayName("Organizational Context")>
    <Description("Instruction about the Role")>
    <Editor(GetType(DXLanguageODataURL), GetType(UITypeEditor))>
    Public Property OrgContext As String

    <Category(ConstTypeName)>
    <DisplayName("Data Access & Schema")>
    <Description("Instruction about the Data Access and the Schema")>
    <Editor(GetType(DXLanguageODataURL), GetType(UITypeEditor))>
    Public Property DataAccessAndSchema As String

    <Category(ConstTypeName)>
    <DisplayName("Context / Sample / Metadata")>
    <Description("Instruction about the Context / Sample / Metadata")>
    <Editor(GetType(DXLanguageODataURL), GetType(UITypeEditor))>
    Public Property ContextSampleMetadata As String

    <Category(ConstTypeName)>
    <DisplayName("Question")>
    <Description("The actual question")>
    <Editor(GetType(DXLanguageODataURL), GetType(UITypeEditor))>
    Public Property Question As String

    <Category(ConstTypeName)>
    <DisplayName("Constrains")>
    <Description("Instruction about the constrains")>
    <Editor(GetType(DXLanguageODataURL), GetType(UITypeEditor))>
    Public Property Constrains As String

    <Category(ConstTypeName)>
    <DisplayName("Output Format")>
    <Description("Instruction about the Output Format")>
    <Editor(GetType(DXLanguageODataURL), GetType(UITypeEditor))>
    Public Property OutputFormat As String


    ''' <summary>
    ''' These backing fields feed the read-only overrides above. Nothing in this class changes them
    ''' after construction.
    ''' </summary>
    Private _TypeName As String = ConstTypeName
    Private _Version As String = "2016/001"

    Private _image As Image = My.Resources.SDResources.Excel

    ''' <summary>
    ''' Question and Constrains get no default here, so they start as Nothing.
    ''' </summary>
    Public Sub New()
        Role = "You are a data analyst specializing in HCM/HRIS analytics"
        Goal = "Answer the user’s question using the provided context and data. If data is missing, say so explicitly and propose the minimum extra fields needed."
        ' A Visual Basic string literal can span several lines, and each line break becomes part
        ' of the stored text.
        OrgContext = "HCM system: Employee Central
-Key definitions: 
     -Headcount: active employees on the effective Date.
     -Voluntary termination: ... (define precisely).
     -Time zone: America/Chicago; currency: USD.
-Data caveats: effective-dated records, back-dated changes, transfers fo not count as termination"
        ' Each doubled quote becomes a single quote character, so the value holds a JSON-style
        ' table description.
        DataAccessAndSchema = "You CANNOT query live data.
-You CAN only use the provided extracts/meta below.
-Tables & fields:
{
 ""employees"": { 
 ""employee_id"" :  ""string"", 
 ""dept"" :  ""string"",
 ""location"" :  ""string"", 
 ""hire_date"" :   ""date"",
 ""term_date"" :  ""date|null"", 
 ""term_reason"" :  ""string|null"", 
  ""fte"": ""number"" 
},
 ""events"": { 
 ""employee_id"" :  ""string"", 
 ""event_type"" :  ""enum[hire,term,transfer,promotion]"", 
 ""event_date"": ""date"", 
 ""voluntary"": ""bool|null"" 
} 
}"
        ' The "//" fragments sit inside the string literal, so they are prompt text, not Visual
        ' Basic comments.
        OutputFormat = "Return valid JSON matching this schema (and nothing else):
 {
 ""status"": ""ok"" | ""needs_more_info"" | ""invalid_request""  , 
 ""answer_type"": ""numbers"" | ""table"" | ""chart_spec"" | ""text"" | ""sql"" | ""plan"", 
 ""summary"": ""string"",                // short readable answer
 ""assumptions"": [""string"", ...],     // optional, 0–5 items
 ""metrics"": { ""kpi"": ""value"", ... }, // optional for quick numbers
 ""table"": {                          // optional for tabular output 
 ""columns"": [""col1"",""col2"",...],
 ""rows"": [ [""v11"",""v12"",...], ... ]
}, 
 ""chart_spec"": { ... },              // optional (e.g., Vega-Lite Or your own) 
 ""sql"": ""string"",                    // optional: suggested query over your schema 
 ""next_actions"": [""string"", ...]     // optional suggestions 
}"
    ObjectName = "New DX Message"
    End Sub

    ''' <summary>
    ''' Empty override: nothing is adjusted after serialization for any scenario or serialization
    ''' type.
    ''' </summary>
    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)

    End Sub
    ''' <summary>
    ''' Neither SubStepMode nor CT is read, so the step cannot be cancelled partway through.
    ''' </summary>
    Protected Overrides Async Function Execute(SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As System.Threading.CancellationToken) As Task(Of Boolean)

        ' CheckCondition is inherited. Only the False result writes a status entry, and since both
        ' paths reach Return True, the step never reports failure.
        If Await CheckCondition(True) Then


        Else
            DXstatus.Add(C_Message.Level.xInformation, "Message condition was Not true, no message was issued", C_Message.InteractionLevel.TechnicalSilent)

        End If

        Return True
    End Function


    ''' <summary>
    ''' Returns True whatever p_DeepCheck is, so the prompt fields are never validated here.
    ''' </summary>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True
    End Function

    Public Overrides Async Function _DELETE(CT As System.Threading.CancellationToken) As Task(Of Boolean)
        For Each c In DXParents

            ' The CType cast expects every parent to be a _BL_Group_BaseClass. Any other parent
            ' type throws InvalidCastException before the registry entry is removed.
            CType(c, _BL_Group_BaseClass).Children.Remove(Me)

        Next
        ' Runs only after all parents have let go of the step, so no group still lists it once it
        ' leaves the registry.
        MyScript.DeleteFromRegistry(Me)


        Return True
    End Function


End Class
