Imports Mellaria.SAF.ServFunctions

Public Class MTaskuImportTests

    <Fact>
    Public Sub CamtRowsStandOnceWithTheirOwnDates()
        Using host As New TestHost
            Dim file = host.Sample("mtasku-camt054.xml")
            Dim plugin = host.Import("mTaskuImport", file)
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SAFBTransaction"))
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM vptelebankrow WHERE idvptelebank=" & CStr(ParamsValue(plugin.Properties, "MsgId"))))
            ' Each entry keeps its own booking date along with its instruction id, issuer and
            ' instructed amount.
            Assert.Equal(#12/13/2026#, host.Scalar("SELECT BookingDate FROM SAFBTransaction WHERE EntryReference='MT-0001' AND InstructionId='MT-INSTR-1' AND Issuer='mTasku' AND InstructedAmount=42"))
            Assert.Equal(#12/14/2026#, host.Scalar("SELECT BookingDate FROM SAFBTransaction WHERE EntryReference='MT-0002'"))
            Assert.True(host.Said("ImportTransaction on SAFBTransaction"))
            host.Import("mTaskuImport", file)
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SAFBTransaction"))
            ' A file imported by path, outside folder mode, is not moved.
            Assert.True(IO.File.Exists(host.Folder & "/mtasku-camt054.xml"))
        End Using
    End Sub

    <Fact>
    Public Sub OtherTableTakesTheBatchOnItsRows()
        Using host As New TestHost
            ' WHERE 0 copies the SAFBTransaction columns into BankRows without any rows.
            host.Run("CREATE TABLE BankRows AS SELECT * FROM SAFBTransaction WHERE 0")
            Dim plugin = host.Import("mTaskuImport", host.Sample("mtasku-camt054.xml"), "TableName=BankRows")
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM BankRows WHERE idvptelebank=" & CStr(ParamsValue(plugin.Properties, "MsgId"))))
            ' With TableName set, the rows and the batch id go to that table and vptelebankrow
            ' stays empty.
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM vptelebankrow"))
        End Using
    End Sub

    <Fact>
    Public Sub FolderModeMovesImportedFilesUnlessTransactionsAreDisabled()
        Using host As New TestHost
            Dim folders = host.FolderMode()
            IO.File.Copy(host.Sample("mtasku-camt054.xml").Replace("\", "/"), host.Folder & "/in/a.xml")
            ' With DisableImportTransactions=1 the file is not moved; the run without it moves it
            ' to done.
            host.Import("mTaskuImport", "", folders.Concat({"DisableImportTransactions=1"}).ToArray())
            Assert.True(IO.File.Exists(host.Folder & "/in/a.xml"))
            host.Import("mTaskuImport", "", folders)
            Assert.True(IO.File.Exists(host.Folder & "/done/a.xml"))
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SAFBTransaction"))
        End Using
    End Sub

    ''' <summary>A file that is not camt stays in the folder, and the camt files listed after it are imported.</summary>
    <Fact>
    Public Sub FolderGoesOnPastAFileThatIsNotCamt()
        Using host As New TestHost
            Dim folders = host.FolderMode()
            Dim camt = host.Sample("mtasku-camt054.xml").Replace("\", "/")
            IO.File.WriteAllText(host.Folder & "/in/notes.txt", "not a statement")
            Dim n = 0
            Do
                n += 1
                IO.File.Copy(camt, host.Folder & "/in/c" & n & ".xml")
            Loop Until Path.GetFileName(Directory.GetFiles(host.Folder & "/in").Last()) <> "notes.txt"
            host.Import("mTaskuImport", "", folders)
            Assert.Equal({"notes.txt"}, Directory.GetFiles(host.Folder & "/in").Select(Function(f) Path.GetFileName(f)))
            ' Every camt copy, all n of them, has to reach the done folder.
            Assert.Equal(n, Directory.GetFiles(host.Folder & "/done").Length)
        End Using
    End Sub

    <Fact>
    Public Sub FileThatIsNotCamtGivesErrXml()
        Using host As New TestHost
            ' A bank statement that is not camt.054 is refused with "Invalid XML structure" and
            ' stores nothing.
            host.Import("mTaskuImport", host.Sample("b4b-statement.xml"))
            Assert.True(host.Said("Invalid XML structure"))
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM SAFBTransaction"))
        End Using
    End Sub

End Class
