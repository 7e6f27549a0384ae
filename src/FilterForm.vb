''' <summary>
''' Lets the user edit a filter condition for one grid column in a modal dialog, and turns that
''' condition into a filter-expression string. ShowFilterForm works on a copy, either new or cloned,
''' and binds the value boxes, the NOT check box and the operator combo to that copy. It then maps
''' the dialog result: OK returns the edited copy, Clear (No) returns Nothing, and any other close
''' returns the caller's object unchanged. FilterObject.GetSQLFilter builds the expression from the
''' operation, the column name in square brackets and values quoted according to the column's value
''' type.
''' </summary>
Public Class FilterForm

    ''' <summary>
    ''' Working copy that the dialog's controls bind to; it is returned only when the dialog closes
    ''' with OK.
    ''' </summary>
    Public NewFilterObject As FilterObject

    Public Shared Function ShowFilterForm(ByVal Column As DataGridViewColumn, ByVal CurrentFilterObject As FilterObject) As FilterObject

        Using NewFilterForm As New FilterForm

            If CurrentFilterObject Is Nothing Then
                ' A new filter starts as Equal and not negated, with both values Nothing, which
                ' Quote renders as '' for string columns.
                NewFilterForm.NewFilterObject = New FilterObject() With {.Column = Column, .Operation = FilterObject.EnumOperations.Equal, .Negate = False}
            Else
                ' Editing a clone leaves the caller's object untouched, so a cancelled dialog can
                ' hand it back as it was.
                NewFilterForm.NewFilterObject = CurrentFilterObject.Clone
            End If

            ' Setup Binding, Textboxes, Operators etc
            NewFilterForm.ButtonApply.DialogResult = DialogResult.OK
            ' ButtonApply is both the accept button and an OK result, so pressing Enter closes the
            ' dialog with OK.
            NewFilterForm.AcceptButton = NewFilterForm.ButtonApply
            NewFilterForm.CancelButton = NewFilterForm.CancelButton
            NewFilterForm.LabelFieldName.Text = NewFilterForm.NewFilterObject.Column.Name
            ' These bindings use the default update mode, so edits reach NewFilterObject when each
            ' control is validated.
            NewFilterForm.TextBoxMyValue.DataBindings.Add(New Binding("Text", NewFilterForm.NewFilterObject, "MyValue"))
            NewFilterForm.TextBoxMyValue2.DataBindings.Add(New Binding("Text", NewFilterForm.NewFilterObject, "MyValue2"))
            NewFilterForm.CheckBoxNOT.DataBindings.Add(New Binding("Checked", NewFilterForm.NewFilterObject, "Negate"))
            ' The combo lists every operation in enum order, and its SelectedItem is bound to
            ' Operation.
            NewFilterForm.ComboBoxOperator.DataSource = [Enum].GetValues(GetType(FilterObject.EnumOperations))
            NewFilterForm.ComboBoxOperator.DataBindings.Add(New Binding("SelectedItem", NewFilterForm.NewFilterObject, "Operation"))

            NewFilterForm.StartPosition = FormStartPosition.CenterParent

            Select Case NewFilterForm.ShowDialog()
                Case DialogResult.OK
                    Return NewFilterForm.NewFilterObject
                Case DialogResult.No
                    Return Nothing
                Case Else
                    ' Cancel or closing the window lands here and returns CurrentFilterObject,
                    ' which is Nothing when no filter existed.
                    Return CurrentFilterObject
            End Select

        End Using

    End Function

    Private Sub Button1_Apply(sender As Object, e As EventArgs) Handles ButtonApply.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' The No result tells ShowFilterForm to return Nothing, which removes the filter.
    ''' </summary>
    Private Sub Button2_Clear(sender As Object, e As EventArgs) Handles ButtonClear.Click
        Me.DialogResult = DialogResult.No
        Me.Close()
    End Sub

    Private Sub ComboBoxOperator_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxOperator.SelectedIndexChanged
        ' Between needs two values, Missing needs none, and every other operation needs one, so
        ' the value boxes are shown to match.
        Select Case CType(ComboBoxOperator.SelectedItem, FilterObject.EnumOperations)
            Case FilterObject.EnumOperations.Between
                TextBoxMyValue.Visible = True
                TextBoxMyValue2.Visible = True
            Case FilterObject.EnumOperations.Missing
                TextBoxMyValue.Visible = False
                TextBoxMyValue2.Visible = False
            Case Else
                TextBoxMyValue.Visible = True
                TextBoxMyValue2.Visible = False
        End Select
    End Sub
End Class

