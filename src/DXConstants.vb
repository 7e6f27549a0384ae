' Defines one log message with a severity, an interaction level and functional context, and turns
' it into and back from a comma-delimited line. ToCsvString writes the columns in the same order
' as Headers. SplitCsvLine, getdatarow and Parse read those columns back by position, so all of
' them depend on that order. CleanText strips line breaks, control characters and commas so that
' one field cannot split a row. MessageImportanceNumber ranks a message by interaction level and
' severity, and the Check functions compare against that rank.
Imports System.Text.Json.Serialization

Public Class C_Message

    ''' <summary>
    ''' Larger values mean more severe messages. Every name starts with x, which ToString drops
    ''' through Mid(..., 2), so xWarning prints as Warning.
    ''' </summary>
    Public Enum Level
        xExit = 25
        xAbort = 20
        xError = 15
        xWarning = 10
        xInformation = 5
        xOK = 0
        xCompleted = -1
    End Enum

    Public Enum InteractionLevel
        EndUser
        TechnicalForceInteraction
        TechnicalSilent
    End Enum

    Public Const Const_Delimiter As String = ","

    <JsonInclude> Public Property MessageDate As DateTime
    <JsonInclude> Public Property Severity As Level = Level.xOK
    <JsonInclude> Public Property MessageText As String = ""
    <JsonInclude> Public Property Project As String
    <JsonInclude> Public Property Session As String
    <JsonInclude> Public Property ObjectName As String
    <JsonInclude> Public Property User As String = ""
    <JsonInclude> Public Property MsgInteractionLevel As InteractionLevel
    <JsonInclude> Public Property FunctionalActivity As String
    <JsonInclude> Public Property FunctionalObjectId As String
    <JsonIgnore> Public Property AccessedFrom As String = ""
    <JsonIgnore> Public Property TechnicalDetail As String

    ''' <summary>
    ''' Adds the message's own ObjectName as a prefix only when a requester is passed and its name
    ''' differs. For example, a message from Loader requested by Main gives "Loader: text". It reads
    ''' the property's backing field directly.
    ''' </summary>
    Public Function EnhancedMessageText(Optional RequestingObject As _BL_GenericItem_Interface = Nothing) As String
        If RequestingObject IsNot Nothing AndAlso RequestingObject.ObjectName <> ObjectName Then
            Return ObjectName + ": " + _MessageText
        Else
            Return _MessageText
        End If
    End Function

    ''' <summary>
    ''' Stamps the creation time in UTC; Parse later overwrites it with the value read from the
    ''' line.
    ''' </summary>
    Public Sub New()
        MessageDate = Now.ToUniversalTime()
    End Sub

    ''' <summary>
    ''' TechnicalSilent, like any other value, falls through to an empty prefix.
    ''' </summary>
    Private Function InteractionToString() As String
        Select Case MsgInteractionLevel
            Case InteractionLevel.EndUser
                Return "User Visible: "
            Case InteractionLevel.TechnicalForceInteraction
                Return "Forced: "
        End Select
        Return ""
    End Function

    Public Overrides Function ToString() As String
        ' In VB a Nothing string compares equal to "", so the parenthesised detail appears only
        ' when TechnicalDetail has text.
        Return $"{Mid(Severity.ToString(), 2)}: {CleanText(MessageText)} : {If(TechnicalDetail > "", $"({TechnicalDetail})", "")} {DXC.AIDate(MessageDate)}"
    End Function

    ''' <summary>
    ''' The column order is date, severity, object, text, interaction, detail, activity, object id,
    ''' which matches Headers and the indexes used in Parse. The enums are written by name so that
    ''' Enum.Parse can read them back.
    ''' </summary>
    Public Function ToCsvString() As String
        ' Make sure we do not remember time zone information and store UTC wherever possible
        Return String.Join(Const_Delimiter, MessageDate.ToString("yyyy-MM-dd HH:mm:ss.fffZ"), Severity.ToString, CleanText(ObjectName), CleanText(MessageText), MsgInteractionLevel, CleanText(TechnicalDetail), CleanText(FunctionalActivity), CleanText(FunctionalObjectId))
    End Function

    ''' <summary>
    ''' The first column is labelled local because getdatarow converts the stored UTC stamp before
    ''' display.
    ''' </summary>
    Public Shared Property Headers As New List(Of String) From {"Date (Local)", "Severity", "DX Object Name", "Message Short Text", "Interaction Level", "Technical Detail", "Functional Activity", "Functional ObjectId"}

    ''' <summary>
    ''' The trailing Z written by ToCsvString makes CDate read the stamp as UTC, so ToLocalTime
    ''' shifts it correctly. Any failure, such as an unreadable date, returns Nothing instead of
    ''' throwing.
    ''' </summary>
    Public Shared Function getdatarow(TextLine As String) As Object()
        Try
            Dim parts = SplitCsvLine(TextLine)
            parts(0) = CDate(parts(0)).ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff")
            Return parts.ToArray()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Quote characters toggle the quoted state and are dropped, and commas inside quotes stay in
    ''' the field. For example, a,"b,c",d gives a | b,c | d. An empty line gives one empty field,
    ''' and a trailing comma gives a trailing empty field.
    ''' </summary>
    Public Shared Function SplitCsvLine(line As String) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New Text.StringBuilder
        Dim inQuotes As Boolean = False

        For i As Integer = 0 To line.Length - 1
            Dim c = line(i)
            If c = """"c Then  ' If we find a quote character
                inQuotes = Not inQuotes  ' Toggle quote state
            ElseIf c = "," AndAlso Not inQuotes Then  ' A comma outside quotes
                result.Add(current.ToString())  ' Add the completed field
                current.Clear()
            Else
                current.Append(c)  ' Add character to the current field
            End If
        Next

        ' Add the last field
        result.Add(current.ToString())

        Return result
    End Function

    ''' <summary>
    ''' Nothing stays Nothing, and an empty string becomes a single space, which keeps the column
    ''' present.
    ''' </summary>
    Public Shared Function CleanText(mymessage As String) As String
        ' Return only valid Chars
        If mymessage Is Nothing Then
            Return Nothing
        ElseIf mymessage = "" Then
            Return " "
        Else
            ' CRLF is replaced first, so each Windows line break becomes three spaces rather than
            ' six.
            Dim result As String = mymessage.Replace(vbCrLf, "   ").Replace(vbCr, "   ").Replace(vbLf, "   ")
            ' Removes control characters and the delimiter, so commas in the text are lost rather
            ' than escaped.
            result = New String(result.Where(Function(x As Char)
                                                 Return Not Char.IsControl(x) And x <> Const_Delimiter
                                             End Function).ToArray)
            If result.Contains(Const_Delimiter) Then
                result = $"""{result}"""
            End If
            Return result
        End If
    End Function

    ''' <summary>
    ''' Fields are read by position, so a line with fewer than eight fields raises an index error
    ''' inside the Try and returns Nothing.
    ''' </summary>
    Public Shared Function Parse(LogString As String) As C_Message
        Dim parts As List(Of String) = SplitCsvLine(LogString)
        Try
            Dim result As New C_Message
            ' Stored stamps are UTC; the parsed message carries local time.
            result.MessageDate = CDate(parts(0)).ToLocalTime
            result.Severity = System.Enum.Parse(GetType(Level), parts(1))
            result.MessageText = parts(3)
            result.ObjectName = parts(2)
            result.MsgInteractionLevel = System.Enum.Parse(GetType(InteractionLevel), parts(4))
            result.TechnicalDetail = parts(5)
            result.FunctionalActivity = parts(6)
            result.FunctionalObjectId = parts(7)
            Return result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Abort and exit share OrangeRed here, while error alone is Red; any value outside the enum
    ''' falls to Blue.
    ''' </summary>
    Function Color() As System.Drawing.Color
        Select Case Severity
            Case Level.xOK, Level.xCompleted
                Return System.Drawing.Color.LawnGreen
            Case Level.xInformation
                Return System.Drawing.Color.Black
            Case Level.xWarning
                Return System.Drawing.Color.Orange
            Case Level.xAbort, Level.xExit
                Return System.Drawing.Color.OrangeRed
            Case Level.xError
                Return System.Drawing.Color.Red
            Case Else
                Return System.Drawing.Color.Blue
        End Select
    End Function

    ''' <summary>
    ''' Unlike Color, this maps error, abort and exit all to red.
    ''' </summary>
    Public Shared Function HTMLColor(Severity As C_Message.Level) As String
        Select Case Severity
            Case Level.xOK, Level.xCompleted
                Return "green"
            Case Level.xInformation
                Return "black"
            Case Level.xWarning
                Return "orange"
            Case Level.xAbort, Level.xExit, Level.xError
                Return "red"
            Case Else
                Return "blue"
        End Select
    End Function

    ''' <summary>
    ''' The 500 threshold includes user-visible error and everything above it. A technical warning
    ''' scores 300, so it does not count.
    ''' </summary>
    Shared Function CheckAnyError(WM As C_Message) As Boolean
        If WM Is Nothing Then Return False
        Return WM.MessageImportanceNumber >= 500
    End Function

    ''' <summary>
    ''' Only technical error, abort and exit reach 1000; a user-visible exit scores 700 and fails.
    ''' </summary>
    Shared Function CheckTechError(WM As C_Message) As Boolean
        If WM Is Nothing Then Return False
        Return WM.MessageImportanceNumber >= 1000
    End Function

    ''' <summary>
    ''' Only technical abort and technical exit reach 2000.
    ''' </summary>
    Shared Function CheckTechAbort(WM As C_Message) As Boolean
        If WM Is Nothing Then Return False
        Return WM.MessageImportanceNumber >= 2000
    End Function

    ''' <summary>
    ''' Any level other than EndUser gives the T prefix, so TechnicalSilent and
    ''' TechnicalForceInteraction rank alike. For example, EndUser with xWarning builds UxWarning
    ''' and returns 350. xCompleted matches no case and scores 0.
    ''' </summary>
    Function MessageImportanceNumber() As Integer
        Select Case If(MsgInteractionLevel <> InteractionLevel.EndUser, "T", "U") & Severity.ToString
            Case "TxExit"
                Return 30000
            Case "TxAbort"
                Return 2000
            Case "TxError"
                Return 1000
            Case "UxExit"
                Return 700
            Case "UxAbort"
                Return 600
            Case "UxError"
                Return 500
            Case "UxWarning"
                Return 350
            Case "TxWarning"
                Return 300
            Case "UxOK"
                Return 200
            Case "UxInformation"
                Return 150
            Case "TxOK"
                Return 10
            Case "TxInformation"
                Return 5
            Case Else
                Return 0
        End Select
    End Function

End Class

Public Class FunctionalMessageContext
    Public Property Activity As String
    Public Property ObjectId As String
End Class
