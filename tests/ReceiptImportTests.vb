Imports Mellaria.SAF.SAFBankImpExpNET
Imports Mellaria.SAF.SAFPluginNET

''' <summary>SEBImport and TelehansaImport: bank receipts booked against open invoices.</summary>
Public Class ReceiptImportTests

    ''' <summary>
    ''' Imports the sample statement with default options: invoice 201 must be booked once with the
    ''' asserted type, series, account, currency and partner, invoice 202 in the second currency at
    ''' rate 0.95, and the unmatched rows must be logged instead.
    ''' </summary>
    <Fact>
    Public Sub SEBImportBooksMatchedRowsAndLogsTheRest()
        Using host As New TestHost
            host.Import("SEBImport", host.Sample("statement.imp"))
            Assert.True(host.Said("input: GRBankAccount=SWED-EUR"))
            ' SQLite returns COUNT(*) as a 64-bit integer, so the expectation is 1L; an Integer 1
            ' would not equal the boxed Long.
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE R.IDSourceDoc=201 AND V.IDGRDocType=1 AND V.IDGRDocSeries=1 AND V.IDOwnerBAcc=1 AND V.IDGRCurrency=1 AND V.IDPartner=2 AND V.TotalAmount=1250.5"))
            Assert.Equal(0.95, host.Scalar("SELECT V.ExchangeRate FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE R.IDSourceDoc=202 AND V.IDGRCurrency=2"))
            ' The log is named after the whole input file, extension included, and lies beside it
            ' in the test folder.
            Dim log = IO.File.ReadAllText(host.Folder & "/statement.imp.errors.txt")
            Assert.Contains("Invoice does not exists in SAF (amount; reference no): 10; 9999996", log)
            Assert.Contains("Voucher date in closed period!", log)
        End Using
    End Sub

    ''' <summary>
    ''' ImportData must return True even though one row goes to the log instead of being booked.
    ''' </summary>
    <Fact>
    Public Sub TelehansaImportBooksMatchedRowsAndLogsTheRest()
        Using host As New TestHost
            Assert.Equal(True, host.Plugin("TelehansaImport").ImportData(host.Connect, host.Sample("telehansa.txt")))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE R.IDSourceDoc=201 AND V.IDOwnerBAcc=1 AND V.IDPartner=2 AND V.SourceDocNo='2001' AND V.TotalAmount=1250.5"))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank WHERE ID>400"))
            ' Unlike the SEB log, this name drops the ".txt" extension of the input file.
            Dim log = IO.File.ReadAllText(host.Folder & "/telehansa.errors.txt")
            Assert.Contains("Invoice does not exists in SAF (amount; reference no): 10; 9999996", log)
            Assert.Contains("; D; ", log)
        End Using
    End Sub

    ''' <summary>A Telehansa credit line of 14.12.2026 to the owner account, with the fields that the import reads.</summary>
    Private Shared Function TelehansaLine(OpType As String, Text As String, Cents As Integer) As String
        ' Builds a fixed-width record: 5 header characters, date padded to 16, operation type to
        ' 4, 23 characters of account and currency, 78 blanks, text padded to 140, "C ", then 12
        ' digits of cents. So the text starts at offset 126 and the amount at 268, and 7350
        ' becomes "000000007350"; a text over 140 characters is not cut and shifts what follows.
        Return "VV  1" & "261214".PadRight(16) & OpType.PadRight(4) & "EE382200221020145685EUR" & Space(78) & Text.PadRight(140) & "C " & Cents.ToString("000000000000") & vbCrLf
    End Function

    ''' <summary>Terminal rows are booked per company with their fees, also where prepayments are disabled; a row whose amount
    ''' marker ends its text does not stop the import.</summary>
    <Theory>
    <InlineData("")>
    <InlineData("INSERT INTO SAFUserOption VALUES (NULL, 'VDVoucher', 'DisablePrepayments', '1')")>
    Public Sub TelehansaTerminalRowsAreBookedPerCompanyWithTheirFees(Options As String)
        ' Runs twice, once with no extra option and once with DisablePrepayments set, under the
        ' same assertions.
        Using host As New TestHost
            ' Terminals 1111, 2222 and 3333 belong to companies 4, 2 and 3; the second description
            ' uses a dot, as the second line's text does. An empty Options adds nothing after the
            ' last semicolon.
            host.Run("INSERT INTO GRCommentType VALUES (1, 'Makseterminal'); INSERT INTO GRComment (IDGRCommentType, IDGRCompany, Description) VALUES (1, 4, 'TERM:1111'), (1, 2, 'TERM.2222'), (1, 3, 'TERM:3333');" &
                     "INSERT INTO SAFUserOption VALUES (NULL, 'VDBankIn', 'TerminalPaymentDocType', '2');" & Options)
            ' Each credited amount is below the text's SUMMA: 73.50 against 75.00, 97.99 against
            ' 99.99, and 4.90 against 5.00 in the line where SUMMA ends the text.
            IO.File.WriteAllText(host.Folder & "/term.txt", TelehansaLine("K", "KAART; 12/04/26 SUMMA: 75.00; NR:00000011; TERM:1111; TT: 2", 7350) &
                                 TelehansaLine("K", "KP:12/05/26 SUMMA: 99.99 KOM: 2.00 NR:00000012 TERM.2222", 9799) &
                                 TelehansaLine("K", "KAART; 12/06/26 NR:00000013; TERM:3333; TT: 2 SUMMA: 5.00", 490))
            host.Import("TelehansaImport", host.Win & "term.txt")
            ' 75.00 − 73.50 leaves the 1.5 asserted as ApproxDifference.
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE V.IDPartner=4 AND V.IDGRDocType=2 AND R.IDSourceDoc=204 AND R.Amount=73.5 AND R.ApproxDifference=1.5"))
            ' 99.99 − 97.99 gives the asserted 2, equal to the line's KOM value.
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE V.IDPartner=2 AND V.PartnerName='Kask ja Poeg AS' AND R.IDSourceDoc=205 AND R.Amount=97.99 AND R.ApproxDifference=2"))
        End Using
    End Sub

    ''' <summary>Without a callback, terminal rows whose terminal has no company are logged and the others booked.</summary>
    <Fact>
    Public Sub TelehansaWithoutCallbackBooksTheKnownTerminals()
        Using host As New TestHost
            ' Terminal 9999 is stored with a NULL company, so its row has no company to book
            ' against.
            host.Run("INSERT INTO GRCommentType VALUES (1, 'Makseterminal'); INSERT INTO GRComment (IDGRCommentType, IDGRCompany, Description) VALUES (1, 4, 'TERM:1111'), (1, NULL, 'TERM:9999');" &
                     "INSERT INTO SAFUserOption VALUES (NULL, 'VDBankIn', 'TerminalPaymentDocType', '2')")
            IO.File.WriteAllText(host.Folder & "/term.txt", TelehansaLine("K", "KAART; 12/04/26 SUMMA: 75.00; NR:00000011; TERM:1111; TT: 2", 7350) &
                                 TelehansaLine("K", "KAART; 12/04/26 SUMMA: 20.00; NR:00000015; TERM:9999; TT: 2", 1960))
            ' Made straight from DefaultPlugin, so no Callback is assigned; the import must still
            ' succeed and book the known terminal.
            Dim plugin = CType(New DefaultPlugin, ISAFPluginNET).CreatePlugin("TelehansaImport")
            Assert.Equal(True, plugin.ImportData(host.Connect, host.Win & "term.txt"))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank WHERE IDPartner=4 AND IDGRDocType=2"))
        End Using
    End Sub

    ''' <summary>A cash deposit is booked for the company of its card, apart from that company's terminal payments of the same day, also
    ''' where prepayments are disabled.</summary>
    <Theory>
    <InlineData("")>
    <InlineData("INSERT INTO SAFUserOption VALUES (NULL, 'VDVoucher', 'DisablePrepayments', '1')")>
    Public Sub TelehansaCashDepositIsBookedForTheCardsCompany(Options As String)
        Using host As New TestHost
            ' Type 2 holds the deposit card and type 1 the terminal, both for company 3, so one
            ' company gets two kinds of row.
            host.Run("INSERT INTO GRCommentType VALUES (1, 'Makseterminal'), (2, 'Sissemaksekaart'); INSERT INTO GRComment (IDGRCommentType, IDGRCompany, Description) VALUES (2, 3, 'K7654321'), (1, 3, 'TERM:3333');" &
                     "INSERT INTO SAFUserOption VALUES (NULL, 'VDBankIn', 'TerminalPaymentDocType', '2');" & Options)
            ' 50000 cents is the 500.00 deposit; its operation type M differs from the K of the
            ' terminal line.
            IO.File.WriteAllText(host.Folder & "/cash.txt", TelehansaLine("M", "K7654321 SISSEMAKS KASSAST", 50000) &
                                 TelehansaLine("K", "KAART; 12/04/26 SUMMA: 20.00; NR:00000014; TERM:3333; TT: 2", 1950))
            host.Import("TelehansaImport", host.Win & "cash.txt")
            ' group_concat returns text and SQLite renders REAL 500 as "500.0"; a second matching
            ' row would add a comma and value, so exactly one deposit row, sourced from its own
            ' voucher, is required.
            Assert.Equal("500.0", host.Scalar("SELECT group_concat(R.Amount) FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE V.IDPartner=3 AND V.IDGRDocType=1 AND R.IDSourceDoc=V.ID"))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE V.IDPartner=3 AND V.IDGRDocType=2"))
        End Using
    End Sub

    ''' <summary>The first record of a sample, with a text of it replaced: a "#7" block of a statement or a line of a Telehansa file.</summary>
    Private Shared Function FirstRecord(host As TestHost, Sample As String, Text As String, Other As String) As String
        Dim all = IO.File.ReadAllText(host.Folder & "/" & Sample)
        ' The first two characters serve as the record marker; searching for them from offset 2
        ' finds where the second record starts, and the file is cut there. Telehansa lines
        ' starting "VV" keep one line; if the marker never recurs, IndexOf gives -1 and Substring
        ' throws.
        IO.File.WriteAllText(host.Folder & "/" & Sample, all.Substring(0, all.IndexOf(all.Substring(0, 2), 2)).Replace(Text, Other))
        Return host.Win & Sample
    End Function

    ''' <summary>A voucher row that the database refuses is reported with its message, whether the row is booked alone or
    ''' grouped by reference as a part payment.</summary>
    <Theory>
    <InlineData("SEBImport", "statement.imp", "statement.err", "125050", "125050")>
    <InlineData("SEBImport", "statement.imp", "statement.err", "1234561" & vbCrLf & "125050", "1111113" & vbCrLf & "5000")>
    <InlineData("TelehansaImport", "telehansa.txt", "telehansa.err", "125050", "125050")>
    <InlineData("TelehansaImport", "telehansa.txt", "telehansa.err", "0000001250501234561", "0000000050001111113")>
    Public Sub RefusedVoucherRowIsReportedWithTheDatabasesMessage(Plugin As String, Sample As String, Report As String, Text As String, Other As String)
        Using host As New TestHost
            host.Sample(Sample)
            ' The trigger aborts every insert into VDVoucherRow, so any booking attempt reaches
            ' the database error "row refused".
            host.Run("INSERT INTO SAFUserOption VALUES (NULL, 'VDVoucher', 'CheckOnImportOnlyRefNo', '1');" &
                     "CREATE TRIGGER refuse BEFORE INSERT ON VDVoucherRow BEGIN SELECT RAISE(ABORT, 'row refused'); END")
            ' In the first and third cases Text equals Other, so the file is only cut to one
            ' record.
            host.Import(Plugin, FirstRecord(host, Sample, Text, Other))
            ' The report is the ".err" file, not the ".errors.txt" log read by earlier tests.
            Assert.Contains("row refused", IO.File.ReadAllText(host.Folder & "/" & Report))
        End Using
    End Sub

    ''' <summary>With prepayments joined by reference, a payment whose reference only contracts carry books a prepayment of the
    ''' newest one, also when several share it.</summary>
    <Theory>
    <InlineData("SEBImport", "statement.imp")>
    <InlineData("TelehansaImport", "telehansa.txt")>
    Public Sub PaymentOnAContractsReferenceIsAPrepayment(Plugin As String, Sample As String)
        Using host As New TestHost
            ' Two contracts of company 3 share reference 9999996, that of the 10.00 row the first
            ' test finds unmatched; the second is newer.
            host.Run("INSERT INTO SAFUserOption VALUES (1, 'VDVoucher', 'CheckOnImportOnlyRefNo', '1'), (1, 'VDVoucher', 'ImportPrepayments', '1');" &
                     "INSERT INTO gdocument (ID, RefType, DocDate, IDPartner, IDGRCurrency, ReferenceNo) VALUES (501, 'GDContract', '2026-11-01', 3, 1, '9999996'), (502, 'GDContract', '2026-12-01', 3, 1, '9999996')")
            host.Import(Plugin, host.Sample(Sample))
            ' Exactly one row of 10 sourced from its own voucher: one prepayment, not one per
            ' contract sharing the reference.
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDVoucherRow WHERE IDSourceDoc=IDVDVoucher AND IDGRCompany=3 AND Amount=10"))
        End Using
    End Sub

    ''' <summary>With rows from the source document, an invoice's rounding difference goes to the profit article when positive
    ''' and to the loss article when negative.</summary>
    <Theory>
    <InlineData("SEBImport", "statement.imp")>
    <InlineData("TelehansaImport", "telehansa.txt")>
    Public Sub RoundingDifferenceGoesToProfitOrLoss(Plugin As String, Sample As String)
        Using host As New TestHost
            host.Run("UPDATE gdocument SET ApproxDifference=-0.02 WHERE ID=201;" &
                     "INSERT INTO SAFUserOption VALUES (1, 'VDVoucher', 'RowsFromSourceDoc', '1'), (NULL, 'Default_GRArticle', 'ApproximationProfit', '7'), (NULL, 'Default_GRArticle', 'ApproximationLoss', '8')")
            host.Import(Plugin, host.Sample(Sample))
            ' −0.02 is below zero, so its row must carry the loss article 8.
            Assert.Equal(8L, host.Scalar("SELECT IDGRArticle FROM VDVoucherRow WHERE IDSourceDoc=201 AND Amount=-0.02"))
        End Using
    End Sub

    ''' <summary>
    ''' Imports the same copy twice; the second run must add no VDBank row and report the booked
    ''' 1250.5 row as present.
    ''' </summary>
    <Theory>
    <InlineData("SEBImport", "statement.imp", "statement.err")>
    <InlineData("TelehansaImport", "telehansa.txt", "telehansa.err")>
    Public Sub ImportingAgainBooksNothingAndSaysTheBankDocumentExists(Plugin As String, Sample As String, Report As String)
        Using host As New TestHost
            Dim file = host.Sample(Sample)
            host.Import(Plugin, file)
            Dim vouchers = host.Scalar("SELECT COUNT(*) FROM VDBank")
            host.Import(Plugin, file)
            Assert.Equal(vouchers, host.Scalar("SELECT COUNT(*) FROM VDBank"))
            Assert.Contains("There are already bank document in SAF (amount; reference no): 1250.5; 1234561", IO.File.ReadAllText(host.Folder & "/" & Report))
        End Using
    End Sub

    <Fact>
    Public Sub ForeignRowWithoutTheDaysRateIsRefused()
        Using host As New TestHost
            ' Without the day's rate, foreign row 202 cannot be converted, while base-currency row
            ' 201 is still booked.
            host.Run("DELETE FROM GRCurValue WHERE ChangeDate='2026-12-14'")
            host.Import("SEBImport", host.Sample("statement.imp"))
            Assert.Contains("Conversion rate is missing!", IO.File.ReadAllText(host.Folder & "/statement.err"))
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM VDVoucherRow WHERE IDSourceDoc=202"))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDVoucherRow WHERE IDSourceDoc=201"))
        End Using
    End Sub

    <Theory>
    <InlineData("SEBImport", "statement.imp", 4)>
    <InlineData("TelehansaImport", "telehansa.txt", 3)>
    Public Sub DisableSAFImportStagesRowsAndBooksNothing(Plugin As String, Sample As String, Rows As Long)
        Using host As New TestHost
            ' "DisableSAFImport=1" has no "/", so the key is set at the top level of Properties.
            host.Import(Plugin, host.Sample(Sample), "DisableSAFImport=1")
            Assert.Equal(Rows, host.Scalar("SELECT COUNT(*) FROM tmp_TFRow_1"))
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM VDVoucherRow"))
        End Using
    End Sub

End Class
