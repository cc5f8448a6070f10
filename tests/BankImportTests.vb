Imports Mellaria.SAF.SAFBankImpExpNET
Imports Mellaria.SAF.ServFunctions

Public Class BankImportTests

    <Fact>
    Public Sub Camt053EntriesStandAsTransactionsOnce()
        ' The test expects the camt053 sample to give exactly two SAFBTransaction rows, with entry
        ' reference, credit/debit code, reference and partner account stored as read, and expects
        ' a second import of the same file to add none.
        Using host As New TestHost
            Dim file = host.Sample("camt053.xml")
            Dim plugin = host.Import("BankImport", file)
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SAFBTransaction"))
            Assert.Equal(1250.5, host.Scalar("SELECT Amount FROM SAFBTransaction WHERE EntryReference='NTRY-0001' AND CD='CRDT' AND Reference='1234561' AND PartnerAcc='EE471000001020145685'"))
            ' The batch id comes back through the plugin's Properties as MsgId; both staging rows
            ' must carry it, along with currency 1 and bank account 1.
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM vptelebankrow WHERE idgrcurrency=1 AND idgrbankaccount=1 AND idvptelebank=" & CStr(ParamsValue(plugin.Properties, "MsgId"))))
            Assert.True(host.Said("ImportTransaction on SAFBTransaction"))
            ' Rows land in vptelebankrow while VPTelebank itself stays empty, so the batch id is
            ' not backed by a header row here.
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM VPTelebank"))
            host.Import("BankImport", file)
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SAFBTransaction"))
        End Using
    End Sub

    ''' <summary>Each format is written as "#7" blocks and booked by SEBImport; a run whose booking fails leaves its
    ''' transactions to the next run, and a run after a booked one finds them in THVVLog.</summary>
    <Theory>
    <InlineData("b4b-statement.xml", 204)>
    <InlineData("alert.xml", 205)>
    <InlineData("moka.xml", 206)>
    Public Sub XmlStatementIsBookedThroughSEBImportOnce(Sample As String, Invoice As Integer)
        Using host As New TestHost
            Directory.CreateDirectory(host.Folder & "/done")
            Dim file = host.Sample(Sample)
            Dim outPath = "General/OutPath=" & host.Win & "done\"
            ' With GRDocType at 0 the booking step fails, so no voucher row is written and the
            ' transactions wait for the next run.
            host.Run("UPDATE SAFUserOption SET OptValue='0' WHERE Name='GRDocType'")
            host.Import("BankImport", file, outPath)
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM VDVoucherRow"))
            host.Run("UPDATE SAFUserOption SET OptValue='1' WHERE Name='GRDocType'")
            host.Import("BankImport", file, outPath)
            ' Each sample must book exactly one voucher row whose IDSourceDoc is the invoice id
            ' given in the InlineData, for example 204 for b4b-statement.xml.
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDVoucherRow WHERE IDSourceDoc=" & Invoice))
            ' Single fails if a second .imp file exists, so both a failed and a successful run
            ' have to leave at most one file behind.
            Dim imp = Directory.GetFiles(host.Folder & "/done", "*.imp").Single()
            Assert.StartsWith("#7", IO.File.ReadAllText(imp))
            ' A third run over the same file must neither add a voucher row nor write another .imp
            ' file.
            host.Import("BankImport", file, outPath)
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM VDVoucherRow WHERE IDSourceDoc=" & Invoice))
            Assert.Single(Directory.GetFiles(host.Folder & "/done", "*.imp"))
        End Using
    End Sub

    <Fact>
    Public Sub NegativeAmountIsLoggedButNotWritten()
        Using host As New TestHost
            Directory.CreateDirectory(host.Folder & "/done")
            host.Import("BankImport", host.Sample("b4b-statement.xml"), "General/OutPath=" & host.Win & "done\")
            Dim imp = IO.File.ReadAllText(Directory.GetFiles(host.Folder & "/done", "*.imp").Single())
            ' The statement holds B4B-0001 and B4B-0002; only the first reaches the "#7" file,
            ' while the negative one is found as a THVVLog row.
            Assert.Contains("B4B-0001", imp)
            Assert.DoesNotContain("B4B-0002", imp)
            Assert.Equal(1L, host.Scalar("SELECT COUNT(*) FROM THVVLog WHERE TransID='B4B-0002'"))
        End Using
    End Sub

    <Theory>
    <InlineData("<BIC>HABAEE2X</BIC>", "<BIC>EEUHEE2X</BIC>", "Data import error")>
    <InlineData("<IBAN>EE382200221020145685</IBAN><BIC>", "<IBAN>EE471000001020145685</IBAN><BIC>", "Owner bank account is missing!")>
    Public Sub AlertOfAnotherBankOrAccountIsRefused(Text As String, Other As String, Message As String)
        Using host As New TestHost
            Dim file = host.Sample("alert.xml")
            ' The sample has been copied into host.Folder, so the edit is made on the copy that
            ' the import reads, not on the original.
            IO.File.WriteAllText(host.Folder & "/alert.xml", IO.File.ReadAllText(host.Folder & "/alert.xml").Replace(Text, Other))
            host.Import("BankImport", file)
            Assert.True(host.Said(Message))
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM VDVoucherRow"))
            ' A refused file is not moved away, and no voucher row is booked.
            Assert.True(IO.File.Exists(host.Folder & "/alert.xml"))
        End Using
    End Sub

    <Fact>
    Public Sub TransferWiseFileGoesToTheStoredProcedure()
        Using host As New TestHost
            host.Import("BankImport", host.Sample("transferwise.csv"))
            Assert.True(host.Said("VDVoucher_TransferwiseImport"))
            ' The second stored procedure parameter carries the quoted header text "TransferWise
            ' ID" from the CSV.
            Assert.True(host.Said("SPParams/2/Value=""TransferWise ID"""))
            Assert.True(host.Said("TRANSFER-90001"))
        End Using
    End Sub

    <Fact>
    Public Sub FolderModeImportsKnownFilesAndMovesThem()
        Using host As New TestHost
            Dim folders = host.FolderMode()
            For Each f In {"camt053.xml", "telehansa.txt", "mtasku-camt054.xml"}
                IO.File.Copy(host.Sample(f).Replace("\", "/"), host.Folder & "/in/" & f)
            Next
            ' An empty .sig companion file is placed beside camt053.xml to check that it is not
            ' swept along with it.
            IO.File.WriteAllText(host.Folder & "/in/camt053.xml.sig", "")
            host.Import("BankImport", "", folders)
            ' Only the camt files move to done; telehansa.txt and the .sig file stay in the in
            ' folder, and the four rows are two from each camt file.
            Assert.Equal({"camt053.xml.sig", "telehansa.txt"}, Directory.GetFiles(host.Folder & "/in").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
            Assert.Equal({"camt053.xml", "mtasku-camt054.xml"}, Directory.GetFiles(host.Folder & "/done").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
            Assert.Equal(4L, host.Scalar("SELECT COUNT(*) FROM SAFBTransaction"))
        End Using
    End Sub

    ''' <summary>camt files in the folder whose rows can't be stored are each reported and left in place.</summary>
    <Theory>
    <InlineData("BankImport")>
    <InlineData("mTaskuImport")>
    Public Sub CamtFileThatFailsDoesNotStopTheFolder(Plugin As String)
        Using host As New TestHost
            Dim folders = host.FolderMode()
            Dim camt = host.Sample("camt053.xml").Replace("\", "/")
            For Each f In {"a.xml", "b.xml"}
                IO.File.Copy(camt, host.Folder & "/in/" & f)
            Next
            ' Pointing TableName at a table that does not exist makes storing the rows of each
            ' file fail, so every file gives its own "no such table" message and both stay in the
            ' in folder.
            host.Import(Plugin, "", folders.Concat({"TableName=NoSuchTable"}).ToArray())
            Assert.Equal(2, host.Callback.Messages.Where(Function(m) m.Contains("no such table")).Count())
            Assert.Equal(2, Directory.GetFiles(host.Folder & "/in").Length)
        End Using
    End Sub

    ''' <summary>A camt file that declares no namespace is read alike, and entries without references or amount details each stand.</summary>
    <Theory>
    <InlineData("BankImport", "camt053.xml", 1560.5)>
    <InlineData("mTaskuImport", "mtasku-camt054.xml", 64.9)>
    Public Sub CamtWithoutNamespaceOrReferencesGivesEveryEntry(Plugin As String, Sample As String, Total As Double)
        Using host As New TestHost
            Dim file = host.Sample(Sample)
            ' The regex strips the default namespace declaration along with every NtryRef,
            ' AcctSvcrRef and AmtDtls element, so the entries are read by local names with no
            ' references or amount details.
            Dim xml = Text.RegularExpressions.Regex.Replace(IO.File.ReadAllText(host.Folder & "/" & Sample), " xmlns=""[^""]*""|<NtryRef>[^<]*</NtryRef>|<AcctSvcrRef>[^<]*</AcctSvcrRef>|<AmtDtls>.*?</AmtDtls>", "")
            IO.File.WriteAllText(host.Folder & "/" & Sample, xml)
            host.Import(Plugin, file)
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SAFBTransaction"))
            ' The sum checks that both amounts still come through without AmtDtls: 1560.5 for
            ' camt053 and 64.9 for the mTasku file.
            Assert.Equal(Total, host.Scalar("SELECT SUM(Amount) FROM SAFBTransaction"))
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM vptelebankrow"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingFolderOrUnknownFileIsReported()
        Using host As New TestHost
            ' FilePath names a folder that does not exist, which has to be reported as undefined
            ' folders.
            host.Import("BankImport", "", "General/FilePath=" & host.Win & "nowhere", "General/OutPath=" & host.Win, "General/ErrorsPath=" & host.Win)
            Assert.True(host.Said("Import, Out or Errors folders not defined"))
            ' A Telehansa text file given directly to BankImport is not read as a statement and
            ' gives "Invalid XML structure".
            host.Import("BankImport", host.Sample("telehansa.txt"))
            Assert.True(host.Said("Invalid XML structure"))
            host.Callback.Messages.Clear()
            ' With no file path and no folder options the import must stay silent, which is why
            ' the message list is cleared first.
            host.Import("BankImport", "")
            Assert.Empty(host.Callback.Messages)
        End Using
    End Sub

End Class
