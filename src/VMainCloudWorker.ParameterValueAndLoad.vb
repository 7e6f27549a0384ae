' Handles editing parameter values from the customer tree and prepares the form when it loads. The
' edit handler branches on the selected node's tag: a single parameter pair, a collection of input
' or output parameters, or any other record, which goes to a generic property editor. For
' parameters, the owning object's merged parameter list is fetched first, and its metadata
' overrides what the tree holds before the user is prompted. Accepted values are saved, and the
' node and its ancestors are repainted. The load handler sets up the tree's menu, fonts and status
' controls, sizes the window, then runs the sign-in follow-up.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Net.Mail
Imports Amazon.S3.Model
Imports DocumentFormat.OpenXml.Office2016.Drawing.Command
Imports BririNia.ScriptNew
Imports BririNia.SourceCodeColorizer

Partial Public Class VMainCloudWorker
    Inherits Form

    Private Async Sub EditParameterValueToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles EditParameterValueToolStripMenuItem1.Click
        Dim CurrentNode As TreeNode = TreeViewCustomer.SelectedNode
        Dim CurrentRecord As ISDGenericObject = CurrentNode.Tag

        Dim IsOK As Boolean = True
        If TypeOf CurrentRecord Is ParameterKeyPair Then
            Dim PL As List(Of ParameterKeyPair) = Nothing
            Dim CustKey = GetCurrentCustomer()
            If CustKey Is Nothing Then Exit Sub
            ' The flag is False only when the parent node is an input-parameter collection, and
            ' True for any other parent, including non-collection tags.
            PL = Await ParameterKeyPair.GetMergedParameters(CurrentRecord.ParentSSObjectKey, If(TypeOf CurrentNode.Parent.Tag Is ViewCollection AndAlso CType(CurrentNode.Parent.Tag, ViewCollection).CollectionType = EnumCollectType.SDObjectInputParameters, False, True), Nothing)
            Dim PK As ParameterKeyPair = CType(CurrentRecord, ParameterKeyPair)
            If PL IsNot Nothing Then
                Dim PSource As ParameterKeyPair = PL.Find(Function(x) x.Name = PK.Name)
                ' Neither warning stops the edit; they are only added to the status messages.
                If PSource Is Nothing Then DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Parameter {PK.Name} no longer exists in the script.", C_Message.InteractionLevel.TechnicalForceInteraction)
                ' The whole serialized pairs are compared, so any difference in a serialized field
                ' raises this warning, not only a metadata change.
                If DXJSON.MSerialize(PSource) <> DXJSON.MSerialize(PK) Then DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Parameter {PK.Name} metadata has been changed. Please check this change to ensure the script will work without an error.", C_Message.InteractionLevel.TechnicalForceInteraction)
                ' Metadata from the merged list replaces the stored metadata, so the input prompt
                ' follows the script's current definition.
                If PSource IsNot Nothing Then PK.ParameterMetadata = PSource.ParameterMetadata
            End If
            ' A parameter with no metadata (a customer default parameter has no script to define it)
            ' is asked for as text, as the collection branch below does. OutputFile parameters are
            ' never offered for input.
            If PK.ParameterMetadata Is Nothing Then PK.ParameterMetadata = New SDParameterMetadata With {.ParameterType = "Text"}
            If PK.ParameterMetadata IsNot Nothing AndAlso PK.ParameterMetadata?.ParameterType <> "OutputFile" Then
                If Await BL_UserParameterInput.GetInput(CustKey.Partition, PK, Not IsOK, Nothing) Then
                    Await PK.Save(False)
                End If
            End If
        Else
            If TypeOf CurrentRecord Is ViewCollection AndAlso (CType(CurrentRecord, ViewCollection).CollectionType = EnumCollectType.SDObjectInputParameters OrElse CType(CurrentRecord, ViewCollection).CollectionType = EnumCollectType.SDObjectOutputParameters) Then
                ' The prompt works on fresh copies, so cancelling leaves the node tags untouched.
                ' A pair with no metadata gets a Text default.
                Dim SDParameterList As List(Of ParameterKeyPair) = CurrentNode.Nodes.Cast(Of TreeNode).Select(Function(x) New ParameterKeyPair With {.Name = CType(x.Tag, ParameterKeyPair).Name, .Value = CType(x.Tag, ParameterKeyPair).Value, .ParameterMetadata = If(CType(x.Tag, ParameterKeyPair).ParameterMetadata, New SDParameterMetadata With {.ParameterType = "Text"})}).ToList
                Dim ExecutableParams As ViewCollection = CurrentRecord
                Dim CustKey = GetCurrentCustomer()
                If CustKey Is Nothing Then Exit Sub
                Dim PL As List(Of ParameterKeyPair) = Await ParameterKeyPair.GetMergedParameters(CurrentRecord.ParentSSObjectKey, If(ExecutableParams.CollectionType = EnumCollectType.SDObjectInputParameters, False, True), Nothing)
                ' Name and type are joined per parameter and compared in order, so "AText,BNumber"
                ' against "BNumber,AText" counts as a mismatch. A list whose owner has no script (a
                ' customer's defaults) has nothing to compare with, as in the branch above.
                If PL IsNot Nothing AndAlso String.Join(",", PL.Select(Function(x) $"{x.Name}{x.ParameterMetadata?.ParameterType}")) <> String.Join(",", SDParameterList.Select(Function(x) $"{x.Name}{x.ParameterMetadata?.ParameterType}")) Then
                    ' Only Yes continues with the mismatched list; any other answer abandons the
                    ' edit.
                    If MessageBox.Show("Parameters do not match with existing parameters. You can only edit those parameters that match the current list. Please adjust the list manually by adding missing parameters, or removing extra ones", "Mismatch", MessageBoxButtons.YesNo) <> DialogResult.Yes Then
                        Exit Sub
                    End If
                End If
                ' Pairs whose names appear in the merged list take its metadata. The rest keep
                ' their own or the Text default. When the merged list is Nothing, every pair is
                ' skipped.
                For Each pair In SDParameterList
                    Dim PSource As ParameterKeyPair = PL?.Find(Function(x) x.Name = pair.Name)
                    If PSource Is Nothing Then
                        Continue For
                    Else
                        pair.ParameterMetadata = PSource.ParameterMetadata
                    End If
                Next
                If Await BL_UserParameterInput.GetInput(CustKey.Partition, SDParameterList, Not IsOK, Nothing) Then
                    ' The typed values go back into the parent's own pairs (the node tags), which the save sends.
                    For i = 0 To SDParameterList.Count - 1
                        ' Values are copied back by index, which relies on the copies having been
                        ' built from the child nodes in the same order.
                        CType(CurrentNode.Nodes(i).Tag, ParameterKeyPair).Value = SDParameterList(i).Value
                    Next
                    ' The owning object is saved once instead of each pair separately, and the
                    ' node is then reloaded so its children reflect the saved state.
                    Await ExecutableParams.ParentSSObjectKey.Save(False)
                    Await ReloadNode(CurrentNode)
                End If
            Else
                ' Records that are not parameters are edited in the property grid and saved only
                ' when the editor reports acceptance.
                If Await VPropertyGrid.EditMe(CurrentRecord, IsOK) Then
                    Await CurrentRecord.Save(False)
                End If
            End If
        End If
        ' The node, its parent and its grandparent are repainted so that collection and owner
        ' nodes also show the change.
        RePaintNode(CurrentNode)
        RePaintNode(CurrentNode.Parent)
        If CurrentNode.Parent IsNot Nothing Then
            RePaintNode(CurrentNode.Parent.Parent)
        End If
    End Sub

    Private Async Sub V_Customer_Maintenance_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            TreeViewCustomer.ContextMenuStrip = ContextMenuStripCustomer
            TreeViewCustomer.ShowNodeToolTips = True
            InitializeFilters()
            ' These fonts are derived from the tree's own font, so styled nodes keep its family
            ' and size.
            ItalicFont = New Font(TreeViewCustomer.Font, FontStyle.Italic)
            NormalFont = New Font(TreeViewCustomer.Font, FontStyle.Regular)
            BoldFont = New Font(TreeViewCustomer.Font, FontStyle.Bold)
            DeletedFont = New Font(TreeViewCustomer.Font, FontStyle.Strikeout)
            DX.ScriptWorker.DXStatus.UpdateControl(SSAuthenticate)
            DX.ScriptWorker.DXStatus.UpdateControl(StatusStrip_torvavio)
            MiscUIUtilities.CenterAndSizeToMonitor(Me, 0.9, 0.9, 16)
            ' Sign-in runs last, after the tree, menu and status controls are ready.
            Await SignInFollowUp()
        Catch ex As Exception
            ' Any failure during loading is only logged, and the form stays open.
            C_DXLog.AddtoEventLog(ex.Message)
        End Try
    End Sub

End Class
