Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Instance members of .NET 5 and later that .NET Framework 4.8 lacks, as extension methods with
''' the same behaviour, for the calls the program makes. An instance member of the same signature
''' always wins over these, so they only serve where the framework has no such member.
''' </summary>
Public Module NetFrameworkCompat

    ''' <summary>String.Contains(String, StringComparison): True when value occurs in s under the given comparison.</summary>
    <Extension>
    Public Function Contains(s As String, value As String, comparisonType As StringComparison) As Boolean
        Return s.IndexOf(value, comparisonType) >= 0
    End Function

    ''' <summary>String.Replace(String, String, StringComparison): every occurrence of oldValue, found under the given comparison, is replaced by newValue (Nothing is an empty string).</summary>
    <Extension>
    Public Function Replace(s As String, oldValue As String, newValue As String, comparisonType As StringComparison) As String
        If oldValue Is Nothing Then Throw New ArgumentNullException(NameOf(oldValue))
        If oldValue.Length = 0 Then Throw New ArgumentException("String cannot be of zero length.", NameOf(oldValue))
        If comparisonType = StringComparison.Ordinal Then Return s.Replace(oldValue, newValue)
        Dim sb As New System.Text.StringBuilder
        Dim start As Integer = 0
        Dim found As Integer = s.IndexOf(oldValue, start, comparisonType)
        If found < 0 Then Return s
        Do While found >= 0
            sb.Append(s, start, found - start).Append(newValue)
            start = found + oldValue.Length
            If start >= s.Length Then Exit Do
            found = s.IndexOf(oldValue, start, comparisonType)
        Loop
        sb.Append(s, start, s.Length - start)
        Return sb.ToString
    End Function

    ''' <summary>String.Replace(String, String, Boolean, CultureInfo): as above, comparing with culture's rules (Nothing is the current culture), ignoring case when ignoreCase.</summary>
    <Extension>
    Public Function Replace(s As String, oldValue As String, newValue As String, ignoreCase As Boolean, culture As CultureInfo) As String
        If oldValue Is Nothing Then Throw New ArgumentNullException(NameOf(oldValue))
        If oldValue.Length = 0 Then Throw New ArgumentException("String cannot be of zero length.", NameOf(oldValue))
        Dim ci As CompareInfo = If(culture, CultureInfo.CurrentCulture).CompareInfo
        Dim options As CompareOptions = If(ignoreCase, CompareOptions.IgnoreCase, CompareOptions.None)
        Dim sb As New System.Text.StringBuilder
        Dim start As Integer = 0
        Dim found As Integer = ci.IndexOf(s, oldValue, start, options)
        If found < 0 Then Return s
        Do While found >= 0
            sb.Append(s, start, found - start).Append(newValue)
            start = found + oldValue.Length
            If start >= s.Length Then Exit Do
            found = ci.IndexOf(s, oldValue, start, options)
        Loop
        sb.Append(s, start, s.Length - start)
        Return sb.ToString
    End Function

    ''' <summary>String.Split(String, StringSplitOptions): splits at every occurrence of the whole separator string; a separator that is Nothing or empty leaves s whole.</summary>
    <Extension>
    Public Function Split(s As String, separator As String, options As StringSplitOptions) As String()
        If String.IsNullOrEmpty(separator) Then
            If s.Length = 0 AndAlso options = StringSplitOptions.RemoveEmptyEntries Then Return New String() {}
            Return New String() {s}
        End If
        Return s.Split(New String() {separator}, options)
    End Function

    ''' <summary>String.Split(Char, StringSplitOptions): splits at every occurrence of separator.</summary>
    <Extension>
    Public Function Split(s As String, separator As Char, options As StringSplitOptions) As String()
        Return s.Split(New Char() {separator}, options)
    End Function

    ' This module sits in the program's own namespace, so its names hide the Visual Basic runtime's
    ' Strings.Replace and Strings.Split from unqualified calls; these two pass such calls on unchanged
    ' (Compare defaults to Binary, the project's Option Compare).
    Public Function Replace(Expression As String, Find As String, Replacement As String, Optional Start As Integer = 1, Optional Count As Integer = -1, Optional Compare As CompareMethod = CompareMethod.Binary) As String
        Return Strings.Replace(Expression, Find, Replacement, Start, Count, Compare)
    End Function

    Public Function Split(Expression As String, Optional Delimiter As String = " ", Optional Limit As Integer = -1, Optional Compare As CompareMethod = CompareMethod.Binary) As String()
        Return Strings.Split(Expression, Delimiter, Limit, Compare)
    End Function

    ''' <summary>HttpContent.ReadAsStringAsync(CancellationToken): the body as a string; a cancelled token ends the wait with OperationCanceledException.</summary>
    <Extension>
    Public Async Function ReadAsStringAsync(content As HttpContent, cancellationToken As CancellationToken) As Task(Of String)
        cancellationToken.ThrowIfCancellationRequested()
        Dim readTask As Task(Of String) = content.ReadAsStringAsync()
        If cancellationToken.CanBeCanceled Then
            Dim canceled As New TaskCompletionSource(Of Boolean)
            Using cancellationToken.Register(Sub() canceled.TrySetResult(True))
                If Await Task.WhenAny(readTask, canceled.Task).ConfigureAwait(False) IsNot readTask Then
                    Throw New OperationCanceledException(cancellationToken)
                End If
            End Using
        End If
        Return Await readTask.ConfigureAwait(False)
    End Function

    ''' <summary>HttpContent.ReadAsStream(): the body as a stream, read synchronously.</summary>
    <Extension>
    Public Function ReadAsStream(content As HttpContent) As IO.Stream
        Return Task.Run(Function() content.ReadAsStreamAsync()).GetAwaiter().GetResult()
    End Function

    ''' <summary>Dictionary.TryAdd: adds the pair and returns True, or returns False and leaves the dictionary unchanged when the key is already there.</summary>
    <Extension>
    Public Function TryAdd(Of TKey, TValue)(dictionary As Dictionary(Of TKey, TValue), key As TKey, value As TValue) As Boolean
        If dictionary.ContainsKey(key) Then Return False
        dictionary.Add(key, value)
        Return True
    End Function

    ''' <summary>Enumerable.FirstOrDefault(source, defaultValue): the first element, or defaultValue when source is empty.</summary>
    <Extension>
    Public Function FirstOrDefault(Of TSource)(source As IEnumerable(Of TSource), defaultValue As TSource) As TSource
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        For Each item In source
            Return item
        Next
        Return defaultValue
    End Function

    ''' <summary>Enumerable.FirstOrDefault(source, predicate, defaultValue): the first element that satisfies predicate, or defaultValue when none does.</summary>
    <Extension>
    Public Function FirstOrDefault(Of TSource)(source As IEnumerable(Of TSource), predicate As Func(Of TSource, Boolean), defaultValue As TSource) As TSource
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        If predicate Is Nothing Then Throw New ArgumentNullException(NameOf(predicate))
        For Each item In source
            If predicate(item) Then Return item
        Next
        Return defaultValue
    End Function

    ''' <summary>Enumerable.SkipLast: every element of source except the last count (all of them when count is 0 or less).</summary>
    <Extension>
    Public Function SkipLast(Of TSource)(source As IEnumerable(Of TSource), count As Integer) As IEnumerable(Of TSource)
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        If count <= 0 Then Return source.Skip(0)
        Return SkipLastIterator(source, count)
    End Function

    Private Iterator Function SkipLastIterator(Of TSource)(source As IEnumerable(Of TSource), count As Integer) As IEnumerable(Of TSource)
        Dim held As New Queue(Of TSource)
        For Each item In source
            If held.Count = count Then Yield held.Dequeue()
            held.Enqueue(item)
        Next
    End Function

    ''' <summary>SmtpClient.SendMailAsync(MailMessage, CancellationToken): sends the message; a cancelled token cancels the send.</summary>
    <Extension>
    Public Async Function SendMailAsync(client As SmtpClient, message As MailMessage, cancellationToken As CancellationToken) As Task
        cancellationToken.ThrowIfCancellationRequested()
        Using cancellationToken.Register(Sub() client.SendAsyncCancel())
            Await client.SendMailAsync(message)
        End Using
    End Function

    ' Shared helpers for members no extension can serve (properties of .NET 5 and later WinForms).

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As String) As IntPtr
    End Function

    <DllImport("dwmapi.dll")>
    Private Function DwmSetWindowAttribute(hwnd As IntPtr, attribute As Integer, ByRef value As Integer, size As Integer) As Integer
    End Function

    ''' <summary>
    ''' TextBox.PlaceholderText = text: the grey hint shown while the box is empty and not focused,
    ''' through the Windows edit control's cue banner (EM_SETCUEBANNER), set again whenever the
    ''' handle is created. Windows draws it for single-line boxes; elsewhere it has no effect.
    ''' </summary>
    Public Sub SetPlaceholderText(textBox As TextBox, text As String)
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Exit Sub
        Const EM_SETCUEBANNER As Integer = &H1501
        AddHandler textBox.HandleCreated, Sub() SendMessage(textBox.Handle, EM_SETCUEBANNER, IntPtr.Zero, text)
        If textBox.IsHandleCreated Then SendMessage(textBox.Handle, EM_SETCUEBANNER, IntPtr.Zero, text)
    End Sub

    ''' <summary>
    ''' Form.FormCaptionBackColor = value: the title bar colour, set through the window manager
    ''' (DWMWA_CAPTION_COLOR). Windows 11 and later honour it; elsewhere it has no effect.
    ''' </summary>
    Public Sub SetFormCaptionBackColor(form As Form, value As Color)
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Exit Sub
        Const DWMWA_CAPTION_COLOR As Integer = 35
        Dim colorRef As Integer = ColorTranslator.ToWin32(value)
        DwmSetWindowAttribute(form.Handle, DWMWA_CAPTION_COLOR, colorRef, 4)
    End Sub

End Module
