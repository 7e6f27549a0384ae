''' <summary>
''' Collects an upload status message per source row in an in-memory DataTable, then either writes
''' those messages into the target table's "Upload Status" field or reports them through the
''' target's status log. Init must run first: it defines a log table in a local SQL database, named
''' after the target plus "~updatestatus", with copies of the target's included, non-virtual key
''' fields, an optional Identifier key and a Message column, and loads an empty DataTable shaped
''' like it. Callers register rows and attach messages with the Add methods; SaveToTableOrLog
''' flushes them, and Dispose releases the DataTable.
''' </summary>
Public Class BL_UploadStatus
    Implements IDisposable

    Public Const ConstLogTableEnd As String = "~updatestatus"
    Public Const ConstIdentifierFieldName As String = "Identifier"

    Private LoggingMode As EnumLoggingMode


    Private UploadStatusField As BLF_Field
    Private KeyFields As New List(Of BLF_Field)

    Private LogTable As _BLT_Table_BaseClass
    Private MyTargetTable As _BLT_Table_BaseClass

    Private IntTable As DataTable

    Public Const ConstStatusField As String = "Message"

    Public Enum EnumLoggingMode
        WithIdentifier = 0
        NoIdentifier = 1
    End Enum

    Public Const ConstOk As String = "OK"


#Region "Loggning methods"

    Public Sub Dispose() Implements IDisposable.Dispose
        If IntTable IsNot Nothing Then
            IntTable.Dispose()
            IntTable = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    Public Shared Async Function Init(TargetTable As _BLT_Table_BaseClass, RequestedLoggingMode As EnumLoggingMode) As Task(Of BL_UploadStatus)

        Dim [MyClass] = New BL_UploadStatus
        [MyClass].MyTargetTable = TargetTable
        [MyClass].LoggingMode = RequestedLoggingMode

        [MyClass].LogTable = New BLTI_SQLLocalDB
        [MyClass].LogTable.IsTarget = True
        [MyClass].LogTable.ObjectName = String.Concat(TargetTable.ObjectName, ConstLogTableEnd)
        ' Key fields are copied into new BLF_Field objects, so key flags changed later on these
        ' copies leave the target's own field definitions untouched.
        [MyClass].KeyFields.AddRange(TargetTable.Fields.Where(Function(x) x.Key And x.Include And x.IsVirtual = False).Select(Function(x) New BLF_Field With {.FieldName = x.FieldName, .FieldLength = x.FieldLength, .FieldType = x.FieldType, .Include = x.Include, .Key = x.Key}))

        ' The first field typed "Upload Status" picks the save path; when none exists,
        ' SaveToTableOrLog reports messages through the status log instead.
        [MyClass].UploadStatusField = TargetTable.Fields.Find(Function(x) x.FieldType = "Upload Status")
        If [MyClass].UploadStatusField Is Nothing Then
            TargetTable.DXstatus.Add(C_Message.Level.xInformation, "Return values are added to the log as no field found with the type ""UploadStatus"" field exists in the target table", C_Message.InteractionLevel.TechnicalSilent)
        End If

        If [MyClass].KeyFields.Count = 0 Then
            TargetTable.DXstatus.Add(C_Message.Level.xWarning, "No Key Fields defined in TargetTable, Status or Log may not contain enough source information to tie the error back!", C_Message.InteractionLevel.TechnicalSilent)
        Else

            ' The log table holds the same field objects as KeyFields, so this loop clears Key on
            ' KeyFields too, and the Identifier added next becomes the only key.
            [MyClass].LogTable.Fields.AddRange([MyClass].KeyFields)
            For Each LF As BLF_Field In [MyClass].LogTable.Fields
                LF.Key = False
            Next
            If [MyClass].LoggingMode = EnumLoggingMode.WithIdentifier Then
                [MyClass].LogTable.Fields.Add(New BLF_Field With {.FieldName = ConstIdentifierFieldName, .FieldType = "Text", .FieldLength = 50, .Key = True, .Caption = ConstIdentifierFieldName, .Include = True})
            End If

        End If

        ' Message is added in every mode, so every log row, with or without keys, can carry a
        ' status text.
        [MyClass].LogTable.Fields.Add(New BLF_Field With {.FieldName = ConstStatusField, .FieldType = "Text", .FieldLength = 0, .Caption = "Upload Status", .Include = True})

        [MyClass].IntTable = Await TargetTable.MyScript.MyIntDataConn.GetEmptyDataTable([MyClass].LogTable)

        ' Making Identifier the primary key is what lets AddMessageByIdentifier locate a
        ' registered row with Rows.Find.
        Dim idcolumn = [MyClass].IntTable.Columns(ConstIdentifierFieldName)
        [MyClass].IntTable.PrimaryKey = {idcolumn}

        Return [MyClass]

    End Function

    Public Sub AddIdentifier(DR As DataRow, Identifier As String)

        ' Rows are registered only in identifier mode with key fields; in any other setup,
        ' messages arrive later as standalone rows.
        If KeyFields.Count = 0 Then Exit Sub
        If LoggingMode = EnumLoggingMode.NoIdentifier Then Exit Sub

        Dim MyNewRow = IntTable.NewRow

        For Each LF In KeyFields
            MyNewRow.Item(LF.FieldName) = DR.Item(LF.FieldName)
        Next

        MyNewRow.Item(ConstIdentifierFieldName) = Identifier

        IntTable.Rows.Add(MyNewRow)

    End Sub

    Public Sub AddMessageByIdentifier(Identifier As String, Message As String)

        ' For example, with key OrderNo, AddIdentifier(row with OrderNo 42, "A1") followed by
        ' AddMessageByIdentifier("A1", "OK") sets Message on that same log row.
        If Identifier IsNot Nothing And KeyFields.Count > 0 And LoggingMode = EnumLoggingMode.WithIdentifier Then
            Dim DR = IntTable.Rows.Find(Identifier)
            DR(ConstStatusField) = Message
        Else
            Dim MyNewRow = IntTable.NewRow
            MyNewRow(ConstStatusField) = Message
            ' A fresh GUID fills Identifier whenever the column exists, so unkeyed message rows
            ' still get distinct primary key values.
            If IntTable.Columns.Contains(ConstIdentifierFieldName) Then MyNewRow(ConstIdentifierFieldName) = Guid.NewGuid().ToString()
            IntTable.Rows.Add(MyNewRow)
        End If

    End Sub

    ''' <summary>
    ''' Copies the source row's key values straight into a new log row together with the message,
    ''' without setting an identifier.
    ''' </summary>
    Public Sub AddMessageWithKeys(DR As DataRow, message As String)
        Dim MyNewRow = IntTable.NewRow()
        For Each LF In KeyFields
            MyNewRow.Item(LF.FieldName) = DR.Item(LF.FieldName)
        Next
        MyNewRow.Item(ConstStatusField) = message
        IntTable.Rows.Add(MyNewRow)
    End Sub


    Public Sub LogMessage(DR As DataRow, Message As String)

        ' Key values joined by commas, such as 42 and "SE" giving "42,SE", become the functional
        ' context that ties the message to its source row.
        Dim MyUpdateContext = String.Join(",", KeyFields.Select(Function(x) DR.Item(x.FieldName).ToString))
        MyTargetTable.DXstatus.UpdateFunctionalContext(MyTargetTable.ObjectName, MyUpdateContext)

        ' Only the exact text "OK" is logged at OK level; any other message is logged as
        ' information.
        If Message = BL_UploadStatus.ConstOk Then
            MyTargetTable.DXstatus.Add(C_Message.Level.xOK, Message, C_Message.InteractionLevel.EndUser)
        Else
            MyTargetTable.DXstatus.Add(C_Message.Level.xInformation, Message, C_Message.InteractionLevel.EndUser)
        End If
    End Sub


    Public Async Function SaveToTableOrLog(CT As Threading.CancellationToken) As Task(Of Boolean)

        ' Writing back needs both a status field to fill and key fields to join on.
        If UploadStatusField IsNot Nothing And KeyFields.Count > 0 Then
            ' Every log field, Identifier included, has its key flag cleared before the DataTable
            ' is saved.
            For Each LF In LogTable.Fields.Where(Function(x) x.FieldName <> ConstStatusField And x.FieldName <> ConstIdentifierFieldName)
                LF.Key = False
            Next
            If LoggingMode = EnumLoggingMode.WithIdentifier Then LogTable.Fields.Find(Function(x) x.FieldName = ConstIdentifierFieldName).Key = False
            Await MyTargetTable.MyScript.MyIntDataConn.SaveIntTable(LogTable, IntTable, CT)

            Dim UploadFieldName = MyTargetTable.Fields.Find(Function(x) x.FieldType = "Upload Status").FieldName
            ' For keys OrderNo and Site on target Orders this gives "[Orders].[OrderNo] =
            ' [Orders~updatestatus].[OrderNo] AND [Orders].[Site] = [Orders~updatestatus].[Site]".
            Dim MyCriteria = String.Join(" AND ", KeyFields.Select(Function(x) $"[{MyTargetTable.ObjectName}].[{x.FieldName}] = [{LogTable.ObjectName}].[{x.FieldName}]"))

            ' The UPDATE joins target rows to saved log rows on those keys and copies Message into
            ' the upload status field; the log table is deleted afterwards.
            Await MyTargetTable.MyScript.MyIntDataConn.RunSQLCommandNonQueryOnDB(MyTargetTable, $"Update [{MyTargetTable.ObjectName}] SET [{UploadFieldName}] = [{LogTable.ObjectName}].[{ConstStatusField}] FROM [{LogTable.ObjectName}] WHERE  {MyCriteria}")
            Await MyTargetTable.MyScript.MyIntDataConn.DeleteIntTable(LogTable)
        Else
            ' Otherwise each collected row goes through LogMessage, using its key values as
            ' context.
            For Each DR As DataRow In IntTable.Rows
                LogMessage(DR, DR.Item(ConstStatusField).ToString)
            Next
        End If

        Return True

    End Function

#End Region


End Class
