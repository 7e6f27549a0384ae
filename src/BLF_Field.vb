Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

Public Class BLF_Field
    Public Const ConstExportStatusFieldName As String = "Export Status"

    Private _FieldName As String = ""

    Public Property FieldName() As String
        Get
            Return _FieldName
        End Get
        Set(ByVal value As String)
            _FieldName = Trim(value)
        End Set
    End Property

    Private Property _Key As Boolean

    ' if this is a key field , it will be added to the end of the Order BY clause making the table unique and ordered by these fields
    <ComponentModel.Description("Marks the field as a key field. The key fields in this table will keep the records unique and performance is better when joining tables")>
    Public Property Key() As Boolean
        Get
            Return _Key
        End Get
        Set(ByVal value As Boolean)
            _Key = value
            CorrectField()
        End Set
    End Property


    ' Join Name will be used to join to another table that has the same Join Name 
    <ComponentModel.Description("Join Name will be used to join to another table that has the same Join Name ")>
    Private _JoinName As String = "" ' join name would be used to join to another table that has the same joinname

    Public Property JoinName() As String
        Get
            Return _JoinName
        End Get
        Set(ByVal value As String)
            _JoinName = Trim(value)
        End Set
    End Property

    Private _FieldType As String = "Text"

    ' Field Type can be Text (means string , char varchar of any type
    ' Number , Currency , Date , TrueFalse ( Boolean) , Binary
    ' Array = Array of strings stored as a delminted string
    ' additional fields are array and arrayCSV
    <ComponentModel.TypeConverter(GetType(V_PropertyGridList_FieldTypes))>
    <ComponentModel.DisplayName("Field Type")>
    <ComponentModel.Description("Type of the field within DX")>
    Public Property FieldType() As String
        Get
            Return _FieldType
        End Get
        Set(ByVal value As String)
            ' The value is stored as given, untrimmed, and is compared by exact string against the
            ' DXFieldType constants.
            _FieldType = value
            CorrectField()
        End Set
    End Property

    Private _fieldLength As Integer = 0

    <ComponentModel.Description("Length of the field")>
    Public Property FieldLength() As Integer
        Get
            Return _fieldLength
        End Get
        Set(value As Integer)
            _fieldLength = value
            ' Negative lengths are stored as 0, which CorrectField may then raise to 50.
            If value < 0 Then _fieldLength = 0
            CorrectField()
        End Set
    End Property

    <ComponentModel.Description("Decimal Places")>
    Public Property Decimals As Byte = 0

    <ComponentModel.Description("Filter the table by the field")>
    Public Property Filter As String = ""

    ' these are field level filters ... so we will only get records that satisfy the filter
    ' Note that there will be a table class level filter which if used can save us readding all the records and add performance
    ' filter could be a constant or an expression 

    Private Shared FilterCommands As List(Of String) = {"=", "EQ", "<>", "NE", ">", "GT", "<", "LT", "<=", "LE", ">=", "GE", "LIKE"}.ToList

    ' Data Export Process
    ' In an export file , you beed to identify all the fields you want to export
    ' please note the difference between blocks of code and blocks of text
    ' you need to specify the order of the fields as part of the file definition
    ' decisions on whether quotes are needed might be the same for all fields to make it simple
    ' if quotes are needed then
    ' we can specify a separator as a replacement for all quotes in the data - typically we might have to convert quotes to singlequotes ( ' or ` etc
    ' you need to specify the end of line too
    <ComponentModel.Description("Caption of Field")>
    Public Property Caption As String = ""


    ' we will need to store additional information about export files 
    ' we do have a definiton (we call it an export format) which is based upon a file definition
    <ComponentModel.Description("Additional Information")>
    Public Property AdditionalInformation As String

    ''' <summary>
    ''' Array, ExpandedArray and Upload Status are the virtual types. Any other value, including an
    ''' unknown one, counts as not virtual.
    ''' </summary>
    Public Function IsVirtual() As Boolean
        Select Case FieldType
            Case DXFieldType.VirtualDXArray, DXFieldType.VirtualDXExpandedArray, DXFieldType.VirtualUploadStatus
                Return True
        End Select
        Return False
    End Function

    <JsonIgnore>
    Public ReadOnly Property MyTable As String
        Get
            ' Expects names of the form "[Table].[Field]". For "[Orders].[Id]", InStr returns 8
            ' (1-based), and Substring(1, 6) gives "Orders", dropping both brackets. Without "].["
            ' it returns "<missing>".
            Dim x As Integer = InStr(1, _FieldName, "].[")
            If x = 0 Then Return "<missing>"
            Return _FieldName.Substring(1, x - 2)
        End Get
    End Property

    Public Property Include As Boolean = True

    ''' <summary>
    ''' marks whether it is included in a join or some other code
    ''' </summary>
    <XmlIgnore>
    <JsonIgnore>
    Public Property Included As Boolean

    ''' <summary>
    ''' Excluded fields show as "&lt;Name&gt;". Otherwise a key field gets a leading "*" and a join
    ''' name is appended, e.g. "*[Orders].[Id](Join as OrderId)".
    ''' </summary>
    Public Overrides Function ToString() As String
        If Include = False Then Return "<" & Me.FieldName & ">"
        Return (IIf(Me.Key, "*", "")).ToString & Me.FieldName & (IIf(JoinName <> "", "(Join as " & JoinName & ")", "")).ToString
    End Function

    ''' <summary>
    ''' given a datcolumn we want to identify which fieldtype to import we do this always for Delimited Files and Excel Workbooks
    ''' </summary>
    ''' <param name="p_dataColumn"></param>
    ''' <returns></returns>
    Public Shared Function ConvertDataType(p_dataColumn As DataColumn) As String
        ' Decimal maps to Number, not Currency. Any type not listed, such as Guid or TimeSpan,
        ' falls back to Text.
        Select Case True
            Case p_dataColumn.DataType Is GetType(String)
                Return DXFieldType.DXText
            Case p_dataColumn.DataType Is GetType(Integer)
                Return DXFieldType.DXNumber
            Case p_dataColumn.DataType Is GetType(Double)
                Return DXFieldType.DXNumber
            Case p_dataColumn.DataType Is GetType(Single)
                Return DXFieldType.DXNumber
            Case p_dataColumn.DataType Is GetType(Decimal)
                Return DXFieldType.DXNumber 'currency
            Case p_dataColumn.DataType Is GetType(Int64)
                Return DXFieldType.DXNumber
            Case p_dataColumn.DataType Is GetType(Date)
                Return DXFieldType.DXDate
            Case p_dataColumn.DataType Is GetType(Byte)
                Return DXFieldType.DXNumber
            Case p_dataColumn.DataType Is GetType(Boolean)
                Return DXFieldType.DXTrueFalse
            Case p_dataColumn.DataType Is GetType(Byte())
                Return DXFieldType.DXBinary
            Case Else
                'No Data Type Handler
                Return DXFieldType.DXText
        End Select

    End Function


    ''' <summary>
    ''' These are the default decimal places per column type: 10 for Double, 5 for Single, 2 for
    ''' Decimal, and 0 otherwise.
    ''' </summary>
    Public Shared Function ConvertDecimals(p_datatype As Type) As Byte
        Select Case True
            Case p_datatype Is GetType(String)
                Return 0
            Case p_datatype Is GetType(Integer)
                Return 0
            Case p_datatype Is GetType(Double)
                Return 10
            Case p_datatype Is GetType(Single)
                Return 5
            Case p_datatype Is GetType(Decimal)
                Return 2
            Case p_datatype Is GetType(Int64)
                Return 0
            Case p_datatype Is GetType(Byte)
                Return 0
            Case Else
                'No Data Type Handler
                Return 0
        End Select

    End Function

    ''' <summary>
    ''' Clones Fields into the same table
    ''' </summary>
    ''' <returns></returns>
    Public Function CloneMe() As BLF_Field
        Dim x As BLF_Field
        ' Every member is a value type or a string, so this shallow copy shares no mutable state
        ' with the original. The Include and Included flags are copied too.
        x = MemberwiseClone()
        Return x
    End Function

    ''' <summary>
    ''' allows for a new field name to be passed which is used when cloning a table to another tablename
    ''' if the table gets copied then it has a source value in in the where clause
    ''' </summary>
    ''' <param name="NewFieldName"></param>
    ''' <returns></returns>
    Public Function CloneMe(NewFieldName As String) As BLF_Field
        Dim x As BLF_Field
        x = MemberwiseClone()
        ' The name goes through the setter, so it is trimmed. Filter and join name are cleared so
        ' that the copy carries no conditions from the source table.
        x.FieldName = NewFieldName
        x.Filter = "" 'This is a new table and the filter should be different - resolve clears the filter
        x.JoinName = ""
        Return x
    End Function

    Public Structure DXFieldType
        Public Const DXText As String = "Text"
        Public Const DXNumber As String = "Number"
        Public Const DXDate As String = "Date"
        Public Const DXCurrency As String = "Currency"
        Public Const DXTrueFalse As String = "TrueFalse"
        Public Const DXBinary As String = "Binary"
        Public Const VirtualDXArray As String = "Array"
        Public Const VirtualDXExpandedArray As String = "ExpandedArray"
        Public Const VirtualUploadStatus As String = "Upload Status"
    End Structure

    ''' <summary>
    ''' A key Text field with no length is given 50. The Key, FieldType and FieldLength setters all
    ''' call this, so in any setting order a key Text field cannot be left at length 0 through them.
    ''' </summary>
    Public Sub CorrectField()
        If _Key = True And _FieldType = "Text" And _fieldLength = 0 Then
            _fieldLength = 50
        End If
    End Sub

    ''' <summary>
    ''' IF THE fILTER IS BLANK IE NOTHING THEN IT EXECUTES TRUE
    ''' MEANING WHOEVER CALLED IT DOES NOT NEED TO INTERPRET THE PROPERTY AS BLANK AND RETURN TRUE
    ''' SAME GOES FOR THE TABLE
    ''' BUT THEN URL OPENER WANTS THE WEBSITE TO RETURN FALSE , SO WE MIGHT HAVE TO REMOVE IT FROM THE SHARED FUNCTIONS 
    ''' BECAUSE WE NOW WANT DXOBJECT  AND NOT DXO AS A PARAMETER 
    ''' </summary>
    ''' <param name="ActualValue"></param>
    ''' <param name="DXO"></param>
    ''' <returns></returns>
    Public Function ProcessFilter(ActualValue As Object, DXO As _BL_GENERICITem_BaseClass) As Boolean
        ' Nothing is checked before Trim, so a missing filter passes every value.
        If Filter Is Nothing Then Return True 'NO FILTER
        If Filter.Trim = "" Then Return True 'NO FILTER

        Dim TrimmedFilter As String = Filter.TrimStart(" ".ToCharArray)
        ' The command is the first space-separated word, upper-cased. It must be followed by a
        ' space: "> 100" gives ">" and "100", but ">100" is taken whole as the command.
        Dim FC As String = TrimmedFilter.Split(" ".ToCharArray, 2, StringSplitOptions.RemoveEmptyEntries)(0).ToUpper
        'Ok so we know the filter by now and we are ready to calculate the filter
        Dim FV As String = DXO.DXCP(Mid(TrimmedFilter, FC.Length + 1).Trim, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Nothing)

        Try
            Select Case FieldType
                Case DXFieldType.DXText
                    Dim UnquotedFilterValue As String = DXC.UnQuote(FV, "'")
                    Return ExecuteFilter(FC, UnquotedFilterValue, ActualValue.ToString)
                Case DXFieldType.DXNumber, DXFieldType.DXCurrency
                    ' When the actual value comes back empty from NZ, a Number or Currency filter
                    ' does not match, and CDbl is never given an empty value.
                    If DXC.NZ(ActualValue, "") = "" Then Return False
                    Return ExecuteFilter(FC, CDbl(FV), CDbl(ActualValue))

                Case DXFieldType.DXDate
                    ' As with numbers, an empty date never matches, and CDate is never given an
                    ' empty value.
                    If DXC.NZ(ActualValue, "") = "" Then Return False
                    Return ExecuteFilter(FC, CDate(FV), CDate(ActualValue))

                Case Else
                    ' Only Text, Number, Currency and Date are filterable. This is thrown inside
                    ' the Try, so callers see it wrapped with the field name.
                    Throw New Exception("Filter is not supported on this data type")
            End Select
        Catch ex As Exception
            ' Every failure, including a bad conversion of the filter or actual value, is rethrown
            ' with the field name and the original exception kept as the inner exception.
            Throw New Exception("Filter could not be processed for " & FieldName, ex)
        End Try
    End Function

    ''' <summary>
    ''' Brings a filter typed into the field grid into the form ProcessFilter reads: one of the
    ''' FilterCommands in upper case, one space, then the value, e.g. "&gt;100" becomes "&gt; 100".
    ''' Returns Nothing when the filter suits FieldType, else the reason. A value holding a DX token
    ''' (#) is only known at run time, so its type is not checked here.
    ''' </summary>
    Public Shared Function FormatFilter(ByRef Filter As String, FieldType As String, DXTable As _BLT_Table_BaseClass) As String
        If Filter Is Nothing OrElse Filter.Trim = "" Then
            Filter = ""
            Return Nothing
        End If
        Dim TrimmedFilter As String = Filter.Trim
        ' Longest first, so "<=" is not read as "<" followed by "= ...".
        Dim FC As String = FilterCommands.OrderByDescending(Function(x) x.Length).FirstOrDefault(Function(x) TrimmedFilter.StartsWith(x, StringComparison.InvariantCultureIgnoreCase))
        If FC Is Nothing Then Return "A filter starts with one of " & String.Join(" ", FilterCommands)
        Dim FV As String = TrimmedFilter.Substring(FC.Length).Trim
        If FV = "" Then Return $"The filter {FC} has no value"
        Filter = FC & " " & FV
        If FV.Contains("#") Then Return Nothing

        Select Case FieldType
            Case DXFieldType.DXText
                Return Nothing
            Case DXFieldType.DXNumber, DXFieldType.DXCurrency
                If FC = "LIKE" Then Return "LIKE is only supported on Text fields"
                If Not IsNumeric(FV) Then Return $"{FV} is not a number"
            Case DXFieldType.DXDate
                If FC = "LIKE" Then Return "LIKE is only supported on Text fields"
                If Not IsDate(DXC.UnQuote(FV, "'")) Then Return $"{FV} is not a date"
            Case Else
                Return "Filter is not supported on this data type"
        End Select
        Return Nothing
    End Function


    ''' <summary>
    ''' When supplying a value which is quotes within the code , the quotes have to be escaped using doublequotes
    ''' when we are working out if one field if less than another field we use strings with quotes and the execute filter routine then unquotes the string before comparing 
    ''' </summary>
    ''' <param name="Command"></param>
    ''' <param name="FilterValue"></param>
    ''' <param name="ActualValue"></param>
    ''' <returns></returns>
    Public Function ExecuteFilter(ByVal Command As String, FilterValue As String, ActualValue As String) As Boolean
        ' The filter value is on the left, so each test is written reversed. ">" means the actual
        ' value is greater than the filter, hence FilterValue < ActualValue. The Double and Date
        ' overloads follow the same rule.
        Select Case Command
            Case "=", "EQ"
                Return FilterValue = ActualValue
            Case "<>", "NE"
                Return FilterValue <> ActualValue
            Case ">", "GT"
                ' This is an ordinal string comparison through the = and < operators, so "10" is
                ' less than "9".
                Return FilterValue < ActualValue
            Case "<", "LT"
                Return FilterValue > ActualValue
            Case "<=", "LE"
                Return FilterValue >= ActualValue
            Case ">=", "GE"
                Return FilterValue <= ActualValue
            Case "LIKE"
                'value would normally be in single quotes
                'if the like contains % then it will be a like statement so we should remove the single quotes
                'use % as * , use _ as ? and use ^ as !
                Return ActualValue Like FilterValue.Replace("%", "*").Replace("_", "?").Replace("^", "!")
            Case Else
                ' Only the text overload throws on an unknown command. The Double and Date
                ' overloads return False instead.
                Throw New Exception("No such Filter Command: " & Command)
        End Select

    End Function

    Public Function ExecuteFilter(ByVal Command As String, FilterValue As Double, ActualValue As Double) As Boolean
        Select Case Command
            Case "=", "EQ"
                Return FilterValue = ActualValue
            Case "<>", "NE"
                Return FilterValue <> ActualValue
            Case ">", "GT"
                Return FilterValue < ActualValue
            Case "<", "LT"
                Return FilterValue > ActualValue
            Case "<=", "LE"
                Return FilterValue >= ActualValue
            Case ">=", "GE"
                Return FilterValue <= ActualValue
            Case Else
                ' An unknown or text-only command such as LIKE falls through here and matches
                ' nothing.
                Return False
        End Select

    End Function

    Public Function ExecuteFilter(ByVal Command As String, FilterValue As Date, ActualValue As Date) As Boolean
        Select Case Command
            Case "=", "EQ"
                Return FilterValue = ActualValue
            Case "<>", "NE"
                Return FilterValue <> ActualValue
            Case ">", "GT"
                Return FilterValue < ActualValue
            Case "<", "LT"
                Return FilterValue > ActualValue
            Case "<=", "LE"
                Return FilterValue >= ActualValue
            Case ">=", "GE"
                Return FilterValue <= ActualValue
            Case Else
                Return False
        End Select

    End Function

    Public Overloads Shared Sub AddMenu(ContextMenu As Windows.Forms.ContextMenuStrip, onclickEvent As EventHandler)
        Dim MenuItem As Windows.Forms.ToolStripItem = Nothing
        ' Each item's Tag holds its own template text, so the click handler can read which filter
        ' was chosen.
        For Each Item As String In {"= 'value'", "< 'value'", "> 'value'", "<> 'value'", "LIKE 'value%'"}.ToList
            MenuItem = ContextMenu.Items.Add(Item)
            MenuItem.Tag = Item
            AddHandler MenuItem.Click, onclickEvent
        Next

    End Sub


    ''' <summary>
    ''' Compares the basic datatypes between otherfields with this one to see if they match 
    ''' </summary>
    ''' <param name="OtherField"></param>
    ''' <param name="IgnoreTable">by default it is false, indicating the table must match. Can be set to true and then only the fieldname minus the table name will be compared</param>
    ''' <returns></returns>
    Public Function MatchesNameAndType(OtherField As BLF_Field, IgnoreTable As Boolean) As Boolean
        If IgnoreTable = True Then
            ' With IgnoreTable, only the text after the first dot is compared, so "[A].[Id]"
            ' matches "[B].[Id]". Types are not compared.
            If NakedFieldName(OtherField.FieldName) <> NakedFieldName(Me.FieldName) Then Return False
        Else
            If OtherField.FieldName <> FieldName Then Return False
        End If

        Return True
    End Function

    Public Shared Function NakedFieldName(ThisFieldName As String) As String
        ' A name without a dot is returned unchanged. With one, everything up to and including the
        ' first dot is dropped, e.g. "[Orders].[Id]" becomes "[Id]".
        If ThisFieldName.Contains(".") Then Return ThisFieldName.Substring((ThisFieldName.IndexOf(".") + 1))
        Return ThisFieldName
    End Function
End Class
