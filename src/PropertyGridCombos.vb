''' <summary>
''' Supplies the dropdown values that a property grid shows for SuccessFactors OData settings and
''' for file-name settings. In both cases the user may still type a value that is not in the list.
''' The first converter picks a fixed list based on the name of the property being edited. For
''' "Entity" it instead filters a shared cache of table names, and InitializeValuesAsync must fill
''' that cache first, or the list stays empty. The second converter opens a file dialog whenever its
''' list is requested and returns only the chosen file.
''' </summary>
Public Class V_PropertyGridCombo_SuccessFactors_ODATA_DropDowns
    Inherits System.ComponentModel.StringConverter

    ''' <summary>
    ''' Options for the SuccessFactorsURL property, shown in this order. The first entry is a text
    ''' expression rather than a host name.
    ''' </summary>
    Private DataCenters As List(Of String) = New List(Of String) From {
        "#JSON(#DX(Connection),APIDataCenter)",
        "api2.successfactors.eu",
        "apisalesdemo2.successfactors.eu",
        "api2preview.sapsf.eu",
        "api4.successfactors.com",
        "apisalesdemo4.successfactors.com",
        "api4preview.sapsf.com",
        "api5.successfactors.eu",
        "api8.successfactors.com",
        "apisalesdemo8.successfactors.com",
        "api8preview.sapsf.com",
        "api10.successfactors.com",
        "api10preview.sapsf.com",
        "api012.successfactors.eu",
        "apirot.successfactors.eu",
        "api12preview.sapsf.eu",
        "api15.sapsf.cn",
        "api16.sapsf.eu",
        "api17preview.sapsf.com",
        "api17.sapsf.com",
        "api18preview.sapsf.com",
        "api18.sapsf.com"
    }

    Private Entities As List(Of String) = New List(Of String) From {
        "User",
        "EmpJob",
        "PerPerson",
        "PerNationalId",
        "EmployeeTime",
        "EmpPayCompRecurring",
        "EmpPayCompNonRecurring",
        "PerEmergencyContacts",
        "PerEmail",
        "EmpCompensation",
        "PerPhone",
        "EmpJobRelationships",
        "EmpEmployment",
        "EmpEmploymentTermination",
        "PerGlobalInfoUSA",
        "PerPersonal"
    }

    Private Examples As List(Of String) = New List(Of String) From {
        "fromDate=1900-01-01",
        "toDate=2050-12-31",
        "paging=cursor",
        "User",
        "User?$select=userId,lastName,firstName",
        "User?$filter=tolower(username) like 'a%'",
        "EmpJob",
        "EmpJob?$filter=userId eq '12345678'",
        "EmpJob?$filter=userId eq '12345678'&fromDate=1900-01-01&toDate=2100-01-01",
        "PerPerson",
        "PerPerson?$filter=personIdExternal eq '12345678'",
        "PerNationalId",
        "EmpPayCompRecurring",
        "EmpPayCompRecurring?$filter=startDate eq datetime'2016-01-03T00:00:00'",
        "EmpPayCompRecurring?$filter=startDate eq datetime'2016-02-28T00:00:00'&$top=2000&$skip=2000",
        "PerPhone",
        "PerPhone?$orderby=phoneType asc",
        "Division?$filter=name like 'G%'&$select=name",
        "Entity",
        "Entity('User')&format=json",
        "Picklist("
    }

    Private Prefaces As List(Of String) = New List(Of String) From {
        "/odata/v2/",
        "/learning/public-api/odatav4/"
    }

    Private UserTypes As List(Of String) = New List(Of String) From {
        "admin",
        "user"
    }

    Private ResourceTypes As List(Of String) = New List(Of String) From {
        "learning_public_api",
        "learning_public_api"
    }

    ''' <summary>
    ''' Shared by every instance of this converter. Nothing means the table list was never loaded or
    ''' the last load failed, and in either case the Entity dropdown comes back empty.
    ''' </summary>
    Private Shared _cachedValues As List(Of String)
    ''' <summary>
    ''' Holds the connection's ConfigLastChanged value from the last InitializeValuesAsync call, so
    ''' the next call can tell whether the connection changed since then.
    ''' </summary>
    Private Shared LastConnectionChange As Date

    Public Overrides Function GetStandardValuesSupported(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetStandardValuesExclusive(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return False   ' false means combo box is editable; true means it is not editable
    End Function

    ''' <summary>
    ''' The list is chosen by the edited property's name, and any name not handled below gives an
    ''' empty list. An exception, such as a context without a PropertyDescriptor, is shown to the
    ''' user, and whatever was gathered so far is still returned.
    ''' </summary>
    Public Overrides Function GetStandardValues(context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
        Dim MyList As List(Of String) = New List(Of String)
        Try

            Select Case context.PropertyDescriptor.Name
                Case "SuccessFactorsURL"
                    MyList.AddRange(DataCenters)
                Case "Preface"
                    MyList.AddRange(Prefaces)
                Case "UserType"
                    MyList.AddRange(UserTypes)
                Case "ResourceType"
                    MyList.AddRange(ResourceTypes)
                Case "URI"
                    MyList.AddRange(Examples)

                Case "Entity"
                    ' If the edited object is not a BLT_SuccessFactors_ODATA this cast throws, and
                    ' the Catch below shows the message.
                    Dim TheItem = CType(context.Instance, BLT_SuccessFactors_ODATA)
                    '** Get and Cache all Entities Across the Tenant
                    If TheItem.GenericConnection Is Nothing Then Return New System.ComponentModel.TypeConverter.StandardValuesCollection(MyList)
                    ' No load is started from here. Until InitializeValuesAsync has succeeded, the
                    ' Entity list stays empty.
                    If _cachedValues Is Nothing Then Return New System.ComponentModel.TypeConverter.StandardValuesCollection(MyList)

                    ' The cases are tested top to bottom, so the two-asterisk case must stay
                    ' first, or "*Job*" would fall into the leading-asterisk case. All matches
                    ' ignore case. "*job*" keeps names containing "JOB", such as EmpJob and
                    ' EmpJobRelationships. "*Job" keeps only names ending in it, such as EmpJob.
                    ' "Emp*" keeps names starting with "EMP". A lone "*" trims to an empty string,
                    ' which every name contains, so the whole cache is listed.
                    Select Case True
                        Case NZ(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "").StartsWith("*") And NZ(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "").EndsWith("*")
                            MyList.AddRange(_cachedValues.Where(Function(x) UCase(x).Contains(UCase(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing).Trim("*".ToCharArray())))).ToList)
                        Case NZ(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "").StartsWith("*")
                            MyList.AddRange(_cachedValues.Where(Function(x) UCase(x).EndsWith(UCase(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing).TrimStart("*".ToCharArray())))).ToList)
                        Case NZ(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "").EndsWith("*")
                            MyList.AddRange(_cachedValues.Where(Function(x) UCase(x).StartsWith(UCase(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing).TrimEnd("*".ToCharArray())))).ToList)
                        ' With no asterisk, or when the Entity value is Nothing (NZ turns it into
                        ' an empty string), the full cached list is offered.
                        Case Else
                            MyList.AddRange(_cachedValues)
                    End Select


            End Select

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Return New System.ComponentModel.TypeConverter.StandardValuesCollection(MyList)

    End Function

    ''' <summary>
    ''' The list is reloaded unless it is already cached and the connection's ConfigLastChanged
    ''' still equals the stored value. With no connection, it is always reloaded. The casts before
    ''' the Try throw straight to the caller if DXObject is not a BLT_SuccessFactors_ODATA.
    ''' </summary>
    Public Shared Async Function InitializeValuesAsync(DXObject As _BL_GENERICITem_BaseClass, CT As Threading.CancellationToken) As Task

        Dim connectionChanged As Boolean = True

        If CType(DXObject, BLT_SuccessFactors_ODATA).GenericConnection IsNot Nothing Then
            If _cachedValues IsNot Nothing And LastConnectionChange = CType(DXObject, BLT_SuccessFactors_ODATA).GenericConnection.ConfigLastChanged Then connectionChanged = False
            ' The timestamp is stored before the load. If the load then fails, the cache becomes
            ' Nothing, so the next call still reloads.
            LastConnectionChange = CType(DXObject, BLT_SuccessFactors_ODATA).GenericConnection.ConfigLastChanged
        End If

        If connectionChanged Then
            Try
                ' A failure or a cancellation through CT raises an exception here. The Catch
                ' clears the cache, which leaves the Entity dropdown empty rather than stale.
                _cachedValues = Await CType(DXObject, BLT_SuccessFactors_ODATA).GetListOfTables(CT)
            Catch ex As Exception
                _cachedValues = Nothing
            End Try
        End If

    End Function

End Class

''' <summary>
''' Opening this dropdown shows a file dialog instead of a list. The returned list holds the
''' chosen file, if any.
''' </summary>
Public Class V_PropertyGridCombo_TextFiles
    Inherits System.ComponentModel.StringConverter

    Const ConstFileNamePrefix = "<...> "

    Public Overrides Function GetStandardValuesSupported(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetStandardValuesExclusive(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return False   ' false means combo box is editable; true means it is not editable
    End Function

    ''' <summary>
    ''' Each request for the list opens the dialog again, and the dialog starts from the file name
    ''' currently set on the object.
    ''' </summary>
    Public Overrides Function GetStandardValues(context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection

        Dim MyList As List(Of String) = New List(Of String)

        Try
            Dim FileNameFromObject As String
            ' Only these three item types get a dialog. Any other object returns an empty list
            ' without prompting the user.
            Select Case True
                Case TypeOf context.Instance Is BLT_Text
                    FileNameFromObject = CType(context.Instance, BLT_Text).FileName
                Case TypeOf context.Instance Is BLT_Excel
                    FileNameFromObject = CType(context.Instance, BLT_Excel).ExcelFileName
                Case TypeOf context.Instance Is BLT_XML
                    FileNameFromObject = CType(context.Instance, BLT_XML).FileName
                Case Else
                    Return New System.ComponentModel.TypeConverter.StandardValuesCollection(MyList)
            End Select


            ' The object name passed to the dialog comes from the shared base class. If the
            ' instance does not derive from it, the cast throws and the error is logged below.
            Dim TheItem As _BL_GENERICITem_BaseClass = CType(context.Instance, _BL_GENERICITem_BaseClass)

            Dim FileName As String = V_File_Utility.OpenFileName(TheItem.ObjectName, "All Files (*.*)|*.*", FileNameFromObject)
            ' An empty or Nothing result adds no entry, so the returned list is empty.
            If Not String.IsNullOrEmpty(FileName) Then MyList.Add(FileName)

            Return New System.ComponentModel.TypeConverter.StandardValuesCollection(MyList)
        Catch ex As Exception
            ' The error is logged to the script status at a silent technical level, not shown in a
            ' message box, and an empty list is still returned.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to get list of files ", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try

        Return New System.ComponentModel.TypeConverter.StandardValuesCollection(MyList)

    End Function


End Class
