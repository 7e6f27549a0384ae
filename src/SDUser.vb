' Represents a user with direct role keys and team keys, plus a computed CognitoRoleObjects
' string. That property loads each team, adds the user's own roles to the team's roles, loads each
' role and copies its authorizations into compact RoleObject and AuthObject records. It then
' serializes those records with MSerialize. checkauthdetail tests one authorization against an
' object's type, UID, status, action and ownership, and FollowUpDeserialization re-resolves both
' key lists after loading.
Imports System.ComponentModel
Imports System.Security.Policy
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

Public Class SDUser
    Inherits _SSObject
    Public Const ConstObjectType = "User"

    Private _CachedPartitions As List(Of String)

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property ObjectType As String
        Get
            Return ConstObjectType
        End Get
    End Property
    <Browsable(False)>
    <DisplayName("Roles")>
    <JsonInclude>
    Public Property Roles As List(Of SSObjectKey) = New List(Of SSObjectKey)()

    <DisplayName("Status")>
    <JsonIgnore>
    <XmlIgnore>
    Public Property StatusEnum() As EnumGenericStatus
        Get
            Dim result As EnumGenericStatus
            If Not [Enum].TryParse(Status, result) Then result = EnumGenericStatus.Active
            Return result
        End Get
        Set(value As EnumGenericStatus)
            Status = value.ToString
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("Team")>
    <JsonInclude>
    Public Property Teams As List(Of SSObjectKey) = New List(Of SSObjectKey)()

    Public ReadOnly Property CognitoRoleObjects() As String
        Get
            Dim Out As New List(Of RoleObject)

            ' Teams that cannot be loaded are skipped. A user with no teams produces an empty list
            ' even when it has direct roles.
            For Each Team In Teams.ToList
                Dim T As SDTeam = Team.ToSSObjectNonAsync(Of SDTeam)(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
                If T Is Nothing Then Continue For

                ' The user's direct roles are appended to each team's roles, so they repeat under
                ' every team. seqID restarts at 1 for each team: team roles A and B plus direct
                ' role C are numbered 1, 2, 3.
                Dim AllRoles As New List(Of SSObjectKey)(T.Roles)
                Dim seqID As Integer = 0
                If Me.Roles IsNot Nothing Then AllRoles.AddRange(Me.Roles)

                For Each Role In AllRoles.ToList
                    seqID += 1
                    Dim R As CustomerRole = Role.ToSSObjectNonAsync(Of CustomerRole)(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
                    ' If the user's Roles list is Nothing, the loop exits on its first pass, so
                    ' nothing is added for this team.
                    If Me.Roles Is Nothing Then Exit For
                    If R Is Nothing Then Continue For
                    ' Each authorization maps to one AuthObject: P gets partitions, A actions, O
                    ' object type, M ownership, S status and U the UID.
                    Out.Add(New RoleObject With {.I = seqID, .L = R.Authorizations.Select(Function(x) New AuthObject With {.P = x.AllowedPartitions, .A = x.AllowedActions, .O = x.AllowedObjectType, .M = x.AllowedOwnerShip, .S = x.AllowedStatus, .U = x.AllowedObjectUID}).ToList})
                Next
            Next
            Return MSerialize(Out)
        End Get
    End Property
    Public Class RoleObject
        Public Property I As Integer
        Public Property L As List(Of AuthObject) = New List(Of AuthObject)
    End Class

    Public Class AuthObject
        Public Property P As String
        Public Property U As String
        Public Property A As String
        Public Property S As String
        Public Property M As String
        Public Property T As String
        Public Property O As String
    End Class

    Public Overrides Function ToString() As String
        Return String.Format("{0}", Name)
    End Function

    Private Shared Function checkauthdetail(Auth As sdAUthorization, Otype As String, UID As String, Owner As String, Status As String, Action As String) As Boolean
        ' Comma lists become space-separated text padded with spaces, so Contains matches whole
        ' entries only. For example, "Read,Write" becomes " Read Write ", which contains " Write "
        ' but not " Wri ".
        Dim auth1 As String = $" {Replace(Auth.AllowedObjectUID, ",", " ")} "
        Dim auth4 As String = $" {Replace(Auth.AllowedActions, ",", " ")} "
        Dim auth5 As String = $" {Replace(Auth.AllowedStatus, ",", " ")} "
        ' Each test passes on an exact "*" or on a listed value. An empty UID, Status or Action
        ' fails unless that field is "*".
        If (NZ(Auth.AllowedObjectType, "").Trim() = "*" OrElse NZ(Auth.AllowedObjectType, "").Trim() = Otype) Then
            If (NZ(Auth.AllowedObjectUID, "").Trim() = "*" OrElse (Not String.IsNullOrEmpty(UID) AndAlso NZ(auth1, "").Contains($" {UID} "))) Then
                If (NZ(Auth.AllowedStatus, "").Trim() = "*" OrElse (Not String.IsNullOrEmpty(Status) AndAlso NZ(auth5, "").Contains($" {Status} "))) Then
                    If (NZ(Auth.AllowedActions, "").Trim() = "*" OrElse (Not String.IsNullOrEmpty(Action) AndAlso NZ(auth4, "").Contains($" {Action} "))) Then
                        Select Case NZ(Auth.AllowedOwnerShip, "").Trim()
                            Case "*" : Return True
                            ' Owned and NotOwned compare Owner with the current Cognito user name.
                            ' TeamOwned, NotTeamOwned and any other value fall through to the
                            ' final Return False.
                            Case "Owned" : Return Owner = SSAPI.CurrentCognitoUser.Username
                            Case "NotOwned" : Return Owner <> SSAPI.CurrentCognitoUser.Username
                            Case "TeamOwned"
                            Case "NotTeamOwned"
                        End Select
                    End If
                End If
            End If
        End If
        Return False
    End Function
    Public Overrides Sub FollowUpDeserialization()
        Roles = Roles.Select(Function(x) SSObjectKey.GetObjectKey(x, Nothing, Nothing)).ToList()
        Teams = Teams.Select(Function(x) SSObjectKey.GetObjectKey(x, Nothing, Nothing)).ToList()
    End Sub
End Class
