Namespace My
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "18.8.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RegisteredEmail() As String
            Get
                Return CType(Me("RegisteredEmail"),String)
            End Get
            Set
                Me("RegisteredEmail") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("(localdb)\<DX_LOCAL>;Integrated Security=True;MultipleActiveResultSets=True;")>  _
        Public Property InternalDBConn() As String
            Get
                Return CType(Me("InternalDBConn"),String)
            End Get
            Set
                Me("InternalDBConn") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastCustomerKey() As String
            Get
                Return CType(Me("LastCustomerKey"),String)
            End Get
            Set
                Me("LastCustomerKey") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://api-gateway.example/default/")>  _
        Public Property SmartSuiteAPI() As String
            Get
                Return CType(Me("SmartSuiteAPI"),String)
            End Get
            Set
                Me("SmartSuiteAPI") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<COGNITO_USER_POOL_ID>")>  _
        Public Property CognitoUserPool() As String
            Get
                Return CType(Me("CognitoUserPool"),String)
            End Get
            Set
                Me("CognitoUserPool") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<COGNITO_APP_CLIENT_ID>")>  _
        Public Property CognitoAppId() As String
            Get
                Return CType(Me("CognitoAppId"),String)
            End Get
            Set
                Me("CognitoAppId") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<COGNITO_IDENTITY_POOL_ID>")>  _
        Public Property CognitoIdentityPool() As String
            Get
                Return CType(Me("CognitoIdentityPool"),String)
            End Get
            Set
                Me("CognitoIdentityPool") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("16.0")>  _
        Public Property InternalInstanceVersion() As String
            Get
                Return CType(Me("InternalInstanceVersion"),String)
            End Get
            Set
                Me("InternalInstanceVersion") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10000")>  _
        Public Property PreviewRecords() As Integer
            Get
                Return CType(Me("PreviewRecords"),Integer)
            End Get
            Set
                Me("PreviewRecords") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property EC2certificate() As String
            Get
                Return CType(Me("EC2certificate"),String)
            End Get
            Set
                Me("EC2certificate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1600")>  _
        Public Property SQLTimeOutInSeconds() As Integer
            Get
                Return CType(Me("SQLTimeOutInSeconds"),Integer)
            End Get
            Set
                Me("SQLTimeOutInSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("600")>  _
        Public Property ConnectionTimeOutInSeconds() As Integer
            Get
                Return CType(Me("ConnectionTimeOutInSeconds"),Integer)
            End Get
            Set
                Me("ConnectionTimeOutInSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("15")>  _
        Public Property CloudTimeOutInSeconds() As Integer
            Get
                Return CType(Me("CloudTimeOutInSeconds"),Integer)
            End Get
            Set
                Me("CloudTimeOutInSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("MSIX_DX")>  _
        Public Property SQLInstanceName() As String
            Get
                Return CType(Me("SQLInstanceName"),String)
            End Get
            Set
                Me("SQLInstanceName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://auth.example")>  _
        Public Property CognitoDomain() As String
            Get
                Return CType(Me("CognitoDomain"),String)
            End Get
            Set
                Me("CognitoDomain") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<COGNITO_FEDERATED_CLIENT_ID>")>  _
        Public Property CognitoFederatedClientId() As String
            Get
                Return CType(Me("CognitoFederatedClientId"),String)
            End Get
            Set
                Me("CognitoFederatedClientId") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.BririNia.My.MySettings
            Get
                Return Global.BririNia.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
