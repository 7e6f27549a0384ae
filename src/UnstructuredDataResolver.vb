Option Explicit On
Imports System.Data
Imports System.Linq.Expressions
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Xml
Public Class UnstructuredDataResolver
    ''' <summary>
    ''' Appended by AddChildren to a key when a field has the same name as the object that holds it,
    ''' so the key still differs from the table path.
    ''' </summary>
    Public Const IdenticalTableAndFieldNameIdentifier As String = "@DX@"

    Public Shared Function JsonArrayToListOfDictionaries(jsonArray As System.Text.Json.Nodes.JsonArray) As List(Of Dictionary(Of String, Object))
        Dim result As New List(Of Dictionary(Of String, Object))

        Try
            For Each j As System.Text.Json.Nodes.JsonNode In jsonArray
                ' AsObject throws if an element is not a JSON object, so the input must be an
                ' array of objects.
                Dim jObject As System.Text.Json.Nodes.JsonObject = j.AsObject
                Dim filteredProp = jObject.SkipWhile(Function(x) x.Key = "__metadata")
                ' Values stay as JsonNode instances, which ResolveStructure handles in its
                ' Nodes.JsonArray, Nodes.JsonObject and non-collection branches.
                Dim jDictionary As Dictionary(Of String, Object) = filteredProp.ToDictionary(Function(x) x.Key, Function(x) CObj(x.Value))
                result.Add(jDictionary)
            Next
        Catch
            Throw
        End Try
        Return result
    End Function
    Public Shared Function ConvertJsonToDataTable(Json As String) As DataTable
        ConvertJsonToDataTable = Nothing
        Dim JsonString As String = Json
        Dim txtXML As String
        Dim xmlNoExtraNSs As New Xml.XmlDocument
        'Convert JSON into XElement
        txtXML = JsonToXmlConverter.ConvertJsonToXml(JsonString, "Entry")
        'Load into a NEW DataSet
        Using dsResult = New DataSet
            'Read into a new xml document
            xmlNoExtraNSs.LoadXml(txtXML.ToString)
            'Read the XML "sheets" into correlating DataTables
            Using xr As XmlNodeReader = New XmlNodeReader(xmlNoExtraNSs)
                ' ReadXml infers a table for each nested element, linked by relations and
                ' generated "<table>_Id" columns. Those columns are removed again below.
                dsResult.ReadXml(xr)
            End Using
            xmlNoExtraNSs = Nothing
            ''de-normalize parent-child reltionships for performance
            Dim dtblMainTable As DataTable = DenormalizeRelationships(dsResult, "Item")
            ' There is no "Item" table when the response has no entries. The function then returns
            ' Nothing.
            If dtblMainTable Is Nothing Then
            Else
                ' Nulls and repeated values must be accepted once nested rows have been merged
                ' into this table.
                dtblMainTable.Constraints.Clear()
                dtblMainTable.PrimaryKey = Nothing
                For Each col As DataColumn In dtblMainTable.Columns
                    col.AllowDBNull = True
                Next
                ' Columns are removed from the copy while the loop walks the original. Removing
                ' from the collection being enumerated would throw.
                ConvertJsonToDataTable = dtblMainTable.Copy
                For Each col As DataColumn In dtblMainTable.Columns
                    ' Matched case-insensitively through ToUpper.
                    Select Case col.ColumnName.ToUpper
                        Case "ITEM_ID", "ENTRIES_ID", "__METADATA/URI", "__METADATA/TYPE"
                            ConvertJsonToDataTable.Columns.Remove(col.ColumnName)
                        Case Else
                    End Select
                Next
            End If

        End Using
    End Function
    Public Shared Function JoinTwoDataTablesOnOneColumn(dtblLeft As DataTable, dtblRight As DataTable, colToJoinOn As String) As DataTable
        ' This is the caller's table, not a clone. Its key column is renamed here and restored
        ' further down.
        Dim dtblRightCloneToProjectOnLeft As DataTable = dtblRight
        Dim colNameToJoinOn As String = colToJoinOn

        ' Renamed so the right key column does not collide with the left one in dtblMerged.
        Dim colNameToJoinOnFor2 As String = colToJoinOn & "_2" ' Intentional column name change to allow data to be transferred ahead of OveridingSchemeForDataTable identify columns that do not exist in the source or destination
        If dtblRightCloneToProjectOnLeft.Columns.Contains(colNameToJoinOn) Then
            dtblRightCloneToProjectOnLeft.Columns(colNameToJoinOn).ColumnName = colNameToJoinOnFor2
        End If
        Dim dtblMerged = dtblLeft.Clone()

        dtblMerged.Columns.AddRange(
             (From dc As DataColumn In dtblRightCloneToProjectOnLeft.Columns
             Select New DataColumn(dc.ColumnName, dc.DataType, dc.Expression, dc.ColumnMapping)).
             Where(Function(dc) Not dtblMerged.Columns.Contains(dc.ColumnName)).Select(
                         Function(dc) dc).ToArray() ' Add columns For the ON clause
         )
        ' Include rows from the left table and those matching the right
        If Not dtblLeft.Columns.Contains(colNameToJoinOn) OrElse (Not dtblRightCloneToProjectOnLeft.Columns.Contains(colNameToJoinOn) AndAlso Not dtblRightCloneToProjectOnLeft.Columns.Contains(colNameToJoinOnFor2)) Then
            If Not dtblMerged.Columns.Contains(colNameToJoinOn) Then dtblMerged.Columns.Add(colNameToJoinOn)
            If dtblRightCloneToProjectOnLeft.Columns.Contains(colNameToJoinOnFor2) Then dtblRightCloneToProjectOnLeft.Columns(colNameToJoinOnFor2).ColumnName = colNameToJoinOn
            Return dtblMerged
        End If
        ' Group Join with DefaultIfEmpty gives a left outer join. A left row with no match is
        ' padded with a blank right row. A left row with 3 matches gives 3 rows. Keys are compared
        ' as boxed objects, so an Integer 1 does not match a Long 1.
        For Each resultRow In From rowLeft In dtblLeft.AsEnumerable
                   Group Join rowRight In dtblRightCloneToProjectOnLeft.AsEnumerable
                       On rowLeft(colNameToJoinOn) Equals rowRight(colNameToJoinOnFor2)
                       Into gj = Group
                   From subRight In gj.DefaultIfEmpty()
                   Select rowLeft.ItemArray.Concat(
                       If(subRight Is Nothing, dtblRightCloneToProjectOnLeft.NewRow().ItemArray, subRight.ItemArray).Where(Function(v, i) Not dtblLeft.Columns.Contains(dtblRightCloneToProjectOnLeft.Columns(i).ColumnName))
                   ).ToArray()
            ' Add column values from the left and right To de result
            dtblMerged.Rows.Add(resultRow)
        Next
        ' Any number Of additional joins can Or should be added Each with its specific renames...
        dtblRightCloneToProjectOnLeft.Columns(colNameToJoinOnFor2).ColumnName = colNameToJoinOn
        ' Only the left table's key column remains in the result.
        dtblMerged.Columns.Remove(colNameToJoinOnFor2)

        Return dtblMerged
    End Function

    ''' <summary>
    ''' Returns MyDataSet's own main table, widened in place, or Nothing when it is absent.
    ''' </summary>
    Public Shared Function DenormalizeRelationships(MyDataSet As DataSet, MainTableName As String) As DataTable
        DenormalizeRelationships = Nothing
        Dim tempDS As DataSet = Nothing
        Try
            Dim ParentRelationships As New List(Of DataRelation)

            ''Capture the Main table's relationships
            tempDS = MyDataSet.Clone
            Dim tempMainTable As DataTable = MyDataSet.Tables(MainTableName)
            If tempMainTable Is Nothing Then
                'Only in the event of no data being returned by the server
                Return Nothing
            End If
            For Each rel As DataRelation In tempDS.Tables(MainTableName).ChildRelations
                ' A self-relation would recurse without end.
                If rel.ChildTable.Equals(rel.ParentTable) Then Continue For
                If rel.ChildTable.TableName.Contains("__metadata") Or rel.ParentTable.TableName.Contains("__metadata") Then
                    'Skip any interface meta data
                Else
                    RecursiveResolveRelationship(MyDataSet, rel)
                End If
            Next
            Return tempMainTable
        Catch
            Throw
        Finally
            If tempDS IsNot Nothing Then tempDS.Dispose()
        End Try
    End Function

    Public Shared Sub RecursiveResolveRelationship(MD As DataSet, RelationShipToResolve As DataRelation)
        ' Depth first: grandchildren are merged into a child before the child is merged into its
        ' parent, so the deepest columns reach the main table.
        For Each rel As DataRelation In RelationShipToResolve.ChildTable.ChildRelations
            'Skip meta data
            If rel.ChildTable.TableName.Contains("__metadata") Or rel.ParentTable.TableName.Contains("__metadata") Then Continue For
            If rel.ChildTable.Equals(rel.ParentTable) Then Continue For
            'Flatten lower tables first
            'Do Not call analysis flow as the functions below Do that recursively withing the collection of the table's struture
            'Likewise Do Not Look thrugh this table's columms for nested child nodes becuse the proceeding calls in this recursive process will have done that too
            RecursiveResolveRelationship(MD, rel)
        Next
        'Flatten the structure after all lower sub-tables and their relationhships have been flattened
        DenormalizeColumns(MD, RelationShipToResolve)
    End Sub

    Private Shared Sub DenormalizeColumns(MD As DataSet, relationship As DataRelation)
        ' parentTablename holds the relation's child table, and mainTableName holds its parent.
        Dim parentTablename As String = relationship.ChildTable.TableName
        Dim mainTableName As String = relationship.ParentTable.TableName
        Dim parentDT As DataTable = MD.Tables(parentTablename)
        Dim mainDT As DataTable = MD.Tables(mainTableName)
        Try
            For Each ChildColumnSectionInParentTable As DataColumn In parentDT.Columns
                ' Key columns keep their names so Merge can line them up with the parent's key.
                ' Every other column is prefixed with its table path, e.g. "city" in table
                ' "address" becomes "address/city".
                If relationship.ChildColumns.Contains(relationship.ChildTable.Columns.Item(ChildColumnSectionInParentTable.ColumnName)) Then
                    parentDT.PrimaryKey.Append(ChildColumnSectionInParentTable)
                Else
                    ChildColumnSectionInParentTable.ColumnName = parentTablename & "/" & ChildColumnSectionInParentTable.ColumnName
                End If
            Next
        Catch ex As Exception
            Throw New Exception("Unable to add columns with nested data for " & parentTablename, ex)
        End Try
        Try
            ' AddWithKey adds the prefixed columns that are missing from mainDT before the rows
            ' are merged.
            mainDT.Merge(parentDT, False, MissingSchemaAction.AddWithKey)
        Catch ex As Exception
            Throw New Exception("Unable to resolve nested data for " & parentTablename, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each element yields one row of its scalar fields. If it holds expanded arrays, it yields one
    ''' row per combined array row instead, with the element's own fields copied into each.
    ''' </summary>
    Public Shared Function ResolveArray(TopKey As String, ArrayToResolve As List(Of Dictionary(Of String, Object)), FastTableStructure As Dictionary(Of String, BLF_Field)) As List(Of Dictionary(Of String, Object))
        ' When a key has resolved to an array obect, the client, ArrayToResolve is raised to this object
        ' When a array has been resolved from the initial key to the first array, the child arrays become objects and are resolved to arrays here
        Try
            Dim ChildArray As New List(Of Dictionary(Of String, Object))
            Dim ResolvedArray As New List(Of Dictionary(Of String, Object))
            For Each arrayParentObject As Dictionary(Of String, Object) In ArrayToResolve
                Dim StepArray As New Dictionary(Of String, Object)
                Dim StepChildArray As New List(Of Dictionary(Of String, Object))
                ResolveStructure(TopKey, arrayParentObject, StepArray, FastTableStructure, StepChildArray)
                If StepChildArray.Count = 0 Then
                    ResolvedArray.Add(StepArray)
                Else
                    For Each childObject As Dictionary(Of String, Object) In StepChildArray
                        Try
                            ' ToDictionary throws if a child key equals a key of the element.
                            Dim mergedDict As Dictionary(Of String, Object) = StepArray.Concat(childObject).ToDictionary(Function(x) x.Key, Function(x) x.Value)
                            ResolvedArray.Add(mergedDict)
                        Catch
                            Throw
                        End Try
                    Next
                End If
            Next
            Return ResolvedArray
        Catch
            Throw
        End Try
    End Function
    Public Shared Sub ResolveStructure(TopKey As String,
                                       ParentNode As Dictionary(Of String, Object),
                                       ByRef StepChildren As Dictionary(Of String, Object),
                                       CardinalityCheck As Dictionary(Of String, BLF_Field),
                                       ByRef ChildArray As List(Of Dictionary(Of String, Object)))
        ' When the json objeccts are first deserialzed to dictionary(of string,object), the children that are objects or arrays are types Like: System.Text.Json.JsonElement
        ' However when array objecgs are raised They are deserialized as a Dictionary(of string,Object)() which has JsonNode as the dictionary's obect type
        ' we are handling both of these json element variants here As they behave the same way with new names in this recalculation below on the client' nodes
        Try
            If ParentNode Is Nothing Then Exit Sub
            ' All is also True for an empty field map, so an empty map includes every field.
            Dim IsFastTable As Boolean = CardinalityCheck.All(Function(x) x.Value.Include = False)

            For Each item As KeyValuePair(Of String, Object) In ParentNode
                If item.Key = "__metadata" Or item.Key = "__deferred" Then
                    'Skip meta-data
                Else
                    Dim fld As BLF_Field = Nothing
                    ' Map keys are full paths built from TopKey, such as "address/city".
                    CardinalityCheck.TryGetValue(TopKey & item.Key, fld)
                    If fld IsNot Nothing AndAlso fld.Include = False AndAlso Not IsFastTable Then
                        'Skip ignored columns unless it is a FastTable and all colums are ignored, then it's fine
                    Else
                        Select Case True
                            Case TypeOf item.Value Is JsonElement
                                Select Case CType(item.Value, JsonElement).ValueKind
                                    Case JsonValueKind.Array
                                        If CType(item.Value, JsonElement).GetArrayLength = 0 Then
                                        Else
                                            ' Arrays expand into rows unless the map gives them
                                            ' another FieldType. In that case they are kept as one
                                            ' JSON string. Deserializing each item as a dictionary
                                            ' throws for arrays of scalars.
                                            If fld Is Nothing OrElse fld.FieldType = "ExpandedArray" Then
                                                Dim ResolvedArray As List(Of Dictionary(Of String, Object)) = ResolveArray(TopKey & If(item.Key = "results", "", item.Key & "/"), CType(item.Value, JsonElement).EnumerateArray().Select(Function(x) JsonSerializer.Deserialize(Of Dictionary(Of String, Object))(x)).ToList(), CardinalityCheck)
                                                ' Sibling arrays multiply: arrays of 2 and 3 items
                                                ' give 6 rows.
                                                ChildArray = CrossJoinArrays(ResolvedArray, ChildArray)
                                            Else
                                                'This array will be returned to the client as a string value
                                                AddChildren(StepChildren, TopKey, item.Key, JsonSerializer.Serialize(item.Value))
                                            End If
                                        End If
                                    Case JsonValueKind.Object
                                        ' A nested object adds no row. Its fields join this row
                                        ' under the prefix "key/".
                                        ResolveStructure(TopKey & item.Key & "/", JsonSerializer.Deserialize(Of Dictionary(Of String, Object))(item.Value.ToString), StepChildren, CardinalityCheck, ChildArray)
                                    ' The JsonElement itself is stored, not a converted value.
                                    Case JsonValueKind.Number, JsonValueKind.String, JsonValueKind.False, JsonValueKind.True
                                        AddChildren(StepChildren, TopKey, item.Key, item.Value)
                                    Case Else
                                        ' Null values land here and add no key.
                                        Debugger.Break()
                                End Select

                            Case TypeOf item.Value Is Nodes.JsonArray
                                If CType(item.Value, Nodes.JsonArray).Count = 0 Then
                                    'Skip empty arrays
                                Else
                                    If fld Is Nothing OrElse fld.FieldType = "ExpandedArray" Then
                                        Dim ResolvedArray As List(Of Dictionary(Of String, Object)) = ResolveArray(TopKey & item.Key & "/", CType(item.Value, Nodes.JsonArray).Select(Function(x) JsonSerializer.Deserialize(Of Dictionary(Of String, Object))(x)).ToList(), CardinalityCheck)
                                        ChildArray = CrossJoinArrays(ResolvedArray, ChildArray)
                                    Else
                                        'This array will be returned to the Client as a string value
                                        AddChildren(StepChildren, TopKey, item.Key, JsonSerializer.Serialize(item.Value))
                                    End If
                                End If

                            Case TypeOf item.Value Is Nodes.JsonObject
                                ResolveStructure(TopKey & item.Key & "/", JsonSerializer.Deserialize(Of Dictionary(Of String, Object))(item.Value.ToString), StepChildren, CardinalityCheck, ChildArray)

                            ' JsonValue nodes and Nothing both land here.
                            Case TypeOf item.Value IsNot System.Collections.ICollection
                                AddChildren(StepChildren, TopKey, item.Key, item.Value)

                            Case Else
                                Debugger.Break()

                        End Select
                    End If
                End If
            Next
        Catch ex As Exception
            Dim xx As System.Exception = ex
            Dim xxx As Boolean = True
            Debugger.Break()
            Throw
        End Try
    End Sub
    Public Shared Function CrossJoinArrays(FirstArrayToJoin As List(Of Dictionary(Of String, Object)), SecondArrayToJoin As List(Of Dictionary(Of String, Object))) As List(Of Dictionary(Of String, Object))
        Dim JoinResults As New List(Of Dictionary(Of String, Object))
        Try
            Select Case True
                ' An empty side returns the other list itself. When both sides are empty, the
                ' second list is returned.
                Case FirstArrayToJoin.Count = 0
                    Return SecondArrayToJoin
                Case SecondArrayToJoin.Count = 0
                    Return FirstArrayToJoin
                Case Else
                    For Each stepFirst In FirstArrayToJoin
                        For Each stepSecond In SecondArrayToJoin
                            ' On a key clash, the value from the first list wins.
                            Dim lookup As ILookup(Of String, Object) = stepFirst.Concat(stepSecond).ToLookup(Function(x) x.Key, Function(x) x.Value)
                            Dim resultDictionary As Dictionary(Of String, Object) = lookup.ToDictionary(Function(x) x.Key, Function(y) y.First)
                            JoinResults.Add(resultDictionary)
                        Next
                    Next
                    Return JoinResults
            End Select
        Catch
            Debugger.Break()
            Throw
        End Try
    End Function

    Private Shared Sub AddChildren(ByRef StepChildren As Dictionary(Of String, Object), TopKey As String, ChildKey As String, ChildValue As Object)
        Dim IdentifierForIdenticalTableAndFieldName As String = ""
        ' Deferred links carry no data and produce no column.
        If ChildKey.Contains("/__deferred/uri") OrElse (ChildValue IsNot Nothing AndAlso ChildValue.ToString.Contains("/__deferred/uri")) Then Exit Sub
        ' E.g. TopKey "address/" with ChildKey "address" gives the key "address/address@DX@".
        If TopKey = ChildKey & "/" Then 'this is how we know it is the a simple by-passed entry
            IdentifierForIdenticalTableAndFieldName = IdenticalTableAndFieldNameIdentifier
        End If
        ' On a duplicate key, the first value is kept.
        If Not StepChildren.TryAdd(TopKey & ChildKey & IdentifierForIdenticalTableAndFieldName, ChildValue) Then Debugger.Break()
    End Sub

    Public Shared Function JsonToListOfDictionary(J As String) As List(Of Dictionary(Of String, Object))
        ' JSON "null" gives Nothing. Input that is not an array throws JsonException.
        Return JsonSerializer.Deserialize(Of List(Of Dictionary(Of String, Object)))(J)
    End Function

End Class
