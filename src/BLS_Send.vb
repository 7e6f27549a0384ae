' Defines the Transmit script step and two payloads it can carry: one sends an email and one runs
' a SQL statement over ODBC. The step holds a single send object. SetSendtype creates it as a
' clone of a sample and links it back to the step's script, status and parent list. After XML or
' JSON loading, SerializationFollowUp restores the same links. At run time the step hands control
' to the payload's Execute with itself as the caller, and each payload's ExecuteChild does the
' actual sending.
Imports System.Data
Imports System.IO
Imports System.ComponentModel
Imports System.Data.Odbc

''' <summary>
''' Script step whose behaviour comes entirely from the attached SendObject. With no payload
''' attached, SendType reports Undefined.
''' </summary>
Public Class BLS_SendStep
    Inherits _BLS_StepType_BaseClass


    Public Const ConstTypeName = "Transmit"
    Public Const ConstObjectType = "DXSSend" & vbCrLf

    ''' <summary>
    ''' These three fields are set once in the constructor and exposed through the read-only
    ''' overrides below.
    ''' </summary>
    Private _TypeName As String
    Private _Version As String
    Private _image As Image

    <ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore()>
    <Xml.Serialization.XmlIgnore()>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property


    <ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore()>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _TypeName
        End Get
    End Property


    <ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore()>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property


    <ComponentModel.Browsable(False)>
    <Xml.Serialization.XmlIgnore()>
    <System.Text.Json.Serialization.JsonIgnore()>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    Sub New()
        _TypeName = ConstTypeName
        _Version = "2016/001"
        _image = My.Resources.SDResources.Excel
        Me.ObjectName = "New Transmit"
    End Sub

    ''' <summary>
    ''' Relinks a loaded payload to this step by setting its back-reference, shared status, script
    ''' and a parent entry. It then calls the payload's own follow-up with the same arguments. The
    ''' XML and JSON branches are identical. Any other serialization type, or a missing payload,
    ''' leaves everything as it is.
    ''' </summary>
    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
        Select Case SerializationType
            Case BL_Project.SerializationType.XML
                If Me.SendObject Is Nothing Then Exit Sub
                Me.SendObject.MySendStep = Me
                Me.SendObject.DXstatus = DXstatus
                Me.SendObject.MyScript = Me.MyScript
                Me.SendObject.DXParents.Add(Me)
                Me.SendObject.SerializationFollowUp(Scenario, SerializationType)
            Case BL_Project.SerializationType.Json
                If Me.SendObject Is Nothing Then Exit Sub
                Me.SendObject.MySendStep = Me
                Me.SendObject.DXstatus = DXstatus
                Me.SendObject.MyScript = Me.MyScript
                Me.SendObject.DXParents.Add(Me)
                Me.SendObject.SerializationFollowUp(Scenario, SerializationType)
        End Select
    End Sub

    <Category("Transmit")>
    <Description("Import or Export of data, file, or instruction")>
    <DisplayName("Transmit Category")>
    Public ReadOnly Property SendType As _BLS_SENDObject_BaseClass.SendTypes
        Get
            ' Returns Undefined until a payload is attached, so the property always has a value.
            If SendObject IsNot Nothing Then Return SendObject.Type Else Return _BLS_SENDObject_BaseClass.SendTypes.Undefined
        End Get
    End Property

    Public Property SendObject As _BLS_SENDObject_BaseClass


    ''' <summary>
    ''' Switches the payload to the kind of the given sample, which must not be Nothing. If the
    ''' current payload already has the same Type, it is kept with its settings and the sample is
    ''' ignored. Otherwise the old payload is told to detach and is dropped, and a fresh copy of the
    ''' sample takes its place. The function returns True on every path.
    ''' </summary>
    Public Function SetSendtype(RequestedSendObjectSample As _BLS_SENDObject_BaseClass) As Boolean
        'check if the request is differnet from what we have
        If SendObject IsNot Nothing Then
            If SendObject.Type = RequestedSendObjectSample.Type Then Return True
        End If

        If SendObject IsNot Nothing Then
            SendObject.DeleteSendObject()
            SendObject = Nothing
        End If

        'This is a clone of the ProjectConnectionsample adn ceared what it needs
        SendObject = DXXML.DeSerializeDXObject_from_String(DXXML.SerializeDXObject_to_String(RequestedSendObjectSample, Nothing, False), RequestedSendObjectSample.GetType, Nothing)
        ' The clone receives the same four links that SerializationFollowUp sets on a loaded
        ' payload.
        SendObject.MyScript = Me.MyScript
        SendObject.DXParents.Add(Me)
        SendObject.DXstatus = Me.DXstatus
        SendObject.MySendStep = Me

        Return True
    End Function

    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True
    End Function

    ''' <summary>
    ''' Detaches from every parent group's Children, unregisters from the script, clears the parent
    ''' list, and then lets the payload release its connection link. The For Each casts each parent
    ''' to _BL_Group_BaseClass, so every entry in DXParents is expected to be a group.
    ''' </summary>
    Public Overrides Async Function _DELETE(CT As System.Threading.CancellationToken) As Task(Of Boolean)
        'remove steo from parent
        For Each parent As _BL_Group_BaseClass In DXParents
            parent.Children.Remove(Me)
        Next

        MyScript.DeleteFromRegistry(Me)
        DXParents.Clear()
        If SendObject IsNot Nothing Then SendObject.DeleteSendObject()
        SendObject = Nothing
        Return True

    End Function
    Protected Overrides Async Function Execute(SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As System.Threading.CancellationToken) As Task(Of Boolean)
        ' Requires an attached payload and passes this step to it; SubStepMode is not used.
        Return Await SendObject.Execute(Me, CT)
    End Function


End Class

''' <summary>
''' Payload that sends one HTML email through the chosen email connection. It holds no links of its
''' own to undo, so DeleteSendObject is empty.
''' </summary>
Public Class BLS_Send_Email
    Inherits _BLS_SENDObject_BaseClass

    Public Const ConstObjectType = "DXSSendEmail"

    Public Overrides Sub DeleteSendObject()

    End Sub


    <Category("Connection")>
    <DisplayName("Email Connection ")>
    <Description("Choose a WEB Connection. Each Web Connection can store multiple user ids and password as needed for the web sites")>
    <Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property EmailConn As BLC_Email
        Set(value As BLC_Email)
            ' Passes both the new and the old connection before the field is overwritten, so the
            ' previous one can still be seen.
            UpdateMyChildsParents(value, _EmailConn)
            _EmailConn = value
        End Set
        Get
            Return _EmailConn
        End Get
    End Property
    Private _EmailConn As BLC_Email

    <Browsable(False)>
    <Xml.Serialization.XmlIgnore()>
    <System.Text.Json.Serialization.JsonIgnore()>
    Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            Return EmailConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            EmailConn = value
        End Set
    End Property

    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore()>
    <Xml.Serialization.XmlIgnore()>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    <Browsable(False)>
    Public Overrides ReadOnly Property Type As _BLS_SENDObject_BaseClass.SendTypes
        Get
            Return SendTypes.SendEmail
        End Get
    End Property


    Sub New()
        Me.Name = "Send Email"
    End Sub

    <Browsable(False)>
    Public Overrides Property Name As String

    Public Overrides ReadOnly Property SendorReceive As _BLS_SENDObject_BaseClass.TransmitDirection
        Get
            Return _BLS_SENDObject_BaseClass.TransmitDirection.Send
        End Get
    End Property

    Private _EmailAddress As String

    ''' <summary>
    ''' The value is stored exactly as given, and an empty value is passed unchanged to SendEmail.
    ''' </summary>
    <Description("Email address of the recipient. If left empty, it will use the registered email address from DX Settings")>
    <Category("Email")>
    <DisplayName("Email Address")>
    Public Property EmailAddress As String
        Get
            Return _EmailAddress
        End Get
        Set(value As String)
            _EmailAddress = value
        End Set
    End Property

    <Category("Email")>
    <DisplayName("Email Subject")>
    <Description("Email subject")>
    Public Property EmailSubject As String

    <Category("Email")>
    <DisplayName("Email Template")>
    <Description("HTML template of the Email")>
    <Editor(GetType(DXLanguageHTTP), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property EmailTemplate As String


    Public Overrides Async Function ExecuteChild(CT As System.Threading.CancellationToken) As Task(Of Boolean)
        ' Reads the server, SEC___UserName and Jelszo straight from EmailConn, so a connection
        ' must be chosen before running. The result of SendEmail becomes this payload's result.
        Return Await EmailCommunication.SendEmail(MySendStep, EmailConn.EmailServer, EmailConn.SEC___UserName, EmailConn.Jelszo, Me.EmailAddress, Me.EmailSubject, Me.EmailTemplate, Nothing, CT)
    End Function

End Class

''' <summary>
''' Payload that runs one non-query SQL statement. With no ODBC connection chosen, it uses the
''' script's internal data connection. Otherwise it uses the chosen ODBC connection and closes it
''' again afterwards.
''' </summary>
Public Class BLS_Send_ODBC_SQL
    Inherits _BLS_SENDObject_BaseClass

    Public Const ConstObjectType = "DXSSendODBC"

    Public Overrides Sub DeleteSendObject()
        ' Removes only the owning step from the connection's parent list; the connection itself is
        ' left in place.
        If Me.ODBCConn IsNot Nothing Then Me.ODBCConn.DXParents.Remove(Me.MySendStep)
    End Sub

    <Category("Connection")>
    <DisplayName("ODBC Connection ")>
    <Description("Choose a sample ODBC string above and change the parameters accordingly")>
    <Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property ODBCConn As BLC_ODBC
        Set(value As BLC_ODBC)
            UpdateMyChildsParents(value, _ODBCConn)
            _ODBCConn = value
        End Set
        Get
            Return _ODBCConn
        End Get
    End Property
    Private _ODBCConn As BLC_ODBC

    <Browsable(False)>
    <Xml.Serialization.XmlIgnore()>
    <System.Text.Json.Serialization.JsonIgnore()>
    Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            Return ODBCConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            ODBCConn = value
        End Set
    End Property


    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore()>
    <Xml.Serialization.XmlIgnore()>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    <Browsable(False)>
    Public Overrides ReadOnly Property Type As _BLS_SENDObject_BaseClass.SendTypes
        Get
            Return SendTypes.SendODBCSQL
        End Get
    End Property

    Sub New()
        Me.Name = "Run SQL Command using ODBC"
    End Sub

    <Browsable(False)>
    Public Overrides Property Name As String

    Public Overrides ReadOnly Property SendorReceive As _BLS_SENDObject_BaseClass.TransmitDirection
        Get
            Return _BLS_SENDObject_BaseClass.TransmitDirection.Send
        End Get
    End Property

    <Category("Connection")>
    <DisplayName("SQL Script to Execute")>
    <Description("Enter the ODBC SQL Statement according to the syntax of the driver")>
    <Editor(GetType(DXLanguageSQLExpression), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property SQLScript As String

    ''' <summary>
    ''' Errors are recorded on status and turned into False rather than thrown to the caller. True
    ''' is returned only when the ODBC command completed.
    ''' </summary>
    Public Overrides Async Function ExecuteChild(CT As System.Threading.CancellationToken) As Task(Of Boolean)

        Try
            ' On this path the script text is resolved by DXCP at DXStatementsOnly depth, and the
            ' internal connection's result is returned unchanged. The Finally block still runs but
            ' finds no ODBC connection to close.
            If Me.ODBCConn Is Nothing Then
                'Execute directly
                Return Await Me.MyScript.MyIntDataConn.RunSQLCommandNonQueryOnDB(Me.MySendStep, Me.MySendStep.DXCP(Me.SQLScript, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
            End If

            ' A failed connect is logged as a silent technical error and ends with False. Finally
            ' still checks the connection state afterwards.
            If Not Me.ODBCConn.Connect(False, "") Then
                'DON't stop everything
                Me.MySendStep.DXstatus.Add(C_Message.Level.xError, "Unable to connect to ODBC datasource", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If

            Using MyCMD As New OdbcCommand
                Dim IsMySQL As Boolean
                Dim SQLParts As BLD_SQLParts

                MyCMD.Connection = Me.ODBCConn.ODBCConn
                ' The timeout comes from the shared script worker setting and is given in seconds.
                MyCMD.CommandTimeout = DX.ScriptWorker.SQLTImeOutInSeconds
                ' The driver name selects the dialect: a MySQL driver gives MySQL, and every other
                ' driver is treated as SQL Server.
                IsMySQL = BLC_ODBC.IsMySQLDriver(MyCMD.Connection.Driver)
                If IsMySQL Then
                    SQLParts = New BLD_SQLParts(Me.MySendStep.MyScript, BLD_SQLParts.DBProvider.MySQL)
                Else
                    SQLParts = New BLD_SQLParts(Me.MySendStep.MyScript, BLD_SQLParts.DBProvider.MSSQLServer)
                End If

                MyCMD.CommandType = CommandType.Text
                ' The script is resolved exactly as on the internal path before it becomes the
                ' command text.
                MyCMD.CommandText = Me.MySendStep.DXCP(Me.SQLScript, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)

                ' ExecuteNonQueryAsync observes CT. A cancellation surfaces as an exception, which
                ' the Catch below turns into False. The count is the driver's affected-row figure,
                ' for example 3 after an UPDATE that changes three rows.
                Dim MyRowsUpdated As Integer = Await MyCMD.ExecuteNonQueryAsync(CT)

                Me.DXstatus.Add(C_Message.Level.xInformation, $"SQL Script Executed and updated {MyRowsUpdated} rows", C_Message.InteractionLevel.TechnicalSilent)
            End Using

        Catch ex As Exception
            ' Logs the full exception text as the detail, so every failure, including
            ' cancellation, ends as False.
            Me.DXstatus.Add(C_Message.Level.xError, "Could not execute ODBC SQL Script", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            ' Closes the connection only if it is still open, on success and failure alike. Each
            ' call therefore leaves the connection closed, and Finally also covers the early
            ' returns above.
            If Me.ODBCConn IsNot Nothing AndAlso Me.ODBCConn.ODBCConn IsNot Nothing AndAlso Me.ODBCConn.ODBCConn.State = ConnectionState.Open Then

                Me.ODBCConn.ODBCConn.Close()

            End If
        End Try
        ' This line is reached only after the ODBC statement has run.
        Return True
    End Function

End Class
