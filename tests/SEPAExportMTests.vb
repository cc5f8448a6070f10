''' <summary>SEPAExportM: one SEPA batch for a payroll report or for purchase invoices.</summary>
Public Class SEPAExportMTests

    ''' <summary>
    ''' Exports payroll report 301 as one pain.001 batch: three transactions totalling 2850.00 under
    ''' category SALA, with each paid row marked by a SentTS.
    ''' </summary>
    <Fact>
    Public Sub PayrollReportPaysEachPersonAndAccountAndMarksTheRowsSent()
        Using host As New TestHost
            ' The name has no extension; the file read back is payroll.xml.
            host.Export("SepaExportM", "WPReport", 301, host.Win & "payroll")
            Dim x = TestHost.Pain(host.Folder & "/payroll.xml")
            Assert.Equal("3", x("//p:GrpHdr/p:NbOfTxs"))
            Assert.Equal("2850.00", x("//p:PmtInf/p:CtrlSum"))
            Assert.Equal("SALA", x("//p:PmtInf/p:PmtTpInf/p:CtgyPurp/p:Cd"))
            Assert.Equal("150.00", x("//p:CdtTrfTxInf[p:Cdtr/p:Nm='Kask ja Poeg AS']/p:Amt/p:InstdAmt"))
            Assert.Equal("EE471000001020145685", x("//p:CdtTrfTxInf[p:Cdtr/p:Nm='Mari Maasikas']/p:CdtrAcct/p:Id/p:IBAN"))
            Assert.Equal(3L, host.Scalar("SELECT COUNT(*) FROM WDocumentRow WHERE SentTS IS NOT NULL"))
        End Using
    End Sub

    <Fact>
    Public Sub ReferenceCurrencyModePaysTheReferenceAmounts()
        Using host As New TestHost
            ' With CurrencyMode 'R' and each AmountRef half its AmountBase, the total halves from
            ' 2850.00 to 1425.00, in the currency the refcurrency option names.
            host.Run("UPDATE WPReport SET CurrencyMode='R'; UPDATE WPReportRow SET AmountRef=AmountBase/2; INSERT INTO SAFOption VALUES ('grcurrency', 'refcurrency', '2')")
            host.Export("SepaExportM", "WPReport", 301, host.Win & "payroll")
            Dim x = TestHost.Pain(host.Folder & "/payroll.xml")
            Assert.Equal("1425.00", x("//p:PmtInf/p:CtrlSum"))
            Assert.Equal("USD", x("//p:CdtTrfTxInf[p:Cdtr/p:Nm='Mari Maasikas']/p:Amt/p:InstdAmt/@Ccy"))
        End Using
    End Sub

    <Fact>
    Public Sub UnsavedFileMarksNoRowSent()
        Using host As New TestHost
            ' The folder "nowhere" is never created, so the file cannot be saved and no row may be
            ' marked sent nor success announced.
            host.Export("SepaExportM", "WPReport", 301, host.Win & "nowhere\payroll")
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM WDocumentRow WHERE SentTS IS NOT NULL"))
            Assert.False(host.Said("Data exported successfully"))
        End Using
    End Sub

    <Fact>
    Public Sub PurchaseInvoicesAreSummedPerWorker()
        Using host As New TestHost
            ' Two invoice IDs are passed as an array, where the report takes one ID; the two
            ' transactions total 99.70, one of them 35.50.
            host.Export("SepaExportM", "PDInvoice", {401, 402}, host.Win & "expenses")
            Dim x = TestHost.Pain(host.Folder & "/expenses.xml")
            Assert.Equal("2", x("//p:GrpHdr/p:NbOfTxs"))
            Assert.Equal("99.70", x("//p:GrpHdr/p:CtrlSum"))
            Assert.Equal("35.50", x("//p:CdtTrfTxInf[p:Cdtr/p:Nm='Mari Maasikas']/p:Amt/p:InstdAmt"))
        End Using
    End Sub

    <Theory>
    <InlineData("UPDATE GRBank SET CorrespAccount='' WHERE ID=1", "Owner's bank BIC code is missing")>
    <InlineData("UPDATE GRBankAccount SET BankAccNo='EE382200221020145686' WHERE ID=1", "Owner's IBAN:'EE382200221020145686' is not correct")>
    Public Sub OwnerAccountWithoutBICOrValidIBANStopsTheExport(Change As String, Message As String)
        ' One case blanks the owner's BIC, the other alters the last IBAN digit so its check
        ' fails; either way no file is written.
        Using host As New TestHost
            host.Run(Change)
            host.Export("SepaExportM", "WPReport", 301, host.Win & "payroll")
            Assert.True(host.Said(Message))
            Assert.False(IO.File.Exists(host.Folder & "/payroll.xml"))
        End Using
    End Sub

    <Fact>
    Public Sub PersonWithAWrongIBANIsLeftOut()
        Using host As New TestHost
            host.Run("UPDATE WRPerson SET BankAccNo='EE471000001020145686' WHERE ID=1")
            host.Export("SepaExportM", "WPReport", 301, host.Win & "payroll")
            Assert.Equal("2", TestHost.Pain(host.Folder & "/payroll.xml")("//p:GrpHdr/p:NbOfTxs"))
            Assert.Contains("Receiver's IBAN:'EE471000001020145686' is not correct", IO.File.ReadAllText(host.Folder & "/payroll.xml.err"))
            ' Only rows 2 and 3 may be marked, the left-out payment staying unsent; the ordered
            ' subquery makes group_concat give "2,3".
            Assert.Equal("2,3", host.Scalar("SELECT group_concat(ID) FROM (SELECT ID FROM WDocumentRow WHERE SentTS IS NOT NULL ORDER BY ID)"))
        End Using
    End Sub

End Class
