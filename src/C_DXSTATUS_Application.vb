''' <summary>
''' Tracks an application-level status from two flags and a list of recent messages. Each setter and
''' each Add call re-runs Analyze, which picks a level by priority: a positive STATUSOVERRIDE, then
''' ApplicationFailure as Errors, then NetworkDown or any counted warning as Warnings, otherwise
''' Initial. Add masks ddd-dd-dddd numbers in the description, drops repeats and logs through
''' CScriptWorker.Log. It keeps MyMessages newest first, at most 50 entries.
''' </summary>
Public Class C_DXSTATUS_Application
    Inherits C_DXSTATUS_BaseClass

    ''' <summary>
    ''' The row and size figures do not apply to this status and are hidden from the property grid.
    ''' </summary>
    Public Sub New()
        Me.DataRows = Nothing
        Me.DataSize = Nothing
    End Sub

    <ComponentModel.Browsable(False)>
    Public Overrides Property DataRows As Long?

    <ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property DataSize As Long?

    Private _NetworkDown As Boolean
    Private _ApplicationFailure As Boolean

    Public Property NetworkDown As Boolean
        Get
            Return _NetworkDown
        End Get
        Set(value As Boolean)
            _NetworkDown = value
            Analyze()
        End Set
    End Property
    Public Property ApplicationFailure As Boolean
        Get
            Return _ApplicationFailure
        End Get
        Set(value As Boolean)
            _ApplicationFailure = value
            Analyze()
        End Set
    End Property

    Public Overrides Sub Analyze()
        If STATUSOVERRIDE > 0 Then
            Me.CheckStatusChange(STATUSOVERRIDE)
            Exit Sub
        End If

        Select Case True
            Case ApplicationFailure
                Me.CheckStatusChange(StatusHelper.SLevels.Errors)
            Case NetworkDown
                Me.CheckStatusChange(StatusHelper.SLevels.Warnings)
            ' MyMessages is newest first, so this checks only the CurrentMessageCount most recent
            ' messages.
            Case Me.MyMessages.Take(CurrentMessageCount).Any(Function(x) x.Severity >= C_Message.Level.xWarning)
                Me.CheckStatusChange(StatusHelper.SLevels.Warnings)
            Case Else
                Me.CheckStatusChange(StatusHelper.SLevels.Initial)
        End Select
    End Sub

    ''' <summary>
    ''' Returns two spaces followed by the authentication status text, whatever DetailLevel is.
    ''' </summary>
    Public Overrides Function GetStatusMessageString(DetailLevel As C_DXSTATUS_BaseClass.EnumMessageDetail) As String

        Dim StatusText = $"{SSAPI.AuthenticationStatus()}"


        Return $"  {SSAPI.AuthenticationStatus()}"
    End Function

    Public Function DeSensitize(MessageText As String) As String
        Dim Cleantext As String

        ' "Error for 123-45-6789" becomes "Error for XXX-XX-XXXX"; the pattern is not anchored, so
        ' it also matches inside longer digit runs.
        Cleantext = Text.RegularExpressions.Regex.Replace(MessageText,
            "(?:\d{3})-(?:\d{2})-(\d{4})",
            "XXX-XX-XXXX")

        DeSensitize = Cleantext
    End Function


    Public Overrides Sub Add(p_severity As C_Message.Level,
                             p_description As String,
                             p_AdditionalDetail As String,
                             Optional ByVal InteractionLevel As C_Message.InteractionLevel = C_Message.InteractionLevel.TechnicalSilent)

        Dim NewMessage As C_Message = Nothing
        ' Masking runs before the duplicate check, so two descriptions that differ only in a
        ' masked number count as the same message.
        p_description = DeSensitize(p_description)
        'Exclude this message if an identical message has already occured recently
        'rather than adding it again, but always allow forced interactions
        If InteractionLevel <> C_Message.InteractionLevel.TechnicalForceInteraction And
            (From x In MyMessages.Take(CurrentMessageCount)
             Where x.Severity = p_severity And
             x.MessageText = p_description).Any Then Exit Sub

        CurrentMessageCount = CurrentMessageCount + 1
        Select Case True
            Case IsNothing(p_AdditionalDetail)
                NewMessage = CScriptWorker.Log.Add(MyOwner, p_severity, p_description, "", FunctionalContext.Activity, FunctionalContext.ObjectId, InteractionLevel)
            ' p_AdditionalDetail is declared as String, so this case applies whenever it is not
            ' Nothing; a Nothing detail is logged as an empty string.
            Case TypeOf (p_AdditionalDetail) Is String
                NewMessage = CScriptWorker.Log.Add(MyOwner, p_severity, p_description, p_AdditionalDetail, FunctionalContext.Activity, FunctionalContext.ObjectId, InteractionLevel)
            Case Else
                NewMessage = CScriptWorker.Log.Add(MyOwner, p_severity, p_description, p_AdditionalDetail.ToString, FunctionalContext.Activity, FunctionalContext.ObjectId, InteractionLevel)
        End Select
        MyMessages.Insert(0, NewMessage)
        ' After the insert at the front, index 50 holds the oldest entry, which is dropped.
        If MyMessages.Count > 50 Then MyMessages.RemoveAt(50)
        Analyze()

    End Sub


End Class
