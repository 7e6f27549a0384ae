' Holds a group's child items, brings them back after XML or JSON deserialization, runs them one
' after another, and reports their progress. JSON stores only the children's keys through
' ChildrenJsonKeys, so SerializationFollowUp must run after loading to turn those keys into child
' objects. GetMyCompletion packs a total count and a finished count into one Long, and
' ConvertLongCompletionToPercent turns that into a percentage.
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports BririNia.DXStatus

<System.Xml.Serialization.XmlInclude(GetType(BL_Project))>
<System.Xml.Serialization.XmlInclude(GetType(BL_Group))>
<JsonDerivedType(GetType(BL_Project))>
<JsonDerivedType(GetType(BL_Group))>
<JsonPolymorphic(UnknownDerivedTypeHandling:=JsonUnknownDerivedTypeHandling.FallBackToNearestAncestor)>
Public MustInherit Class _BL_Group_BaseClass
    Inherits _BLS_StepType_BaseClass


    Private Property _Children As New List(Of _BL_GENERICITem_BaseClass)

    <Browsable(False)>
    <JsonIgnore>
    Property Children() As List(Of _BL_GENERICITem_BaseClass)
        Get
            Return _Children
        End Get
        Set(value As List(Of _BL_GENERICITem_BaseClass))
            _Children = value
        End Set
    End Property


    Dim _ChildrenJsonkeys As List(Of String)

    ''' <summary>
    ''' On save, the getter writes each child's ObjectKey. On load, the setter only holds the keys
    ''' until SerializationFollowUp resolves them.
    ''' </summary>
    <Browsable(False)>
    <JsonInclude>
    <System.Xml.Serialization.XmlIgnore>
    Property ChildrenJsonKeys() As List(Of String)
        Get
            Return Children.Select(Function(x) x.ObjectKey).ToList
        End Get
        Set(value As List(Of String))
            _ChildrenJsonkeys = value
        End Set
    End Property


    <Browsable(True)>
    <Category("Group")>
    <DisplayName("Error Behavior")>
    <Description("Determines how DX reacts to errors within the children during the execution of this group")>
    <JsonInclude>
    Public Overridable Property ErrorBehavior As C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior = C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior.IgnoreAllUserErrors


    <Browsable(True)>
    <Category("Group")>
    <DisplayName("Continue Process")>
    <JsonInclude>
    Public Overridable Property ContinueLoopErrorBehavior As C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior = C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior.IgnoreAllUserErrors

    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)

        Select Case SerializationType
            Case BL_Project.SerializationType.XML
                ' For XML, each child is swapped for the instance that AddToRegistry returns. This
                ' group is then added to that child's DXParents, once only. A child equal to the
                ' group itself is skipped.
                For ll = 0 To Children.Count - 1
                    If Children(ll).Equals(Me) Then Continue For
                    Children(ll) = MyScript.AddToRegistry(Children(ll), Scenario)
                    If Not Children(ll).DXParents.Contains(Me) Then
                        Children(ll).DXParents.Add(Me)
                    End If
                Next
            Case BL_Project.SerializationType.Json
                ' Keys with no matching object are dropped. The buffer is cleared afterwards, so a
                ' second call adds nothing.
                If _ChildrenJsonkeys IsNot Nothing Then
                    For Each tmp In _ChildrenJsonkeys
                        Dim obj = Me.FindMyDXobjectIfexists(tmp)
                        If obj IsNot Nothing Then
                            Me.UpdateMyChildsParents(obj, Nothing)
                            _Children.Add(obj)
                        End If
                    Next
                    _ChildrenJsonkeys = Nothing
                End If

        End Select

    End Sub


    ''' <summary>
    ''' Each leaf adds 65536 to the upper bits. In VB, CInt(True) is -1, so subtracting it adds 1 to
    ''' the low 16 bits when the leaf ended with ExecutedOk. A child whose type is exactly BL_Group
    ''' is counted by recursion, and every other type counts as one leaf. Example: three leaves with
    ''' two finished gives 3*65536+2 = 196610.
    ''' </summary>
    Public Function GetMyCompletion() As Long

        Dim result As Long = 0
        For Each Child In Children
            If Child.GetType Is GetType(BL_Group) Then
                result += DirectCast(Child, BL_Group).GetMyCompletion

            Else
                result += 1 << 16
                result -= CInt(Child.DXstatus.StatusEnum = StatusHelper.SLevels.ExecutedOk)
            End If
        Next
        Return result

    End Function

    Public Shared Function ConvertLongCompletionToPercent(CompletionAsLong As Long) As Integer

        Dim completion = CompletionAsLong
        ' Zero means no children, and returning early avoids dividing by a zero total.
        If completion = 0 Then Return 0
        Dim Total As Double = (completion And Not &HFFFFL) / 65536
        Dim FinishedJobs As Long = (completion And &HFFFFL)
        ' For 196610, Total is 3 and FinishedJobs is 2, so 2/3*100 ≈ 66.7, which CInt rounds to
        ' 67.
        Return CInt(FinishedJobs / Total * 100)
    End Function

    Protected Overrides Async Function Execute(SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As Threading.CancellationToken) As Task(Of Boolean)
        ' Every child's status is reset before any child runs, so results from an earlier run
        ' can't affect StopOnError or the completion counts.
        For Each GenericIndex In Children
            Dim GenericStep = DirectCast(GenericIndex, _BLS_StepType_BaseClass)
            Await GenericStep.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.Initialize)
        Next

        For Each GenericIndex In Children

            Dim GenericStep = DirectCast(GenericIndex, _BLS_StepType_BaseClass)

            Await DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, $"Executing {GenericStep.ObjectName}", False)

            Await GenericStep.ASyncExecuteWithLock(SubStepMode, CT)
            ' After each child, ErrorBehavior decides whether the remaining children are skipped.
            ' The function still returns True when it stops early.
            If DXstatus.StopOnError(ErrorBehavior) Then
                DXstatus.Add(C_Message.Level.xInformation, "Group processing stopped due to error in children.", C_Message.InteractionLevel.TechnicalSilent)
                Exit For
            End If

        Next
        Return True
    End Function

End Class