Public Class FilterObject

    ''' <summary>
    ''' Supplies both the bracketed name and the ValueType that Quote relies on, so it must be set
    ''' before GetSQLFilter runs.
    ''' </summary>
    Public Column As System.Windows.Forms.DataGridViewColumn
    Public Property Negate As Boolean
    Public Property Operation As EnumOperations
    Public Property MyValue As String
    Public Property MyValue2 As String

    ''' <summary>
    ''' Example: an Int32 column Age with Between, MyValue "5" and MyValue2 "10" gives " ( [Age]
    ''' &gt;= 5 AND [Age] &lt;= 10 )".
    ''' </summary>
    Public Function GetSQLFilter() As String

        Dim Value As String

        Select Case Me.Operation

            Case EnumOperations.Equal
                Value = Bracket(Me.Column.Name) & " = " & Quote(Me.MyValue)

            Case EnumOperations.Between
                Value = Bracket(Me.Column.Name) & " >= " & Quote(Me.MyValue) & " AND " & Bracket(Me.Column.Name) & " <= " & Quote(Me.MyValue2)

            Case EnumOperations.Greater
                Value = Bracket(Me.Column.Name) & " > " & Quote(Me.MyValue)

            Case EnumOperations.Less
                Value = Bracket(Me.Column.Name) & " < " & Quote(Me.MyValue)

            Case EnumOperations.Missing
                ' For string columns, null, empty and all-space values all count as missing; other
                ' types test only for NULL.
                If Me.Column.ValueType.ToString = "System.String" Then
                    Value = String.Format("  TRIM(ISNULL({0},'')) = '' ", Bracket(Me.Column.Name))
                Else
                    Value = String.Format("  {0} Is NULL  ", Bracket(Me.Column.Name))
                End If

            Case EnumOperations.InList
                ' Each comma-separated item is trimmed and quoted, so "a, b" on a string column
                ' Name gives " [Name] IN ('a','b') ".
                Dim ListValues As IEnumerable(Of String) = Split(Me.MyValue, ",").Select(Function(x) Quote(Trim(x)))
                Value = String.Format(" {0} IN ({1}) ", Bracket(Me.Column.Name), String.Join(",", ListValues))

            Case EnumOperations.Pattern
                Value = Bracket(Me.Column.Name) & " LIKE " & Quote(Me.MyValue)

            Case EnumOperations.HasSpecialCharacters
                ' Each special character gets its own LIKE test, and the tests are joined with OR.
                ' Square brackets make * and % literal characters rather than wildcards.
                Value = String.Format("{0} LIKE '[*]' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '[%]' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '!' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '?' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '@' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '#' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '$' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '^' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '&' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '(' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE ')' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '=' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '+' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '/' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '`' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '~' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '|' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '\' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '_' OR ", Bracket(Me.Column.Name))
                Value &= String.Format("{0} LIKE '?' ", Bracket(Me.Column.Name))

        End Select

        ' The parentheses keep multi-part conditions such as Between and the OR chain together, so
        ' NOT negates all of them.
        Select Case Me.Negate
            Case False
                Value = " ( " & Value & " )"
            Case True
                Value = " NOT ( " & Value & " )"
        End Select

        Return Value

    End Function

    ''' <summary>
    ''' Formats a literal by column type. Strings are single-quoted with inner quotes doubled, so
    ''' O'Brien becomes 'O''Brien'. Dates go through CDate, which throws on text that is not a date.
    ''' Other types pass numeric text or Nothing through unchanged and quote anything else as a
    ''' string.
    ''' </summary>
    Private Function Quote(ByVal Value As String) As String
        Select Case Me.Column.ValueType.ToString
            Case "System.String"
                If Value Is Nothing Then
                    Return "''"
                Else
                    Return String.Format("'{0}'", Value.Replace("'", "''"))
                End If
            ' Dates are written as #yyyy-MM-dd#, so the time of day is dropped.
            Case "System.Date", "System.DateTime"
                Return String.Format("#{0}#", Format(CDate(Value), "yyyy-MM-dd"))
            Case Else
                ' int, Single, smallint, Double etc...
                If Value Is Nothing OrElse IsNumeric(Value) Then
                    Return Value
                End If
                Return String.Format("'{0}'", Value.Replace("'", "''"))
        End Select
    End Function

    ''' <summary>
    ''' Square brackets let column names that contain spaces appear in the expression.
    ''' </summary>
    Private Function Bracket(ByVal FieldName As String) As String
        Return String.Format("[{0}]", FieldName)
    End Function

    Public Enum EnumOperations
        [Equal]
        [Greater]
        [Less]
        [Missing]
        [Between]
        [Pattern]
        [InList]
        [HasSpecialCharacters]
    End Enum

    ''' <summary>
    ''' The copy shares the same DataGridViewColumn reference, while the values, Negate and
    ''' Operation are copied.
    ''' </summary>
    Public Function Clone() As FilterObject

        Return New FilterObject() With {.Column = Me.Column, .MyValue = Me.MyValue, .MyValue2 = Me.MyValue2, .Negate = Me.Negate, .Operation = Me.Operation}

    End Function

End Class
