Imports Mellaria.SAF.SAFBankImpExpNET
Imports Mellaria.SAF.SAFTypeLibNET

Public Class GlobalsTests

    <Fact>
    Public Sub UnifiKeepsTheBankCharacterSet()
        ' Semicolons become commas and braces become parentheses; with True, õ is also reduced to
        ' o.
        Assert.Equal("Tõnu, (A)", Globals.UNIFI("Tõnu; {A}", False))
        Assert.Equal("Tonu, (A)", Globals.UNIFI("Tõnu; {A}", True))
        ' "&" comes out as a space and the trailing "*" leaves nothing behind.
        Assert.Equal("a b", Globals.UNIFI("a&b*", True))
    End Sub

    <Fact>
    Public Sub FieldToFilePadsAndCuts()
        ' Leading spaces are dropped, then the value is padded on the right to the width; longer
        ' values are cut.
        Assert.Equal("AB   ", Globals.FieldToFile("  AB ", 5))
        Assert.Equal("ABC", Globals.FieldToFile("ABCDEFG", 3))
        ' The optional third argument is the pad character, still added on the right: "42" becomes
        ' "42000".
        Assert.Equal("42000", Globals.FieldToFile("42", 5, "0"))
        Assert.Equal("   ", Globals.FieldToFile(DBNull.Value, 3))
    End Sub

    <Fact>
    Public Sub AddErrorDropsDuplicatesIgnoringCaseAndGrows()
        ' dicErr and dicCount are shared state, so both are reset first to keep earlier tests from
        ' changing the count.
        Globals.dicErr = Nothing
        Globals.dicCount = 0
        Globals.AddError("First")
        Globals.AddError("FIRST")
        For i = 1 To 60
            Globals.AddError("E" & i)
        Next
        ' "FIRST" counts as a duplicate of "First", so 1 + 60 = 61 entries remain, with E1 at
        ' index 1 and E60 at index 60.
        Assert.Equal(61, Globals.dicCount)
        Assert.Equal("First", Globals.tErrors(0))
        Assert.Equal("E60", Globals.tErrors(60))
    End Sub

    <Fact>
    Public Sub SStrFillsPlaceholdersAndFallsBackToEnglish()
        UIStrings.LoadSAFStrings()
        ' Russian is selected to check that the English text is used, with {0}-style placeholders
        ' filled from the arguments.
        UIStrings.gSAFLanguage = SAFLanguageEnum.RUS
        Assert.Equal("Exported 5 payments", UIStrings.SStr(UIStrings.safStrings.str_Exported, 5))
        Assert.Equal("Currency:'EURO' length should be 3 symbols, truncated to:'EUR'",
                     UIStrings.SStr(UIStrings.safStrings.str_CurrencyTruncated, "EURO", "EUR"))
        Assert.Equal("", UIStrings.SStr(UIStrings.safStrings.str_Last))
        ' The language is shared state, so it is put back to English for the tests that follow.
        UIStrings.gSAFLanguage = SAFLanguageEnum.ENG
    End Sub

End Class
