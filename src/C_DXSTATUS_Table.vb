''' <summary>
''' Keeps the run status of a table item and of a translation item, and maps status levels to a
''' display colour and text. The table status's Reset first rebuilds or drops the owner's internal
''' table through the script's internal data connection. It then clears field inclusion and trims
''' generated tables to their joined fields, and only then runs the base reset. The translation
''' status's Analyze picks one level from the override, error messages and execution timestamps.
''' StatusHelper orders the levels numerically, so a lower value means a worse state when two
''' statuses are merged.
''' </summary>
Public Class C_DXSTATUS_Table
    Inherits C_DXSTATUS_BaseClass

    ''' <summary>
    ''' SAME AS IN THE DB
    ''' </summary>
    Public _DataSize As Long?
    Public Overrides ReadOnly Property DataSize As Long?
        Get
            Return _DataSize
        End Get
    End Property


    Public Overrides Async Function Reset(ResetOption As _BL_GenericItem_Interface.DXResetOptions) As Task(Of Boolean)

        ' Without an internal data connection the reset stops here, so neither the fields nor the
        ' base status are touched.
        If MyOwner.MyScript.MyIntDataConn Is Nothing Then Return False

        Dim MyBool As Boolean = True
        Select Case ResetOption
            Case _BL_GenericItem_Interface.DXResetOptions.CreateWithNoData
                MyBool = Await MyOwner.MyScript.MyIntDataConn.DeleteIntTable(DirectCast(MyOwner, _BLT_Table_BaseClass))
                ' The delete result is kept so that a failure in either the delete or the create
                ' makes the whole reset return False.
                Dim tempbool = MyBool
                MyBool = Await MyOwner.MyScript.MyIntDataConn.CreateIntTable(DirectCast(MyOwner, _BLT_Table_BaseClass), False)
                MyBool = tempbool And MyBool
                DirectCast(MyOwner, _BLT_Table_BaseClass).Fields.ForEach(Sub(x) x.Included = False)

            Case _BL_GenericItem_Interface.DXResetOptions.Initialize
                MyBool = Await MyOwner.MyScript.MyIntDataConn.DeleteIntTable(DirectCast(MyOwner, _BLT_Table_BaseClass))
                DirectCast(MyOwner, _BLT_Table_BaseClass).Fields.ForEach(Sub(x) x.Included = False)
            ' Status-only reset does no table work, so MyBool stays True and only the base reset
            ' decides the result.
            Case _BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly


        End Select

        ' A generated table keeps only fields whose JoinName is non-blank; a null JoinName counts
        ' as blank through NZ.
        If DirectCast(MyOwner, _BLT_Table_BaseClass).Generated Then
            Dim x = (From y In DirectCast(MyOwner, _BLT_Table_BaseClass).Fields Where DXC.NZ(y.JoinName, "").Trim <> "").ToList()
            DirectCast(MyOwner, _BLT_Table_BaseClass).Fields.Clear()
            DirectCast(MyOwner, _BLT_Table_BaseClass).Fields.AddRange(x)
        End If
        ' The base reset runs after the table and field changes, and both results must be True for
        ' success.
        Dim MyOwnReset = Await MyBase.Reset(ResetOption)
        Return MyOwnReset And MyBool
    End Function

End Class

