''' <summary>SEBImport and TelehansaImport: bank receipts booked against open invoices.</summary>
Public Class ReceiptImportTests

    <Fact>
    Public Sub SEBImportBooksMatchedRowsAndLogsTheRest()
        Using host As New TestHost
            host.Import("SEBImport", host.Sample("statement.imp"))
            Assert.True(host.Said("input: GRBankAccount=SWED-EUR"))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE R.IDSourceDoc=201 AND V.IDGRDocType=1 AND V.IDGRDocSeries=1 AND V.IDOwnerBAcc=1 AND V.IDGRCurrency=1 AND V.IDPartner=2 AND V.TotalAmount=1250.5"))
            Assert.Equal(0.95, host.Scalar("SELECT V.ExchangeRate FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE R.IDSourceDoc=202 AND V.IDGRCurrency=2"))
            Dim log = IO.File.ReadAllText(host.Folder & "/statement.imp.errors.txt")
            Assert.Contains("Invoice does not exists in SAF (amount; reference no): 10; 9999996", log)
            Assert.Contains("Voucher date in closed period!", log)
        End Using
    End Sub

    <Fact>
    Public Sub TelehansaImportBooksMatchedRowsAndLogsTheRest()
        Using host As New TestHost
            Assert.Equal(True, host.Plugin("TelehansaImport").ImportData(host.Connect, host.Sample("telehansa.txt")))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE R.IDSourceDoc=201 AND V.IDOwnerBAcc=1 AND V.IDPartner=2 AND V.SourceDocNo='2001' AND V.TotalAmount=1250.5"))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank WHERE ID>400"))
            Dim log = IO.File.ReadAllText(host.Folder & "/telehansa.errors.txt")
            Assert.Contains("Invoice does not exists in SAF (amount; reference no): 10; 9999996", log)
            Assert.Contains("; D; ", log)
        End Using
    End Sub

    ''' <summary>A Telehansa credit line of 14.12.2026 to the owner account, with the fields that the import reads.</summary>
    Private Shared Function TelehansaLine(OpType As String, Text As String, Cents As Integer) As String
        Return "VV  1" & "261214".PadRight(16) & OpType.PadRight(4) & "EE382200221020145685EUR" & Space(78) & Text.PadRight(140) & "C " & Cents.ToString("000000000000") & vbCrLf
    End Function

    <Fact>
    Public Sub TelehansaTerminalRowsAreBookedPerCompanyWithTheirFees()
        Using host As New TestHost
            host.Run("INSERT INTO GRCommentType VALUES (1, 'Makseterminal'); INSERT INTO GRComment (IDGRCommentType, IDGRCompany, Description) VALUES (1, 4, 'TERM:1111'), (1, 2, 'TERM.2222');" &
                     "INSERT INTO SAFUserOption VALUES (NULL, 'VDBankIn', 'TerminalPaymentDocType', '2')")
            IO.File.WriteAllText(host.Folder & "/term.txt", TelehansaLine("K", "KAART; 12/04/26 SUMMA: 75.00; NR:00000011; TERM:1111; TT: 2", 7350) &
                                 TelehansaLine("K", "KP:12/05/26 SUMMA: 99.99 KOM: 2.00 NR:00000012 TERM.2222", 9799))
            host.Import("TelehansaImport", host.Win & "term.txt")
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE V.IDPartner=4 AND V.IDGRDocType=2 AND R.IDSourceDoc=204 AND R.Amount=73.5 AND R.ApproxDifference=1.5"))
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE V.IDPartner=2 AND V.PartnerName='Kask ja Poeg AS' AND R.IDSourceDoc=205 AND R.Amount=97.99 AND R.ApproxDifference=2"))
        End Using
    End Sub

    <Fact>
    Public Sub TelehansaCashDepositIsBookedForTheCardsCompany()
        Using host As New TestHost
            host.Run("INSERT INTO GRCommentType VALUES (2, 'Sissemaksekaart'); INSERT INTO GRComment (IDGRCommentType, IDGRCompany, Description) VALUES (2, 3, 'K7654321')")
            IO.File.WriteAllText(host.Folder & "/cash.txt", TelehansaLine("M", "K7654321 SISSEMAKS KASSAST", 50000))
            host.Import("TelehansaImport", host.Win & "cash.txt")
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDBank V JOIN VDVoucherRow R ON R.IDVDVoucher=V.ID WHERE V.IDPartner=3 AND R.IDSourceDoc=V.ID AND R.Amount=500"))
        End Using
    End Sub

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
            host.Import(Plugin, host.Sample(Sample), "DisableSAFImport=1")
            Assert.Equal(Rows, host.Scalar("SELECT COUNT(*) FROM tmp_TFRow_1"))
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM VDVoucherRow"))
        End Using
    End Sub

End Class
