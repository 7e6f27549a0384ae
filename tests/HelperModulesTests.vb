Imports BririNia
Imports Xunit

''' <summary>
''' Checks the static helpers in DXC, DXJSON and DXXML, the two security classes and the key lock
''' manager through their results only. Each fact builds its own inputs, so the facts share no state
''' and can run in any order.
''' </summary>
Public Class HelperModulesTests

    <Fact>
    Public Sub NZ_GivesDefaultForNothingAndDBNull_AndValueOtherwise()
        Dim NoText As String = Nothing
        ' NZ treats Nothing and DBNull as missing, but an empty string counts as a value: "" stays
        ' "" rather than becoming the default "x".
        Assert.Equal("x", DXC.NZ(NoText, "x"))
        Assert.Equal("", DXC.NZ("", "x"))
        Assert.Equal("v", DXC.NZ("v", "x"))
        Assert.Equal("d", DXC.NZ(DBNull.Value, "d"))
        ' NZ also unwraps Long?: Nothing gives the default 0, and 5 comes back as 5.
        Dim NoSize As Long? = Nothing
        Assert.Equal(0L, DXC.NZ(NoSize, 0L))
        Assert.Equal(5L, DXC.NZ(CType(5, Long?), 0L))
    End Sub

    <Fact>
    Public Sub UnQuote_RemovesOuterQuotesAndUndoublesInnerOnes()
        ' The literal here is "a""b" with outer quotes. UnQuote strips the outer pair and turns
        ' the doubled inner quote into one, giving a"b.
        Assert.Equal("a""b", DXC.UnQuote("""a""""b""", """"))
        ' Blanks around a quoted value are dropped. Text without the quote character keeps its
        ' spaces, as the next case shows.
        Assert.Equal("it's", DXC.UnQuote("  'it''s' ", "'"))
        Assert.Equal(" plain ", DXC.UnQuote(" plain ", """"))
    End Sub

    <Fact>
    Public Sub ShortenText_AndMaxDate()
        Assert.Equal("short", DXC.ShortenText("short", 80))
        ' The limit includes the ellipsis: 16 characters with a limit of 10 give 7 characters plus
        ' "...". Short text comes back unchanged.
        Assert.Equal("abcdefg...", DXC.ShortenText("abcdefghijklmnop", 10))
        Assert.Equal(#2024-05-02#, DXC.MaxDate(#2024-05-01#, #2024-05-02#))
    End Sub

    <Fact>
    Public Sub RemoveWhiteSpace_JoinsLinesButKeepsSpaces()
        ' CR, LF and tab are removed while ordinary spaces stay, so the two filter parts end up
        ' joined by one space.
        Assert.Equal("Users?$filter=(a eq 1) and (b eq 2)", DXC.RemoveWhiteSpace("Users?$filter=(a eq 1)" & vbCrLf & vbTab & " and (b eq 2)"))
    End Sub

    <Fact>
    Public Sub AIDate_TellsTheAge_ForUtcAndLocalDates()
        ' The age is rounded down to whole units: 5.5 minutes reads "5 minutes", 3.5 hours "3
        ' hours", and 1.5 days the singular "1 day". Local Date.Now works as well as UTC. At 30
        ' days it falls back to the local short date.
        Assert.Equal("just now", DXC.AIDate(Date.UtcNow))
        Assert.Equal("5 minutes ago", DXC.AIDate(Date.UtcNow.AddMinutes(-5.5)))
        Assert.Equal("3 hours ago", DXC.AIDate(Date.Now.AddHours(-3.5)))
        Assert.Equal("1 day ago", DXC.AIDate(Date.UtcNow.AddDays(-1.5)))
        Assert.Equal(Date.UtcNow.AddDays(-30).ToLocalTime.ToShortDateString, DXC.AIDate(Date.UtcNow.AddDays(-30)))
    End Sub

    <Fact>
    Public Sub AISize_UsesTheUnitsSizetoBytesReads()
        ' 512 stays in bytes. 16 × 1024 × 1024 = 16,777,216 gives "16.00 MB", which shows
        ' 1024-based units with two decimals.
        Assert.Equal("512 B", DXC.AISize(512))
        Assert.Equal("16.00 MB", DXC.AISize(16L * 1024 * 1024))
    End Sub

    <Fact>
    Public Sub MSerialize_RoundTripsAParameterKeyPair_WithCamelCaseNames()
        Dim Pair As New ParameterKeyPair With {.Name = "Rate", .Value = "5",
            .ParameterMetadata = New SDParameterMetadata With {.Caption = "Rate", .Required = False}}
        ' Property names are written in camelCase. The last assert checks that serialize,
        ' deserialize through the Type overload, then serialize again gives identical JSON.
        Dim Json = DXJSON.MSerialize(Pair)
        Assert.Contains("""name"":""Rate""", Json)
        Dim Back = DXJSON.MDeserialize(Of ParameterKeyPair)(Json)
        Assert.Equal("Rate", Back.Name)
        Assert.Equal("5", Back.Value)
        Assert.Equal("Rate", Back.ParameterMetadata.Caption)
        Assert.False(Back.ParameterMetadata.Required)
        Assert.Equal(Json, DXJSON.MSerialize(DXJSON.MDeserialize(Json, GetType(ParameterKeyPair))))
    End Sub

    <Fact>
    Public Sub MDeserialize_AcceptsAnyCasing()
        ' "NAME" still fills Name, so reading ignores the case of property names.
        Dim Back = DXJSON.MDeserialize(Of ParameterKeyPair)("{""NAME"":""A"",""Value"":""1""}")
        Assert.Equal("A", Back.Name)
        Assert.Equal("1", Back.Value)
    End Sub

    <Fact>
    Public Sub MSerialize_KeepsTheConcreteTypesOfAPolymorphicList()
        Dim Items As New List(Of SDGenericObjectBase) From {
            New ParameterKeyPair With {.Name = "P"},
            New SDParameterMetadata With {.Caption = "M"}}
        ' Although the list is typed with the base class, each element carries a "$type" naming
        ' its concrete class. This lets deserialization rebuild both kinds in their order.
        Dim Json = DXJSON.MSerialize(Items)
        Assert.Contains("""$type"":""ParameterKeyPair""", Json)
        Dim Back = DXJSON.MDeserialize(Of List(Of SDGenericObjectBase))(Json)
        Assert.Equal("P", Assert.IsType(Of ParameterKeyPair)(Back(0)).Name)
        Assert.Equal("M", Assert.IsType(Of SDParameterMetadata)(Back(1)).Caption)
    End Sub

    <Fact>
    Public Sub GetJSONParam_ReadsTopLevelValues()
        Dim Json = "{""State"":""ENABLED"",""Count"":3,""EndDate"":null}"
        ' Values come back as strings, so 3 reads "3". A JSON null and a missing key both give
        ' Nothing.
        Assert.Equal("ENABLED", DXJSON.GetJSONParam(Json, "State"))
        Assert.Equal("3", DXJSON.GetJSONParam(Json, "Count"))
        Assert.Null(DXJSON.GetJSONParam(Json, "EndDate"))
        Assert.Null(DXJSON.GetJSONParam(Json, "StartDate"))
    End Sub

    <Fact>
    Public Sub CompareRecursive_ListsOnlyTheDifferences()
        Dim A = DXJSON.MSerialize(New ParameterKeyPair With {.Name = "Rate", .Value = "5"})
        Dim B = DXJSON.MSerialize(New ParameterKeyPair With {.Name = "Rate", .Value = "6"})
        ' Identical inputs give no entries. Each difference is keyed by its JSON path plus a
        ' bracketed note, and its value holds both sides. A member found on one side only names
        ' that side's label.
        Assert.Empty(DXJSON.CompareRecursive("A", A, "B", A))
        Dim Diffs = DXJSON.CompareRecursive("A", A, "B", B)
        Dim Diff = Assert.Single(Diffs)
        Assert.StartsWith("/value (", Diff.Key)
        Assert.Contains("""5""", Diff.Value)
        Assert.Contains("""6""", Diff.Value)
        Dim Missing = DXJSON.CompareRecursive("A", "{""x"":{""y"":1}}", "B", "{""x"":{}}")
        Assert.Equal("/x/y (only in A)", Assert.Single(Missing).Key)
    End Sub

    <Fact>
    Public Sub XML_RoundTripsAMessage_AndCleanForXMLDropsInvalidCharacters()
        ' ChrW(1) is not allowed in XML, so CleanForXML removes it and the text becomes "Line ok".
        ' Nothing stays Nothing.
        Dim Message As New C_Message With {.MessageText = DXXML.CleanForXML("Line" & ChrW(1) & " ok"), .Severity = C_Message.Level.xWarning, .TechnicalDetail = "detail"}
        Assert.Equal("Line ok", Message.MessageText)
        Dim Xml = DXXML.SerializeDXObject_to_String(Message, Nothing, False)
        Dim Back = DirectCast(DXXML.DeSerializeDXObject_from_String(Xml, GetType(C_Message)), C_Message)
        Assert.Equal("Line ok", Back.MessageText)
        Assert.Equal(C_Message.Level.xWarning, Back.Severity)
        Assert.Equal("detail", Back.TechnicalDetail)
        Assert.Null(DXXML.CleanForXML(Nothing))
    End Sub

    <Fact>
    Public Sub Password_RoundTrips_AndAWrongPassPhraseDoesNotGiveThePlainText()
        ' DXSecurity.DecryptData reads the cipher with the same pass phrase. A wrong phrase, or
        ' text that was never encrypted, makes DecryptPassword return Nothing rather than throw.
        Dim Cipher = BL_DXSecurityAES.EncryptPassword("s3cret ä", "DX")
        Assert.NotEqual("s3cret ä", Cipher)
        Assert.Equal("s3cret ä", BL_DXSecurityAES.DecryptPassword(Cipher, "DX", Nothing))
        Assert.Equal("s3cret ä", DXSecurity.DecryptData("DX", Cipher))
        Assert.Null(BL_DXSecurityAES.DecryptPassword(Cipher, "XD", Nothing))
        Assert.Null(BL_DXSecurityAES.DecryptPassword("not encrypted", "DX", Nothing))
    End Sub

    <Fact>
    Public Sub ALock_ForceReleased_IsNotFreedByItsOldHandle()
        Dim Locks As New ReentrantKeyLockManager(Of String)
        Dim OldHandle As ReentrantKeyLockManager(Of String).Releaser = Nothing
        Dim NewHandle As ReentrantKeyLockManager(Of String).Releaser = Nothing
        ' After ForceReleaseAll another owner can take the key. Disposing the earlier handle must
        ' leave the new holder's lock in place.
        Assert.True(Locks.TryAcquire("k", OldHandle, Guid.NewGuid))
        Locks.ForceReleaseAll("k")
        Assert.True(Locks.TryAcquire("k", NewHandle, Guid.NewGuid))
        OldHandle.Dispose()
        Assert.True(Locks.GetInfo("k").IsLocked)
    End Sub

End Class
