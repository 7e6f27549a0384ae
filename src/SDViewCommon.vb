' Keeps shared customer-selection state (an authorized customer list with fixed placeholder
' entries, plus the current customer) and prompts the user to pick an object key.
' InitializeCustomerList rebuilds ActiveCustomers from the API after an authentication check. It
' then picks CurrentCustomer from the saved last key and returns it, replacing Nothing with a
' placeholder. GetSSObjectFromUserAsync loads keys separately, shows them as a selection prompt
' and maps the chosen text back to a key.
Imports Renci.SshNet

Public Class SDViewCommon


    ''' <summary>
    ''' Placeholder keys with no type or UID, used as list entries and as CurrentCustomer when no
    ''' real customer applies.
    ''' </summary>
    Public Shared Property CustomerNoneAvailable As SSObjectKey = New SSObjectKey With {.KeyName = "<No Customer Available>", .ObjectType = Nothing, .UID = Nothing, .Partition = Nothing, .KeyStatus = Nothing}
    Public Shared Property CustomerNotSelected As SSObjectKey = New SSObjectKey With {.KeyName = "<No Customer Selected>", .ObjectType = Nothing, .UID = Nothing, .Partition = Nothing, .KeyStatus = Nothing}
    ''' <summary>
    ''' Wildcard entry whose fields are all "*", offered only when every returned customer is
    ''' authorized.
    ''' </summary>
    Public Shared Property CustomerAll As SSObjectKey = New SSObjectKey With {.KeyName = "*", .ObjectType = "Org", .UID = "*", .Partition = "*", .KeyStatus = _SSObject.EnumGenericStatus.Active.ToString}
    ''' <summary>
    ''' Cleared and rebuilt on each InitializeCustomerList call, so callers that keep a reference
    ''' see the new contents.
    ''' </summary>
    Public Shared Property ActiveCustomers As List(Of SSObjectKey) = New List(Of SSObjectKey)
    Public Shared Property CurrentCustomer As SSObjectKey

    Public Shared Async Function InitializeCustomerList() As Task(Of SSObjectKey)

        If Await SSAPI.IsAuthenticated = False Then

            SDViewCommon.ActiveCustomers.Clear()
            SDViewCommon.ActiveCustomers.Add(SDViewCommon.CustomerNoneAvailable)
            CurrentCustomer = SDViewCommon.CustomerNoneAvailable

        Else


            ' Requests only keys with status "Active" and type "Org".
            Dim responseKeys As SSAPI.ResponseObjectKeys = Await SSAPI.GetSSObjectKeyListAsync("Active", "Org", "")
            If responseKeys Is Nothing OrElse responseKeys.ListofKeys Is Nothing Then

                SDViewCommon.ActiveCustomers.Clear()
                SDViewCommon.ActiveCustomers.Add(SDViewCommon.CustomerNoneAvailable)
                CurrentCustomer = CustomerNoneAvailable


            Else
                SDViewCommon.ActiveCustomers.Clear()
                ' Keys that fail the local "List,Get" check are dropped, and the rest are sorted
                ' by KeyName.
                SDViewCommon.ActiveCustomers.AddRange(responseKeys.ListofKeys.
                    Where(Function(x) SSAPI.CheckAuthorizationLocal(x, "List,Get")).OrderBy(Function(x) x.KeyName))

                Dim lvcount As Integer = SDViewCommon.ActiveCustomers.Count
                ' The wildcard appears only if nothing was filtered out. For example, 5 returned
                ' and 5 kept adds it, while 5 returned and 4 kept does not.
                If lvcount > 0 AndAlso lvcount = responseKeys.ListofKeys.Count Then
                    SDViewCommon.ActiveCustomers.Add(SDViewCommon.CustomerAll)

                    Dim lastCustomerKey As String = My.Settings.LastCustomerKey
                    ' Falls back to CustomerNotSelected when no entry matches the saved key
                    ' string.
                    SDViewCommon.CurrentCustomer = SDViewCommon.ActiveCustomers.FirstOrDefault(Function(x) x.ToKeyString = My.Settings.LastCustomerKey, SDViewCommon.CustomerNotSelected)

                ElseIf lvcount = 0 Then
                    SDViewCommon.ActiveCustomers.Add(SDViewCommon.CustomerNoneAvailable)
                    CurrentCustomer = SDViewCommon.CustomerNoneAvailable
                ElseIf lvcount = 1 Then
                    ' A single authorized customer is selected automatically.
                    SDViewCommon.CurrentCustomer = SDViewCommon.ActiveCustomers.FirstOrDefault
                Else
                    Dim lastCustomerKey As String = My.Settings.LastCustomerKey
                    ' With no default here, an unmatched saved key leaves CurrentCustomer as
                    ' Nothing, which is handled after the branches.
                    SDViewCommon.CurrentCustomer = SDViewCommon.ActiveCustomers.FirstOrDefault(Function(x) x.ToKeyString = My.Settings.LastCustomerKey)

                End If

                ' Appended after every branch, so with zero authorized keys the list ends up
                ' holding both placeholders.
                SDViewCommon.ActiveCustomers.Add(SDViewCommon.CustomerNotSelected)

            End If


        End If


        If SDViewCommon.CurrentCustomer IsNot Nothing Then
            Return SDViewCommon.CurrentCustomer
        Else

            If SDViewCommon.CurrentCustomer Is Nothing Then
                If SDViewCommon.ActiveCustomers.Count > 0 Then
                    SDViewCommon.CurrentCustomer = SDViewCommon.CustomerNotSelected
                Else
                    SDViewCommon.CurrentCustomer = SDViewCommon.CustomerNoneAvailable
                End If
            End If

            Return SDViewCommon.CurrentCustomer

        End If

    End Function

    Public Shared Async Function GetSSObjectFromUserAsync(Title As String, CollectType As EnumCollectType, Partitions As List(Of String), Statuses As List(Of String), ObjectTypes As List(Of String), OrderBy As EnumOrderBy, DefaultSSobjectKeyString As String) As Task(Of SSObjectKey)
        Dim lvSelected As ISDGenericObject = Nothing
        Dim selectedString As String = ""

        Dim lvDefault As String = DefaultSSobjectKeyString

        Dim stringList As List(Of ISDGenericObject) = New List(Of ISDGenericObject)
        Dim lvsdview As New SDView_Admin

        stringList = Await lvsdview.GetSSObjectKeysAsync(Statuses, False, Partitions, ObjectTypes, Nothing, OrderBy, Nothing)

        ' A Nothing key list ends the prompt before anything is shown.
        If stringList Is Nothing Then Return Nothing
        ' The default is preselected by exact key-string match, and its display text uses the same
        ' "name - UID" form as the options.
        lvSelected = stringList.FirstOrDefault(Function(x) CType(x, SSObjectKey).ToKeyString = lvDefault)
        If lvSelected IsNot Nothing Then selectedString = lvSelected.ToString & " - " & CType(lvSelected, SSObjectKey).UID Else selectedString = Nothing

        Dim lvConst As New BL_USERConstants With {.Caption = If(Title Is Nothing, "Choose SmartData Object", Title), .Value = selectedString, .InputType = BL_USERConstants.EnumInputType.Selection, .Key = "Nothing"}
        ' The options form one comma-separated string, each entry quoted as "name - UID".
        lvConst.ExtraProperties = String.Join(",", stringList.Select(Function(x) """" & (x.ToString & " - " & CType(x, SSObjectKey).UID).Replace("""", """""") & """"))

        ' A False result returns Nothing without a selection.
        Dim lvuserinput As Boolean = Await BL_UserParameterInput.GetInput(Nothing, lvConst, False, Nothing)
        If lvuserinput = False Then Return Nothing

        ' The answer is matched by UID suffix. For example, "Acme - 42" matches the key with UID
        ' "42", and the first match in list order wins.
        lvSelected = stringList.FirstOrDefault(Function(X) NZ(lvConst._RunTimeValue, "").EndsWith(CType(X, SSObjectKey).UID))

        If lvSelected Is Nothing Then Return Nothing Else Return CType(lvSelected, SSObjectKey)

    End Function


End Class
