''' <summary>SEPAExport and TelehansaExport: outgoing payments to a bank file.</summary>
Public Class ExportTests

    <Fact>
    Public Sub ValidPaymentsGoToPain001AndTheOthersToTheErrorFile()
        Using host As New TestHost
            ' Passing Nothing as the selection exports every VDBank payment in the test data, and
            ' ".xml" is added to the path "pay".
            host.Export("SepaExport", "VDBank", Nothing, host.Win & "pay")
            Dim x = TestHost.Pain(host.Folder & "/pay.xml")
            Assert.Equal("2", x("//p:GrpHdr/p:NbOfTxs"))
            ' CtrlSum is the total of the two valid payments, always written with two decimals:
            ' 1560.50.
            Assert.Equal("1560.50", x("//p:GrpHdr/p:CtrlSum"))
            Assert.Equal("1", x("//p:GrpHdr/p:MsgId"))
            ' The message id written in GrpHdr is also stored back as the SEPA ExportMsgId user
            ' option.
            Assert.Equal("1", host.Scalar("SELECT OptValue FROM SAFUserOption WHERE Category='SEPA' AND Name='ExportMsgId'"))
            Assert.Equal("EE382200221020145685", x("//p:PmtInf[1]/p:DbtrAcct/p:Id/p:IBAN"))
            Assert.Equal("2026-12-10", x("//p:PmtInf[1]/p:ReqdExctnDt"))
            Assert.Equal("1234561", x("//p:CdtTrfTxInf[p:PmtId/p:EndToEndId='P-101']/p:RmtInf/p:Strd/p:CdtrRefInf/p:Ref"))
            ' An account that is not an IBAN, such as 3300-1234567, is written under Othr/Id
            ' instead of IBAN.
            Assert.Equal("3300-1234567", x("//p:CdtTrfTxInf[p:PmtId/p:EndToEndId='P-102']/p:CdtrAcct/p:Id/p:Othr/p:Id"))
            Assert.Equal("SHAR", x("//p:PmtInf[2]/p:ChrgBr"))
            Assert.Equal("Order 7781", x("//p:CdtTrfTxInf[p:PmtId/p:EndToEndId='P-102']/p:RmtInf/p:Ustrd"))
            Dim errors = IO.File.ReadAllText(host.Folder & "/pay.xml.err")
            ' Each rejected payment gets a line in pay.xml.err made of its document number, its
            ' date as dd.MM.yyyy and the reason.
            Assert.Contains("P-103 11.12.2026 - Receiver bank account is missing", errors)
            Assert.Contains("P-104 12.12.2026 - Reference number and Explanation are empty.", errors)
        End Using
    End Sub

    <Fact>
    Public Sub PaymentThatFailsACheckIsLeftOut()
        Using host As New TestHost
            ' Four payments, one fault each: 105 has amount -5, 106 uses an IBAN ending 686 where
            ' 685 is valid, 107 uses bank 9 with BIC 'XX1', and 108 writes its IBAN with spaces.
            host.Run("INSERT INTO GRBank (ID, Code, Name, CorrespAccount) VALUES (9, 'BAD', 'Bad bank', 'XX1');
                INSERT INTO GRBankAccount (ID, Code, BankAccNo, IDGRBank, IDGRCompany) VALUES
                  (10, 'WRONG', 'EE471000001020145686', 2, 2), (11, 'BADBIC', 'EE471000001020145685', 9, 2), (12, 'SPACES', 'EE47 1000 0010 2014 5685', 2, 2);
                INSERT INTO gdocument (ID, RefType, SourceDocNo, DocDate, IDPartner, PartnerName, IDOwnerBAcc, IDPartnerBAcc, IDGRCurrency, TotalAmount, Explanation, IsOutGo) VALUES
                  (105, 'VDBank', 'N-105', '2026-12-12', 2, 'Kask', 1, 2, 1, -5, 'x', 1), (106, 'VDBank', 'N-106', '2026-12-12', 2, 'Kask', 1, 10, 1, 5, 'x', 1),
                  (107, 'VDBank', 'N-107', '2026-12-12', 2, 'Kask', 1, 11, 1, 5, 'x', 1), (108, 'VDBank', 'N-108', '2026-12-12', 2, 'Kask', 1, 12, 1, 7, 'x', 1)")
            host.Export("SepaExport", "VDBank", {105, 106, 107, 108}, host.Win & "pay")
            Dim errors = IO.File.ReadAllText(host.Folder & "/pay.xml.err")
            Assert.Contains("N-105 12.12.2026 - Amount is negative or null.", errors)
            Assert.Contains("N-106 12.12.2026 - Receiver's IBAN:'EE471000001020145686' is not correct", errors)
            Assert.Contains("BIC:'XX1' is not correct", errors)
            ' Spaces in the IBAN are only reported; 108 stays the one exported payment, with its
            ' IBAN written without spaces.
            Assert.Contains("Receiver bank account:'EE47 1000 0010 2014 5685', spaces eliminated", errors)
            Dim x = TestHost.Pain(host.Folder & "/pay.xml")
            Assert.Equal("1", x("//p:GrpHdr/p:NbOfTxs"))
            Assert.Equal("EE471000001020145685", x("//p:CdtTrfTxInf[p:PmtId/p:EndToEndId='N-108']/p:CdtrAcct/p:Id/p:IBAN"))
        End Using
    End Sub

    <Theory>
    <InlineData("SepaExport")>
    <InlineData("TelehansaExport")>
    Public Sub ExportedUncertifiedDocumentsReopenUnlessKeepState(Plugin As String)
        Using host As New TestHost
            ' Document 102 is marked certified and both documents get a bbooking row, so the
            ' export's treatment of each can be told apart.
            host.Run("UPDATE gdocument SET IsCertified=1 WHERE ID=102; INSERT INTO bbooking (IDDoc, Amount) VALUES (101, 1), (102, 1)")
            host.Export(Plugin, "VDBank", {101, 102}, host.Win & "pay")
            ' The uncertified document 101 is set to state P and loses its booking, while the
            ' certified 102 keeps state H and its booking row.
            Assert.Equal("P", host.Scalar("SELECT DocState FROM gdocument WHERE ID=101"))
            Assert.Equal("H", host.Scalar("SELECT DocState FROM gdocument WHERE ID=102"))
            Assert.Equal(102L, host.Scalar("SELECT group_concat(IDDoc) FROM bbooking"))
            ' Once the VDBankOut KeepState option is 1, exporting 101 again must leave its state
            ' at H.
            host.Run("UPDATE gdocument SET DocState='H' WHERE ID=101; INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (1, 'VDBankOut', 'KeepState', '1')")
            host.Export(Plugin, "VDBank", {101, 102}, host.Win & "pay2")
            Assert.Equal("H", host.Scalar("SELECT DocState FROM gdocument WHERE ID=101"))
        End Using
    End Sub

    <Fact>
    Public Sub ExportSEPAXMLOptionHandsTheIDsToTheStoredProcedure()
        Using host As New TestHost
            ' When the ExportSEPAXML option is 1, the stored procedure is called and gets the
            ' selected ids as "IDs:101,102".
            host.Run("UPDATE SAFOption SET OptValue='1' WHERE Name='ExportSEPAXML'")
            host.Export("SepaExport", "VDBank", {101, 102}, host.Win & "pay")
            Assert.True(host.Said("stored procedure ExportSEPAXML"))
            Assert.True(host.Said("SPParams/2/Value=IDs:101,102"))
        End Using
    End Sub

    <Fact>
    Public Sub TelehansaExportWritesOneRecordAPayment()
        Using host As New TestHost
            host.Export("TelehansaExport", "VDBank", Nothing, host.Win & "pay")
            Dim lines = IO.File.ReadAllLines(host.Folder & "/pay.mk")
            Assert.Equal(2, lines.Length)
            ' The record is fixed width: amount 1250.50 is written in cents on 12 digits as
            ' 000000125050, followed by the date 261210 as yyMMdd and the document number.
            Assert.StartsWith("MKU 1  HABEE382200221020145685SEBEE471000001020145685           Kask ja Poeg AS               000000125050261210P-101", lines(0))
            ' Characters 263 to 272 hold the currency code and then the reference, giving
            ' "EUR1234561".
            Assert.Equal("EUR1234561", lines(0).Substring(263, 10))
            Assert.StartsWith("MKU 1  HABEE382200221020145685NDE3300-1234567", lines(1))
            ' Telehansa reports skipped payments with dates as MM/dd/yyyy, unlike the dd.MM.yyyy
            ' used in the SEPA error file.
            Assert.True(host.Said("P-103 12/11/2026 - Receiver bank account is missing"))
            Assert.True(host.Said("P-104 12/12/2026 - Explanation is empty!"))
            ' With any rejected payment in the run the success message is not given; exporting
            ' only the valid 101 and 102 gives it exactly once.
            Assert.False(host.Said("Data exported successfully"))
            host.Export("TelehansaExport", "VDBank", {101, 102}, host.Win & "pay")
            Assert.Single(host.Callback.Messages.Where(Function(m) m.Contains("Data exported successfully")))
        End Using
    End Sub

    ''' <summary>A runtime error is logged next to the payment file, not in it.</summary>
    <Fact>
    Public Sub TelehansaExportErrorGoesToItsOwnLog()
        Using host As New TestHost
            ' The trigger aborts every update of gdocument, forcing a runtime error after the
            ' records are written.
            host.Run("CREATE TRIGGER locked BEFORE UPDATE ON gdocument BEGIN SELECT RAISE(ABORT, 'period is locked'); END")
            host.Export("TelehansaExport", "VDBank", {101, 102}, host.Win & "pay")
            Assert.Contains("****** Errors", IO.File.ReadAllText(host.Folder & "/pay.mk.err"))
            Assert.DoesNotContain("Errors", IO.File.ReadAllText(host.Folder & "/pay.mk"))
        End Using
    End Sub

End Class
