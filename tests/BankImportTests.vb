Imports Mellaria.SAF.ServFunctions

Public Class BankImportTests

    <Fact>
    Public Sub Camt053EntriesStandAsTransactionsOnce()
        Using host As New TestHost
            Dim file = host.Sample("camt053.xml")
            Dim plugin = host.Plugin("BankImport")
            plugin.ImportData(host.Connect, file)
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SAFBTransaction"))
            Assert.Equal(1250.5, host.Scalar("SELECT Amount FROM SAFBTransaction WHERE EntryReference='NTRY-0001' AND CD='CRDT' AND Reference='1234561' AND PartnerAcc='EE471000001020145685'"))
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM vptelebankrow WHERE idvptelebank=" & CStr(ParamsValue(plugin.Properties, "MsgId"))))
            Assert.Contains(host.Callback.Messages, Function(m) m.Contains("ImportTransaction on SAFBTransaction"))
            Assert.Equal(0L, host.Scalar("SELECT COUNT(*) FROM VPTelebank"))
            plugin.ImportData(host.Connect, file)
            Assert.Equal(2L, host.Scalar("SELECT COUNT(*) FROM SAFBTransaction"))
        End Using
    End Sub

End Class
