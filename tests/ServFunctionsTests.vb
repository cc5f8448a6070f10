Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper

''' <summary>The host's service functions that the jobs rest on.</summary>
Public Class ServFunctionsTests

    <Fact>
    Public Sub CheckIBANGivesTheCleanIBANOnlyWhenValid()
        ' Spaces are dropped from a valid IBAN.
        Assert.Equal("EE382200221020145685", SAFServFunctions.CheckIBAN("EE38 2200 2210 2014 5685"))
        ' Changing the last digit breaks the check; the test asserts only that the input does not
        ' come back, not what is returned instead.
        Assert.NotEqual("EE382200221020145686", SAFServFunctions.CheckIBAN("EE382200221020145686"))
        Assert.NotEqual("", SAFServFunctions.CheckIBAN(""))
    End Sub

    <Fact>
    Public Sub CheckBICTakesEightOrElevenCharacters()
        Assert.True(SAFServFunctions.CheckBIC("HABAEE2X"))
        Assert.True(SAFServFunctions.CheckBIC("HABAEE2XXXX"))
        ' Seven characters fail on length, and a digit among the first four fails on content.
        Assert.False(SAFServFunctions.CheckBIC("HABAEE2"))
        Assert.False(SAFServFunctions.CheckBIC("HAB1EE2X"))
    End Sub

    <Fact>
    Public Sub Vb6FormatReadsDateTextAndFormatsNumbers()
        Dim d = New Date(2026, 3, 4, 5, 6, 7)
        ' Date text is read in ISO or day.month.year form before formatting.
        Assert.Equal("04032026", VB6Helper.Vb6Format("2026-03-04", "DDMMYYYY"))
        Assert.Equal("04.03.2026", VB6Helper.Vb6Format("2026-03-04", "DD.MM.YYYY"))
        Assert.Equal("2026-03-04", VB6Helper.Vb6Format("04.03.2026", "YYYY-MM-DD"))
        Assert.Equal("2026-03-04T05:06:07", VB6Helper.Vb6Format(d, "YYYY-MM-DDTHH:NN:SS"))
        ' Lower-case tokens act like upper-case ones, with nn for minutes.
        Assert.Equal("04032026050607", VB6Helper.Vb6Format(d, "ddmmyyyyhhnnss"))
        Assert.Equal("260304", VB6Helper.Vb6Format(d, "yymmdd"))
        Assert.Equal("03", VB6Helper.Vb6Format(d, "MM"))
        ' 1234.56 × 100 = 123456, padded to twelve digits.
        Assert.Equal("000000123456", VB6Helper.Vb6Format(1234.56D * 100, "000000000000"))
        ' Formatting 0 with "." gives the current decimal separator, so "12.50" parses under any
        ' culture.
        Assert.Equal(12.5, CDbl(Replace("12.50", ".", VB6Helper.Vb6Format(0, "."))))
    End Sub

    <Fact>
    Public Sub SQLDateAndSQLDoubleCompareInTheDatabase()
        Using host As New TestHost
            host.Run("CREATE TABLE T (D DATETIME, A REAL); INSERT INTO T VALUES ('2026-12-10', 1250.5)")
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM T WHERE D=" & SAFServFunctions.SQLDate(New Date(2026, 12, 10)) & " AND A=" & SAFServFunctions.SQLDouble(1250.5D)))
            ' With True the time is kept: midnight compares below eight o'clock of the same day.
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM T WHERE D<" & SAFServFunctions.SQLDate(New Date(2026, 12, 10, 8, 0, 0), True)))
            Assert.Equal("NULL", SAFServFunctions.SQLDate("", False, True))
        End Using
    End Sub

End Class
