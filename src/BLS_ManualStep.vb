' Defines a manual step that writes its instructions to the status log at a configured severity
' and message type, can email those instructions, and then reports to the process status. The
' constructor fills the email settings with #DX statements that name EmailConnection fields, and
' Execute resolves them through DXCP. Execute logs first, then sends the optional email, then
' picks the success flag for the process update from MessageLevel, and returns the email outcome.
' Deletion removes the step from every parent group before removing it from the script registry.
Imports System.ComponentModel

Public Class BLS_ManualStep
    Inherits _BLS_StepType_BaseClass
    Public Const ConstTypeName As String = "Manual Step"
    ''' <summary>
    ''' Type identifier that objecttype returns, kept apart from the display name in ConstTypeName.
    ''' </summary>
    Public Const ConstObjectType As String = "DXSMessage"
    ''' <summary>
    ''' Backing field for Instructions, which is both the logged text and the email body.
    ''' </summary>
    Private _Instructions As String
    ''' <summary>
    ''' Hidden from the property grid and left out of JSON and XML, so it is never stored and always
    ''' comes from the constant.
    ''' </summary>
    <Browsable(False)> <System.Text.Json.Serialization.JsonIgnore> <System.Xml.Serialization.XmlIgnore> Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' Unlike the properties around it, this one has no XmlIgnore, so only the grid and JSON skip
    ''' it.
    ''' </summary>
    <Browsable(False)> <System.Text.Json.Serialization.JsonIgnore> Overrides ReadOnly Property TypeName As String = ConstTypeName
    <Browsable(False)> <System.Text.Json.Serialization.JsonIgnore> <System.Xml.Serialization.XmlIgnore> Overrides ReadOnly Property Version As String = "2016/001"
    <Browsable(False)> <System.Text.Json.Serialization.JsonIgnore> <System.Xml.Serialization.XmlIgnore> Overrides ReadOnly Property IconName As Image = My.Resources.SDResources.Message
    Public Sub New()
        ' Each default is a #DX statement that points at one EmailConnection field and is resolved
        ' only in Execute.
        EmailAddress = "#DX(?EmailConnection,EmailAddresses)"
        EmailServer = "#DX(?EmailConnection,URL)"
        SEC___UserName = "#DX(?EmailConnection,UserName)"
        PWDDXSTatement = "#DX(?EmailConnection,EncryptedPassword)"
        ObjectName = "New DX Message"
    End Sub

    <Category("DX Message"), DisplayName("Instructions")>
    <Browsable(False)>
    <Description("Instruction for the User to Execute manually Messages that show up automatically in the Process Log in the cloud: User Information, Any Errors,")>
    Property Instructions As String
        Get
            Return _Instructions
        End Get
        Set(ByVal value As String)
            If value <> _Instructions Then
            End If
            _Instructions = value
        End Set
    End Property

    ''' <summary>
    ''' No extra work is needed for this step after serialization.
    ''' </summary>
    Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, serialzationtype As BL_Project.SerializationType)
    End Sub

    Protected Overrides Async Function Execute(SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As Threading.CancellationToken) As Task(Of Boolean)
        ' The instructions and counter are resolved at the narrower DXStatementsOnly depth for the
        ' log, while the email arguments below use AllIncludingSecureProperties.
        DXstatus.Add(MessageLevel, DXCP(Instructions, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), DXCP(Counter, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), MessageType)
        ' When a subject is set and the address resolves to a non-empty string, the step returns
        ' the email result after the process status update below. An empty
        ' subject still counts as set; only Nothing skips the email.
        Dim EmailResult As Boolean = True
        If Me.EmailSubject IsNot Nothing = True AndAlso String.IsNullOrEmpty(DXCP(EmailAddress, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)) = False Then
            ' The attachment path goes through BLC_Folder.FinalFilePath before sending, and the
            ' cancellation token is passed on so the send can be cancelled.
            EmailResult = Await EmailCommunication.SendEmail(Me, DXCP(EmailServer, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), DXCP(SEC___UserName, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), DXCP(PWDDXSTatement, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing),
                                                    DXCP(EmailAddress, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), DXCP(EmailSubject, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), DXCP(Instructions, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), BLC_Folder.FinalFilePath(EmailAttachmentPath), CT)
        End If

        Dim IsSuccessDXMessage As Boolean = False
        ' Only xAbort, xCompleted and xExit send True to UpdateProcessAsync; for example, xError,
        ' xOK or the default xInformation send False.
        If MessageLevel = C_Message.Level.xAbort Or MessageLevel = C_Message.Level.xCompleted Or MessageLevel = C_Message.Level.xExit Then
            IsSuccessDXMessage = True
        ElseIf MessageType = C_Message.InteractionLevel.EndUser Then
            IsSuccessDXMessage = False
        Else
            IsSuccessDXMessage = False
        End If

        ' The object name is passed with a leading space as the process text.
        If Await Me.DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, " " & Me.ObjectName, IsSuccessDXMessage) = True Then
        End If
        ' The step returns the email result (True when no email is sent), even when
        ' UpdateProcessAsync returns False.
        Return EmailResult
    End Function

    ''' <summary>
    ''' Validation always passes, with or without a deep check, and the function has no awaits, so
    ''' it finishes synchronously.
    ''' </summary>
    Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True
    End Function

    Public Overrides Async Function _DELETE(CT As Threading.CancellationToken) As Task(Of Boolean)
        ' DirectCast expects every parent to be a _BL_Group_BaseClass and throws
        ' InvalidCastException for any other parent type.
        For Each Group As _BL_GENERICITem_BaseClass In Me.DXParents
            DirectCast(Group, _BL_Group_BaseClass).Children.Remove(Me)
        Next
        ' Runs only after the step has been detached from all of its parents; the method then
        ' reports success without checking either removal.
        MyScript.DeleteFromRegistry(Me)
        Return True
    End Function

    ''' <summary>
    ''' Execute sends an email only when this is not Nothing, so an empty subject still allows
    ''' sending.
    ''' </summary>
    <Category("Email"), DisplayName("Email Subject")>
    <Description("Email subject")>
    Public Overloads Property EmailSubject As String

    <Category("Email"), DisplayName("Path to Email Attachment")>
    <Description("By including the path to a document, it will be sent as an attahchment. Optional.")>
    <Editor(GetType(V_UIFileDialog), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overloads Property EmailAttachmentPath As String

    <Category("Email Server"), DisplayName("Email Server Address")>
    <Description("The Email Server address")>
    <Editor(GetType(DXLanguageGeneralTextWithDXTokens), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overloads Property EmailServer As String

    <Category("Email Server")>
    <Description("Username can be stored in this connection if necessary")>
    <DisplayName("Email Server Username")>
    Public Property SEC___UserName As String

    <Category("Email Server")>
    <Description("Do not enter passwords here! #DX Statement that retrieves the Password for the User during autoexecution, or if it is left empty, DX will ask the user to supply the password the first time it needs it. If the password should change, resetting the DX Object will make DX prompt for the password again.")>
    <DisplayName("Email Server Password")>
    Public Overloads Property PWDDXSTatement As String

    <Category("Attributes"), DisplayName("Message Severity Level")>
    <Description("xExit:  Makes the process Failed" & vbCrLf &
                    "xAbort:  Adds to the Error Count" & vbCrLf &
                    "xError:  Adds to the Error Count" & vbCrLf &
                    "xWarning: regular message" & vbCrLf &
                    "xInformation:  regular message" & vbCrLf &
                    "xOK: Adds to the Success Count" & vbCrLf &
                    "xCompleted: Makes the process Completed SuccessFully" & vbCrLf)>
    Public Overloads Property MessageLevel As C_Message.Level = C_Message.Level.xInformation

    <Category("Attributes"), DisplayName("Message Type")>
    <Description("User Messages     :   Will show in the Cloud Summary" & vbCrLf &
                    "Technical Messages:   Will show only in the technical log." & vbCrLf &
                    "Forced Messages   :   Will stop execution and show the message to the User (Only foreground execution). Will also only show up in the technical log.")>
    <System.Text.Json.Serialization.JsonInclude>
    <System.Text.Json.Serialization.JsonPropertyName("DXMessageType")>
    Public Overloads Property MessageType As C_Message.InteractionLevel = C_Message.InteractionLevel.TechnicalForceInteraction

    <Category("Attributes"), DisplayName("Add to Counter for User Messages")>
    <Description("Add this number to the Success or User Error Count  If the message is an Error, Abort, or Exit, it will be added to the User Error Count   If the message is OK then it adds to the Success Count   ")>
    Public Overloads Property Counter As String

    <Category("Email"), DisplayName("Email Address")>
    <Description("Email address of the recipient(s). If left empty, no email is sent. If multiple addresses are needed, separate them by semicolons ';'.")>
    Public Overloads Property EmailAddress As String
End Class
