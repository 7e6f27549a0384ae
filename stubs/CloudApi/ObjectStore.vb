' Part of the stand-in for the program's cloud API: the object table. Each object is kept by its
' partition key (PK, "P1#P2") and sort key (SK, "Type#UID") as one JSON file,
' <data>/objects/<PK>/<SK>.json, holding the object as the program sent it plus PK and SK.
Imports System.IO
Imports System.Text
Imports System.Text.Json.Nodes

Public Class ObjectStore

    Public Const ConditionalFailure As String = "The conditional request failed"

    Private ReadOnly Folder As String
    Private ReadOnly Gate As New Object

    Public Sub New(dataFolder As String)
        Folder = Path.Combine(dataFolder, "objects")
        Directory.CreateDirectory(Folder)
    End Sub

    Public Enum WriteResult
        OK
        ConditionFailed
    End Enum

    ''' <summary>
    ''' A key part as a file or folder name: letters, digits, '-', '_' and '#' stay, every other
    ''' character becomes %XX (UTF-8), so no name can climb out of the data folder.
    ''' </summary>
    Public Shared Function FileName(part As String) As String
        Dim sb As New StringBuilder
        For Each b As Byte In Encoding.UTF8.GetBytes(part)
            Dim c = ChrW(b)
            If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "-"c OrElse c = "_"c OrElse c = "#"c Then
                sb.Append(c)
            Else
                sb.Append("%"c).Append(b.ToString("X2"))
            End If
        Next
        Return sb.ToString()
    End Function

    Public Shared Function FromFileName(name As String) As String
        Return Uri.UnescapeDataString(name)
    End Function

    Private Function ItemPath(pk As String, sk As String) As String
        Return Path.Combine(Folder, FileName(pk), FileName(sk) & ".json")
    End Function

    Public Function GetItem(pk As String, sk As String) As JsonObject
        SyncLock Gate
            Return ReadItem(ItemPath(pk, sk))
        End SyncLock
    End Function

    Private Shared Function ReadItem(file As String) As JsonObject
        If Not IO.File.Exists(file) Then Return Nothing
        Return TryCast(JsonNode.Parse(IO.File.ReadAllText(file, Encoding.UTF8)), JsonObject)
    End Function

    Public Function AllItems() As List(Of JsonObject)
        Dim result As New List(Of JsonObject)
        SyncLock Gate
            For Each file In Directory.GetFiles(Folder, "*.json", SearchOption.AllDirectories).OrderBy(Function(x) x, StringComparer.Ordinal)
                Dim item = ReadItem(file)
                If item IsNot Nothing Then result.Add(item)
            Next
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Writes the item without any check; PK and SK are set from the key.
    ''' </summary>
    Public Sub PutItem(pk As String, sk As String, item As JsonObject)
        SyncLock Gate
            WriteItem(pk, sk, item)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Changes a stored item in place; Nothing when there is no such item.
    ''' </summary>
    Public Function UpdateItem(pk As String, sk As String, change As Action(Of JsonObject)) As JsonObject
        SyncLock Gate
            Dim item = ReadItem(ItemPath(pk, sk))
            If item Is Nothing Then Return Nothing
            change(item)
            WriteItem(pk, sk, item)
            Return item
        End SyncLock
    End Function

    Private Sub WriteItem(pk As String, sk As String, item As JsonObject)
        item("PK") = JsonValue.Create(pk)
        item("SK") = JsonValue.Create(sk)
        Dim file = ItemPath(pk, sk)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim temp = file & ".tmp"
        IO.File.WriteAllText(temp, ToIndentedJson(item), New UTF8Encoding(False))
        If IO.File.Exists(file) Then IO.File.Delete(file)
        IO.File.Move(temp, file)
    End Sub

    ''' <summary>
    ''' True when the LastModifiedCached header names the stored version: both times parse and
    ''' denote the same instant (or, if either does not parse, the texts are equal).
    ''' </summary>
    Private Shared Function MatchesCached(existing As JsonObject, cached As String) As Boolean
        If existing Is Nothing Then Return False
        Dim stored = GetText(existing, "LastModifiedAt")
        Dim a, b As DateTimeOffset
        If TryParseDate(cached, a) AndAlso TryParseDate(stored, b) Then Return a.UtcTicks = b.UtcTicks
        Return String.Equals(cached, stored, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Saves the object sent by the program. LastModifiedCached "new" (or none) writes without a
    ''' check; any other value must name the stored version's LastModifiedAt. The object keeps the
    ''' LastModifiedAt it was sent with, because the program remembers that time as the version it
    ''' saved and sends it back on its next save; the server's time is used when none was sent.
    ''' LastModifiedBy is the signed-in user; Owner is the signed-in user for a new object; an
    ''' existing one keeps the Owner sent (the program lets it be edited), else the stored one.
    ''' </summary>
    Public Function Save(pk As String, sk As String, body As JsonObject, cached As String, user As String, ByRef saved As JsonObject) As WriteResult
        SyncLock Gate
            Dim existing = ReadItem(ItemPath(pk, sk))
            If Not String.IsNullOrEmpty(cached) AndAlso Not String.Equals(cached, "new", StringComparison.OrdinalIgnoreCase) Then
                If Not MatchesCached(existing, cached) Then Return WriteResult.ConditionFailed
            End If
            Dim sentAt As DateTimeOffset
            If Not TryParseDate(GetText(body, "LastModifiedAt"), sentAt) Then SetText(body, "LastModifiedAt", NowText())
            SetText(body, "LastModifiedBy", user)
            If existing Is Nothing Then
                SetText(body, "Owner", user)
            ElseIf String.IsNullOrEmpty(GetText(body, "Owner")) Then
                SetText(body, "Owner", GetText(existing, "Owner"))
            End If
            WriteItem(pk, sk, body)
            saved = body
            Return WriteResult.OK
        End SyncLock
    End Function

    ''' <summary>
    ''' Deletes the object. LastModifiedCached "delete" (or none) deletes without a check (a
    ''' missing object is then no error); any other value must name the stored version.
    ''' </summary>
    Public Function Delete(pk As String, sk As String, cached As String) As WriteResult
        SyncLock Gate
            Dim file = ItemPath(pk, sk)
            If Not String.IsNullOrEmpty(cached) AndAlso Not String.Equals(cached, "delete", StringComparison.OrdinalIgnoreCase) Then
                If Not MatchesCached(ReadItem(file), cached) Then Return WriteResult.ConditionFailed
            End If
            If IO.File.Exists(file) Then IO.File.Delete(file)
            Dim folderOfPartition = Path.GetDirectoryName(file)
            If Directory.Exists(folderOfPartition) AndAlso Not Directory.EnumerateFileSystemEntries(folderOfPartition).Any() Then Directory.Delete(folderOfPartition)
            Return WriteResult.OK
        End SyncLock
    End Function

    ''' <summary>
    ''' The short form of an item that key lists and /check answer with: the names the program's
    ''' SSObjectKeyRef reads (PK, SK, name, status, lastModifiedAt, owner, referencedObjects).
    ''' </summary>
    Public Shared Function KeyRef(item As JsonObject) As JsonObject
        Dim lastModified = GetText(item, "LastModifiedAt")
        Dim parsed As DateTimeOffset
        ' SSObjectKeyRef.lastModifiedAt is a Date, so it must always be a date.
        If Not TryParseDate(lastModified, parsed) Then lastModified = "0001-01-01T00:00:00"
        Dim references = TryCast(GetNode(item, "ReferencedObjects"), JsonObject)
        Return New JsonObject From {
            {"PK", JsonValue.Create(GetText(item, "PK"))},
            {"SK", JsonValue.Create(GetText(item, "SK"))},
            {"name", JsonValue.Create(GetText(item, "Name"))},
            {"status", JsonValue.Create(GetText(item, "Status"))},
            {"lastModifiedAt", JsonValue.Create(lastModified)},
            {"owner", JsonValue.Create(GetText(item, "Owner"))},
            {"referencedObjects", If(references Is Nothing, Nothing, references.DeepClone())}
        }
    End Function

End Class
