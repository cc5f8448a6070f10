Imports System.Xml

Public Class SEPAExportTests

    <Fact>
    Public Sub ValidPaymentsGoToPain001AndTheOthersToTheErrorFile()
        Using host As New TestHost
            Dim file = host.Folder.Replace("/", "\") & "\pay"
            host.Plugin("SepaExport").ExportData(host.Connect.Parent.InitObject("VDBank"), Nothing, file)
            Dim doc As New XmlDocument
            doc.Load(host.Folder & "/pay.xml")
            Dim ns As New XmlNamespaceManager(doc.NameTable)
            ns.AddNamespace("p", "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03")
            Assert.Equal("2", doc.SelectSingleNode("//p:GrpHdr/p:NbOfTxs", ns).InnerText)
            Assert.Equal("1560.50", doc.SelectSingleNode("//p:GrpHdr/p:CtrlSum", ns).InnerText)
            Assert.Equal("1", doc.SelectSingleNode("//p:GrpHdr/p:MsgId", ns).InnerText)
            Assert.Equal("1234561", doc.SelectSingleNode("//p:CdtTrfTxInf[p:PmtId/p:EndToEndId='P-101']/p:RmtInf/p:Strd/p:CdtrRefInf/p:Ref", ns).InnerText)
            Assert.Equal("3300-1234567", doc.SelectSingleNode("//p:CdtTrfTxInf[p:PmtId/p:EndToEndId='P-102']/p:CdtrAcct/p:Id/p:Othr/p:Id", ns).InnerText)
            Dim errors = IO.File.ReadAllText(host.Folder & "/pay.xml.err")
            Assert.Contains("P-103 11.12.2026 - Receiver bank account is missing", errors)
            Assert.Contains("P-104", errors)
            Assert.Equal("P", host.Scalar("SELECT DocState FROM gdocument WHERE ID=101"))
            Assert.Equal("H", host.Scalar("SELECT DocState FROM gdocument WHERE ID=103"))
        End Using
    End Sub

End Class
