''' <summary>
''' Matches fields of a new table to expected fields by name and attaches them. An instance holds
''' the expected name, type, length and decimals of one field, and AttachMetoNewDataTableField finds
''' that field in a table and stamps its JoinName. The shared MatchFields drives automatic mapping:
''' GetFieldMatchProbabilities scores every candidate with StripString and ComputeStringDistance,
''' and the best score per field is kept or replaced by the NoMappingAvailable sentinel. The shared
''' methods keep no state between calls, apart from that one sentinel instance.
''' </summary>
Public Class BL_IDI
    Public Sub New()

    End Sub

    Public Property UniqueObjectName As String

    Public Property ExpectedName As String

    Public Property MatchingLogic As EnumMatchingLogic

    Public Enum EnumMatchingLogic
        ExactMatch
        ForgiveCasing
        ForgiveMinorDifferences
        MatchIfPossible
    End Enum

    Public Property ExpectedDataType As BLF_Field.DXFieldType
    Public Property ExpectedDataLength As Integer?
    Public Property ExpectedDecimals As Integer?
    Public Property Required As Boolean?
    Public Property Sensitive As Boolean?

    Public Property JoinableIDIObjects As List(Of BL_IDI)

    Public Function AttachMetoNewDataTableField(NewDXTable As _BLT_Table_BaseClass) As Boolean
        Dim TargetDXField As BLF_Field
        ' The lookup compares FieldName with = against ExpectedName, so every matching mode starts
        ' from the same exact-name candidate.
        TargetDXField = NewDXTable.Fields.Find(Function(x) x.FieldName = Me.ExpectedName)

        ' Only ExactMatch adds checks; the other three modes attach whenever Find returned a
        ' field. The length and decimals comparisons are on nullable Integers, so an unset
        ' expectation yields Nothing, which If treats as False, and that check is skipped.
        Select Case Me.MatchingLogic
            Case EnumMatchingLogic.ExactMatch
                If TargetDXField Is Nothing OrElse TargetDXField.FieldName <> Me.ExpectedName Then Return False
                If TargetDXField.FieldLength <> ExpectedDataLength Then Return False
                If TargetDXField.Decimals <> ExpectedDecimals Then Return False
            Case EnumMatchingLogic.ForgiveCasing
            Case EnumMatchingLogic.ForgiveMinorDifferences
            Case EnumMatchingLogic.MatchIfPossible
        End Select

        ' A missing field fails, Required or not, as there is no field to attach to.
        If TargetDXField Is Nothing Then Return False

        TargetDXField.JoinName = Me.UniqueObjectName
        Return True
    End Function

    ''' <summary>
    ''' Shared sentinel with a Nothing FieldName, used as SourceField for every unmatched field, so
    ''' callers can test for it by reference or by FieldName Is Nothing; its MatchProbability stays
    ''' 0.
    ''' </summary>
    Private Shared NoMappingAvailable As New BLF_Field With {
                                        .FieldName = Nothing
                                        }

    ''' <summary>
    ''' The threshold is inclusive: a best score equal to ProbabilityThreshold is accepted. The
    ''' result has one entry per FieldsToMatch item, in the same order.
    ''' </summary>
    Public Shared Function MatchFields(ProbabilityThreshold As Integer, FieldsToMatch As List(Of BLF_Field), NewAvailableFields As List(Of BLF_Field)) As List(Of FieldMatchPossibility)
        Dim BestMatches = New List(Of FieldMatchPossibility)
        Dim AllPossibilities = New List(Of FieldMatchPossibility)
        Dim BestMatch As BL_IDI.FieldMatchPossibility

        For Each FieldToMatch In FieldsToMatch
            AllPossibilities.AddRange(GetFieldMatchProbabilities(FieldToMatch, NewAvailableFields))
            ' Each field's possibilities arrive sorted by descending score, so the first entry in
            ' AllPossibilities whose TargetField is this field is its highest score; among ties it
            ' is the earliest available field.
            BestMatch = AllPossibilities.FirstOrDefault(Function(x) x.TargetField Is FieldToMatch)

            If BestMatch IsNot Nothing AndAlso BestMatch.MatchProbability >= ProbabilityThreshold Then
                BestMatches.Add(New BL_IDI.FieldMatchPossibility With {
                                .TargetField = FieldToMatch,
                                .SourceField = BestMatch.SourceField,
                                .MatchProbability = BestMatch.MatchProbability
                                })
            Else
                BestMatches.Add(New BL_IDI.FieldMatchPossibility With {
                                .TargetField = FieldToMatch,
                                .SourceField = NoMappingAvailable
                                })
            End If

        Next


        Return BestMatches
    End Function
    Public Class FieldMatchPossibility
        Public Property TargetField As BLF_Field
        Public Property SourceField As BLF_Field
        Public Property MatchProbability As Integer
    End Class

    Public Shared Function StripString(ClothedString As String) As String
        Dim result As String

        If ClothedString Is Nothing Then
            Return Nothing
        Else
            ' Keeps letters and digits and uppercases them, so "Cust_Name Text" becomes
            ' "CUSTNAMETEXT" and then "CUSTNAME".
            result = New String(ClothedString.Where(Function(c) Char.IsLetterOrDigit(c)).Select(Function(c) CChar(c)).ToArray())
            result = result.ToUpper
            ' Suffixes are checked in this order, each removed at most once: "CUSTOMERCODEID"
            ' loses ID and then CODE, giving "CUSTOMER", but "CUSTOMERIDCODE" only loses CODE.
            For Each ch In New List(Of String) From {"TEXT", "NUMBER", "ID", "CODE"}
                If result.EndsWith(ch) Then result = result.Substring(0, result.Length - ch.Length)
            Next
            Return result
        End If

    End Function

    Public Shared Function GetFieldMatchProbabilities(FieldToMatch As BLF_Field, AvailableFields As List(Of BLF_Field)) As List(Of BL_IDI.FieldMatchPossibility)
        Dim MatchProbabilities = New List(Of BL_IDI.FieldMatchPossibility)
        Dim Probability As Integer
        Dim FieldFirstPart As String
        Dim FieldLastPart As String
        Dim FieldToMatchSCore As String = StripString(FieldToMatch.FieldName)

        ' Only fields with Include set and IsVirtual clear are scored.
        For Each availableField In AvailableFields.Where(Function(x) (x.Include And Not x.IsVirtual))

            ' For "[Orders].CustomerId" the zero-based IndexOf of the first dot is used as the
            ' length for the one-based Mid, giving "[Orders]" and so "ORDERS"; starting at IndexOf
            ' + 2 gives "CustomerId" and so "CUSTOMER".
            If availableField.FieldName.Contains("].") Then
                FieldFirstPart = StripString(Mid(availableField.FieldName, 1, availableField.FieldName.IndexOf(".")))
                FieldLastPart = StripString(Mid(availableField.FieldName, availableField.FieldName.IndexOf(".") + 2))
            Else
                FieldFirstPart = ""
                FieldLastPart = StripString(availableField.FieldName)
            End If

            Select Case True
                Case availableField.FieldName = FieldToMatch.FieldName
                    Probability = 99 'Exact match
                ' Without a bracket prefix FieldFirstPart is empty, so a stripped-name match
                ' already scores 95 here; 90 is only reached when just the last part of a
                ' bracketed name matches.
                Case FieldFirstPart & FieldLastPart = FieldToMatchSCore
                    Probability = 95 'Plain text match match (with brackets values)
                Case FieldToMatchSCore = FieldLastPart
                    Probability = 90 'Plain text match match
                Case Else
                    Dim distance = ComputeStringDistance(FieldLastPart, FieldToMatchSCore)

                    If FieldToMatch.FieldName.Length = 0 Then
                        Probability = 0
                    Else
                        ' Scales edit distance by the raw name length of FieldToMatch: "CustName"
                        ' against "CustomerName" has a distance of 4 between CUSTNAME and
                        ' CUSTOMERNAME, giving 80 - CInt(4 / 8 * 70) = 45.
                        Probability = Math.Max(80 - CInt(distance / FieldToMatch.FieldName.Length * 70), 0)
                    End If
            End Select

            ' A type mismatch costs 10 after the floor of 0, so scores range from -10 to 99.
            If availableField.FieldType <> FieldToMatch.FieldType Then Probability = Probability - 10
            MatchProbabilities.Add(New BL_IDI.FieldMatchPossibility With {.TargetField = FieldToMatch, .SourceField = availableField, .MatchProbability = Probability})
        Next
        ' OrderByDescending is stable, so tied candidates keep the order of AvailableFields.
        MatchProbabilities = MatchProbabilities.OrderByDescending(Function(x) x.MatchProbability).ToList

        Return MatchProbabilities

    End Function

    ''' <summary>
    ''' Edit distance that counts insertions, deletions, substitutions and swaps of two adjacent
    ''' characters as one step each, so "AB" to "BA" is 1. A null string counts as empty.
    ''' </summary>
    Public Shared Function ComputeStringDistance(string1 As String, string2 As String) As Integer
        Dim cost As Integer
        Dim min1 As Integer
        Dim min2 As Integer
        Dim min3 As Integer
        Dim IFirstIndex As Integer
        Dim JSecondIndex As Integer
        Dim string1Length As Integer
        Dim string2Length As Integer
        Dim distance As Integer(,)
        Select Case True
            Case String.IsNullOrEmpty(string1) And String.IsNullOrEmpty(string2)
                Return 0
            Case String.IsNullOrEmpty(string1)
                Return string2.Length
            Case String.IsNullOrEmpty(string2)
                Return string1.Length
            Case Else
                string1Length = string1.Length
                string2Length = string2.Length
                ' The table is (length1 + 1) by (length2 + 1); row 0 and column 0 hold the cost of
                ' building a prefix from nothing.
                ReDim distance(string1Length, string2Length)
                For IFirstIndex = 0 To distance.GetUpperBound(0)
                    distance(IFirstIndex, 0) = IFirstIndex
                Next
                For JSecondIndex = 0 To distance.GetUpperBound(1)
                    distance(0, JSecondIndex) = JSecondIndex
                Next
                For IFirstIndex = 1 To distance.GetUpperBound(0)
                    For JSecondIndex = 1 To distance.GetUpperBound(1)
                        If string1(IFirstIndex - 1) = string2(JSecondIndex - 1) Then
                            cost = 0
                        Else
                            cost = 1
                        End If
                        min1 = distance(IFirstIndex - 1, JSecondIndex) + 1
                        min2 = distance(IFirstIndex, JSecondIndex - 1) + 1
                        min3 = distance(IFirstIndex - 1, JSecondIndex - 1) + cost
                        distance(IFirstIndex, JSecondIndex) = Math.Min(min1, Math.Min(min2, min3))
                        ' When the last two characters are swapped between the strings, a step
                        ' from two cells back diagonally is allowed; cost is 1 there unless both
                        ' characters are equal.
                        If (IFirstIndex > 1 _
                            AndAlso JSecondIndex > 1 _
                            AndAlso string1(IFirstIndex - 1) = string2(JSecondIndex - 2) _
                            AndAlso string1(IFirstIndex - 2) = string2(JSecondIndex - 1)) Then distance(IFirstIndex, JSecondIndex) = Math.Min(distance(IFirstIndex, JSecondIndex), distance(IFirstIndex - 2, JSecondIndex - 2) + cost)
                    Next
                Next
                Return distance(distance.GetUpperBound(0), distance.GetUpperBound(1))
        End Select
    End Function

End Class