Public Class C_DXSTATUS_Translation
    Inherits C_DXSTATUS_BaseClass


    ''' <summary>
    ''' Translations carry no row count or size, so both values stay Nothing and are left out of
    ''' JSON.
    ''' </summary>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property DataRows As Long? = Nothing


    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property DataSize As Long? = Nothing

    Public Overrides Sub Analyze()
        ' A positive override wins over every other check, including errors and a missing owner.
        If StatusOverride > 0 Then
            CheckStatusChange(StatusOverride)
            Exit Sub
        End If
        If Me.MyOwner Is Nothing Then Exit Sub

        ' Clamps the counter down when messages have been removed, so it never points past the
        ' list.
        If MyMessages.Count < CurrentMessageCount Then CurrentMessageCount = MyMessages.Count

        If C_Message.CheckAnyError(MyMostImportantMessage) Then
            CheckStatusChange(StatusHelper.SLevels.Errors)
            Exit Sub
        End If

        ' The first true case wins, so a recorded duration without an execution time gives
        ' InitialWithData before the ExecutedOk test.
        Select Case True
            Case True = (LastExecuted = Nothing AndAlso ExecutedDurationSeconds IsNot Nothing)
                CheckStatusChange(StatusHelper.SLevels.InitialWithData)
            Case True = (LastExecuted > Nothing)
                CheckStatusChange(StatusHelper.SLevels.ExecutedOk)
            Case Else
                CheckStatusChange(StatusHelper.SLevels.Initial)
        End Select


    End Sub

End Class


Public Class StatusHelper

    Public Enum SLevels
        Missing = 0
        WarningsOld = 3
        Errors = 5
        Warnings = 8
        ConfigChanged = 10
        Initial = 15
        InitialWithData = 18
        Executing = 20
        ExecutedOk = 25
        Reconciled = 30
        Ready = 99
    End Enum
    Public Shared Function WorseStatus(ST1 As SLevels, St2 As SLevels) As SLevels


        ' Missing acts as "no status"; if both sides are missing the merge falls back to Initial
        ' rather than Missing.
        If ST1 = SLevels.Missing And St2 = SLevels.Missing Then Return SLevels.Initial
        ' Executing overrides everything, even Errors, while a run is in progress.
        If ST1 = SLevels.Executing Or St2 = SLevels.Executing Then Return SLevels.Executing
        If ST1 = SLevels.Missing Then Return St2
        If St2 = SLevels.Missing Then Return ST1

        ' Exactly one Initial, with the other level not below Initial, gives InitialWithData. For
        ' example, Initial with ExecutedOk gives 18, not the minimum 15. Two Initials fall through
        ' and give Initial.
        If ((ST1 = SLevels.Initial) Xor (St2 = SLevels.Initial)) AndAlso ST1 >= SLevels.Initial AndAlso St2 >= SLevels.Initial Then Return SLevels.InitialWithData
        ' Otherwise the lower value wins, for example Errors (5) with ExecutedOk (25) gives
        ' Errors.
        If ST1 < St2 Then Return ST1 Else Return St2

    End Function

    Public Shared ReadOnly Property StatusLevelColor(Level As SLevels) As Color
        Get
            Select Case Level
                Case SLevels.Errors
                    Return Color.Red
                Case SLevels.Warnings
                    Return Color.DarkRed
                Case SLevels.InitialWithData
                    Return Color.SaddleBrown
                Case SLevels.Missing, SLevels.Initial, SLevels.Ready
                    Return Color.Black
                Case SLevels.Executing
                    Return Color.CadetBlue
                Case SLevels.ExecutedOk
                    Return Color.Blue
                ' WarningsOld, ConfigChanged and Reconciled reach this branch and show red.
                Case Else
                    Return Color.Red
            End Select


        End Get
    End Property
    Public Shared ReadOnly Property StatusLevelText(Level As SLevels) As String
        Get
            Select Case Level
                Case SLevels.Errors
                    Return "Error"
                Case SLevels.Warnings
                    Return "Warning"
                Case SLevels.InitialWithData
                    ' InitialWithData is shown as "Ready", while the Ready level is shown as
                    ' "Initial".
                    Return "Ready"
                Case SLevels.Initial, SLevels.Ready
                    Return "Initial"
                Case SLevels.Executing
                    Return "Running"
                Case SLevels.ExecutedOk
                    Return "Executed SuccessFully"
                ' Missing, WarningsOld, ConfigChanged and Reconciled all show "Expired".
                Case Else
                    Return "Expired"
            End Select
        End Get
    End Property


End Class
