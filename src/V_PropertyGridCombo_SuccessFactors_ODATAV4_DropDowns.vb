' Supplies the drop-down suggestions a property grid shows for a SuccessFactors OData table
' object, choosing the list by the name of the property being edited. Fixed lists cover host
' names, path prefixes, user and resource types, and example URIs. The Entity list instead comes
' from a Shared cache that InitializeValuesAsync fills by calling the object's GetListOfTables
' under a per-object lock. Until that call has stored a list, and whenever the object has no
' connection, Entity offers only the placeholder. The lists are suggestions rather than a closed
' set, so typed text is still accepted.
Imports System.ComponentModel
Imports System.Threading
Public Class V_PropertyGridCombo_SuccessFactors_ODATAV4_DropDowns
    Inherits StringConverter

    ''' <summary>
    ''' Host names offered for SuccessFactorsURL; the first entry is a #JSON/#DX expression kept as
    ''' text rather than a host name.
    ''' </summary>
    Private DataCenters As List(Of String) = New List(Of String) From {"#JSON(#DX(Connection),APIDataCenter)",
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
                                          "api18.sapsf.com"}

    Private Entities As List(Of String) = New List(Of String) From {"User",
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
                                          "PerPersonal"}

    ''' <summary>
    ''' Suggestions for the URI property, mixing bare query parameters with entity names and sample
    ''' queries, all added as plain text.
    ''' </summary>
    Private Examples As List(Of String) = New List(Of String) From {"fromDate=1900-01-01",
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
                                                                        "Picklist("}

    ''' <summary>
    ''' Path prefixes offered for the Preface property, one OData v2 path and one learning OData v4
    ''' path.
    ''' </summary>
    Private Prefaces As List(Of String) = New List(Of String) From {"/odata/v2/",
                                                                   "/learning/public-api/odatav4/"}

    Private UserTypes As List(Of String) = New List(Of String) From {"admin",
                                                                             "user"}

    Private ResourceTypes As List(Of String) = New List(Of String) From {"learning_public_api",
                                                                             "learning_public_api"}

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' False leaves the list open, so typed text such as an Entity pattern like "Emp*" is kept
    ''' rather than rejected.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        Return False
    End Function

    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection

        ' The placeholder is always the first entry, so every property gets at least one value
        ' even when nothing is added or an error is caught.
        Dim ReturnValues As New List(Of String) From {"<No metadata accessed yet>"}
        Try
            ' The list is chosen by the edited property's name; a name not matched below gets only
            ' the placeholder.
            Select Case context.PropertyDescriptor.Name
                Case "SuccessFactorsURL"
                    ReturnValues.AddRange(DataCenters)
                Case "Preface"
                    ReturnValues.AddRange(Prefaces)
                Case "UserType"
                    ReturnValues.AddRange(UserTypes)
                Case "ResourceType"
                    ReturnValues.AddRange(ResourceTypes)
                Case "URI"
                    ReturnValues.AddRange(Examples)
                Case "Entity"
                    ' DirectCast throws if the edited object is not a BLT_SuccessFactors_ODATAV4,
                    ' and that exception lands in the Catch below.
                    Dim TheItem As BLT_SuccessFactors_ODATAV4 = DirectCast(context.Instance, BLT_SuccessFactors_ODATAV4)
                    ' With no connection, or no list cached yet by InitializeValuesAsync, only the
                    ' placeholder is returned.
                    If TheItem.GenericConnection Is Nothing Then Return New TypeConverter.StandardValuesCollection(ReturnValues)
                    If _cachedValues Is Nothing Then Return New TypeConverter.StandardValuesCollection(ReturnValues)
                    ' The resolved Entity text acts as a case-insensitive pattern. "*job*" keeps
                    ' names containing JOB, and a lone "*" keeps everything. A single star at
                    ' either end keeps names starting with the remaining text, so both "Emp*" and
                    ' "*Emp" keep EmpJob but not PerPerson. Text with no star shows the whole
                    ' cache.
                    Select Case True
                        Case DXC.NZ(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly), "").StartsWith("*") And DXC.NZ(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly), "").EndsWith("*")
                            ReturnValues.AddRange(_cachedValues.Where(Function(x) UCase(x).Contains(UCase(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly).Trim("*".ToCharArray())))).ToList)
                        Case DXC.NZ(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly), "").StartsWith("*")
                            ReturnValues.AddRange(_cachedValues.Where(Function(x) UCase(x).StartsWith(UCase(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly).TrimStart("*".ToCharArray())))).ToList)
                        Case DXC.NZ(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly), "").EndsWith("*")
                            ReturnValues.AddRange(_cachedValues.Where(Function(x) UCase(x).StartsWith(UCase(TheItem.DXCP(TheItem.Entity, DXStatement.ResolutionDepth.DXStatementsOnly).TrimEnd("*".ToCharArray())))).ToList)
                        Case Else
                            ReturnValues.AddRange(_cachedValues)
                    End Select
            End Select

        Catch ex As Exception
            ' Any error is shown in a message box, and the values gathered so far (at least the
            ' placeholder) are still returned.
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try
        Return New TypeConverter.StandardValuesCollection(ReturnValues)
    End Function

    ''' <summary>
    ''' Shared by every converter instance, so the cache holds one list for whichever object last
    ''' loaded it, not one list per object.
    ''' </summary>
    Private Shared _cachedValues As List(Of String)
    ''' <summary>
    ''' The connection's ConfigLastChanged value as read on the most recent call to
    ''' InitializeValuesAsync.
    ''' </summary>
    Private Shared LastConnectionChange As DateTime
    ''' <summary>
    ''' Fills the Shared cache that GetStandardValues reads for Entity. DXObject must be a
    ''' BLT_SuccessFactors_ODATAV4 with GenericConnection set, because both are read before any lock
    ''' is taken; otherwise the cast or the member access throws.
    ''' </summary>
    Public Shared Async Function InitializeValuesAsync(ByVal DXObject As _BL_GENERICITem_BaseClass) As Task
        If _cachedValues IsNot Nothing And LastConnectionChange = DirectCast(DXObject, BLT_SuccessFactors_ODATAV4).GenericConnection.ConfigLastChanged Then

        End If
        ' Recorded on every call, before the lock is tried.
        LastConnectionChange = DirectCast(DXObject, BLT_SuccessFactors_ODATAV4).GenericConnection.ConfigLastChanged
        Dim kr As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
        ' The lock is keyed on DXObject with the current task id, or Guid.Empty when
        ' GetCurrentTaskId gives Nothing. When TryAcquire fails, the cache is left as it was and
        ' nothing is loaded.
        If LockManagement._locks.TryAcquire(DXObject, kr, If(TaskContext.GetCurrentTaskId, Guid.Empty)) Then
            Try
                Dim cts = New CancellationTokenSource()
                _cachedValues = Await DirectCast(DXObject, BLT_SuccessFactors_ODATAV4).GetListOfTables(cts.Token)
            Finally
                ' Disposing in Finally frees the lock even when GetListOfTables throws; that
                ' exception still reaches the awaiting caller and the previous cache stays.
                kr.Dispose()
            End Try
        End If

    End Function

End Class
