' Exports outgoing payment documents as an ISO 20022 pain.001.001.03 credit-transfer XML file for
' a host that drives plugins through ISAFImportExportNET. ExportData takes one of two paths. It
' can hand the document IDs to the ExportSEPAXML stored procedure and write the XML that comes
' back. Otherwise it walks the records itself, checks each one, writes one PmtInf per payment, and
' fills the group header last, once the count and total are known. Errors and warnings for each
' document are collected through AddError, then appended to a .err file beside the output and
' shown in a dialog. Option Compare Text makes string =, <>, InStr and Select Case
' case-insensitive here, so "ben" matches "BEN" and "ee" matches "EE".
Option Compare Text
Imports System.IO
Imports System.Xml
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFBankImpExpNET.UIStrings

''' <summary>
''' Implements the host's import/export plugin contract for export only: ImportData returns Nothing
''' and ImportFileMask is empty.
''' </summary>
Public Class SEPAExport
    Implements ISAFImportExportNET

    ''' <summary>
    ''' ExportData uses the callback for the overwrite prompt, progress notifications and result
    ''' messages, so the host sets it through Callback before exporting.
    ''' </summary>
    Private mCallback As SAFTypeLibNET.ISAFCallback
    ''' <summary>
    ''' Settings exchanged with the host: FileMask is set on creation, Refresh is written during
    ''' export, and TotalAmountField is read to choose the amount column.
    ''' </summary>
    Private mProperties As SAFParamsTypeLib.ISAFParams
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' ExportData sets this again for every exported document from the partner account's foreign
    ''' flag, so any earlier value does not carry into the output.
    ''' </summary>
    Private mMode As String

    Private WriteOnly Property Callback() As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal Value As SAFTypeLibNET.ISAFCallback)
            mCallback = Value
        End Set
    End Property

    Private Property Properties() As SAFParamsTypeLib.ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
        Get
            Properties = mProperties
        End Get
        Set(ByVal Value As SAFParamsTypeLib.ISAFParams)
            mProperties = Value
        End Set
    End Property

    Public WriteOnly Property Mode As String
        Set(value As String)
            mMode = value
        End Set
    End Property

    ''' <summary>
    ''' New calls this, so the parameter set and its file mask exist before the host reads
    ''' Properties.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = CreateParams
        ParamsValue(mProperties, "FileMask") = SStr(safStrings.str_DataFiles, "", "")
    End Sub

    Public Sub New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Returns Nothing on every path; its results are the XML file, the document updates and the
    ''' messages. Control runs down through labels: Done shows the result, FinishExport writes
    ''' collected errors, and ErrHandle and Close deal with raised errors.
    ''' </summary>
    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData
        Dim bAllDocs As Boolean
        Dim I As Integer
        Dim nodeDoc As XmlElement
        Dim nodeCstmrCdtTrfInitn As XmlElement
        Dim nodeGrpHdr As XmlElement
        Dim nodePmtInf As XmlElement
        Dim nodePmtTpInf As XmlElement
        Dim nodeSvcLvl As XmlElement
        Dim nodeDbtrAcct As XmlElement
        Dim nodeDbtrAgt As XmlElement
        Dim nodeCdtTrfTxInf As XmlElement
        Dim nodePmtId As XmlElement
        Dim nodeAmt As XmlElement
        Dim nodeInstdAmt As XmlElement
        Dim nodeCdtrAgt As XmlElement
        Dim nodeCdtr As XmlElement
        Dim nodeCdtrAcct As XmlElement
        Dim nodeRgltryRptg As XmlElement
        Dim nodeDtls As XmlElement
        Dim nodeRmtInf As XmlElement
        Dim nodeStrd As XmlElement
        Dim nodeCdtrRefInf As XmlElement
        Dim nodeOthr As XmlElement
        Dim nodeCdOrPrtry As XmlElement
        Dim nodeInitgPty As XmlElement
        Dim nodeId As XmlElement
        Dim nodeSchmeNm As XmlElement
        Dim nodeOrgId As XmlElement
        Dim nodeFinInstnId As XmlElement
        Dim nodeFinInstnId1 As XmlElement
        Dim nodeMmbId As XmlElement
        Dim nodeClrSysMmb As XmlElement
        Dim nodePstlAdr As XmlElement
        Dim msAFMsgResult As SAFMsgBoxResult
        Dim errDescr As String
        Dim oSAFObject As ISAFObject
        Dim oOwnerRs As ISAFObject
        Dim oTmpRs As ISAFObject
        Dim oCmd As ISAFObject
        Dim nOwner As Integer
        Dim sExplanation As String
        Dim iExpNo As Integer
        Dim adom As Xml.XmlNode
        Dim sStreamWriter As StreamWriter
        Dim sCountry As String
        Dim sAmount As Decimal
        Dim sCurrency As String
        Dim sLogFile As String = ""
        Dim sDocDate As String
        Dim nodeDbtr As XmlElement = Nothing
        nodeGrpHdr = Nothing
        nodeCstmrCdtTrfInitn = Nothing
        nodeInitgPty = Nothing
        nodeSchmeNm = Nothing
        nodePmtInf = Nothing
        nodeDbtrAcct = Nothing
        nodeDbtrAgt = Nothing
        nodePmtTpInf = Nothing
        nodeSvcLvl = Nothing
        nodeCdtTrfTxInf = Nothing
        nodePmtId = Nothing
        nodeAmt = Nothing
        nodeCdtrAgt = Nothing
        nodeFinInstnId1 = Nothing
        nodeCdtr = Nothing
        nodeCdtrAcct = Nothing
        nodeId = Nothing
        nodeOrgId = Nothing
        nodeOthr = Nothing
        nodeRgltryRptg = Nothing
        nodeDtls = Nothing
        nodeRmtInf = Nothing
        nodeCdtrRefInf = Nothing
        Dim sErrText As String
        Dim sTmp As String
        Dim sTDocuments As String
        Dim frmImpMessages As SAFCompNET.frmImpMessagesBase
        Dim sOwnerBICCharge As String
        Dim sOwnerIBANCharge As String
        Dim bParams As SAFParamsTypeLib.ISAFParams
        Dim sPartnerBICCharge As String
        Dim sPartnerIBANCharge As String
        Dim sOrgnCode As String
        Dim sOwnerAcc As String
        Dim sOwnerBraCode As String
        Dim sOwnerBIC As String
        Dim sOwnerBICCode As String
        Dim sInitiatorId As String
        Dim sName As String
        Dim nodeTp As XmlElement = Nothing
        nodeCdOrPrtry = Nothing
        nodeStrd = Nothing
        nodeInstdAmt = Nothing
        nodeMmbId = Nothing
        nodeClrSysMmb = Nothing
        nodePstlAdr = Nothing
        sOrgnCode = ""
        sAmount = 0
        Dim sIDs As String
        Dim sPartnerAcc As String
        Dim sPartnerBraCode As String
        Dim sBICCity As String
        Dim sBankSwift As String
        Dim sBIC As String
        Dim sBICName As String
        Dim sPartnerCode As String
        Dim sPartner As String
        Dim bIntBank As Boolean
        Dim bEE As Boolean
        Dim iBalance As Integer
        Dim sCharge As String
        Dim strTmp As String
        Dim tDocuments() As String
        Dim sDocNo As String
        Dim tDoc() As String
        Dim sDocs As String
        Dim sAmountField As String = ""

        On Error GoTo ErrHandle

        ' sErrText is cleared only after a normal finish. At Close, a non-empty sErrText means an
        ' error jumped to ErrHandle, which writes the error file and shows the message.
        sErrText = SStr(safStrings.str_ErrInsertRecord)

        ' Without an object there is no connection, type, order or filter to work from.
        If SAFObject Is Nothing Then
            Return Nothing
        End If

        mSAFConnect = SAFObject.SAFConnect
        Dim bKeepState As Boolean

        ' When KeepState is set, exported documents keep their state and bookings.
        bKeepState = CBool(mSAFConnect.GetUserOption(SAFObject.SAFConnect.UserID, "VDBankOut", "KeepState", False, False))

        ' A path whose last segment has no dot gets .xml here. The next check also adds it to
        ' names with another extension, so out\pay becomes out\pay.xml and out\pay.txt becomes
        ' out\pay.txt.xml, while pay.XML is kept as it is.
        If Trim(FileName) <> "" And InStr(FileName, "\") > 0 Then
            tDoc = Split(FileName, "\")
            If InStr(1, tDoc(UBound(tDoc)), ".") = 0 Then

                FileName = FileName + ".xml"
            End If
        End If
        If Not FileName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
            FileName = FileName & ".xml"
        End If
        ' Failures during the existence check and the prompt are ignored instead of ending the
        ' export.
        On Error Resume Next
        If File.Exists(FileName) Then

            msAFMsgResult = mCallback.MsgBox(1, SStr(safStrings.msg_OverwriteFile, FileName), SAFMsgBoxStyle.ebQuestion + SAFMsgBoxStyle.ebYesNo, "", "", 0)
            ' Answering No skips the whole export. FinishExport then finds no log text, and
            ' sErrText is still set.
            If msAFMsgResult = SAFMsgBoxResult.ebNo Then GoTo FinishExport
        End If

        On Error GoTo ErrHandle
        ' Refresh starts as RefreshAll, narrows to RefreshCurrent for single-document selections,
        ' and is cleared at Close after an error.
        ParamsValue(mProperties, "Refresh") = "RefreshAll"

        If Not IsNothing(Selection) Then

            If IsArray(Selection) Then
                ' For a zero-based array, UBound + 1 is the selection size. When it equals
                ' SAFObject.Count, every record in view is chosen, so the object's own filter is
                ' reused instead of an ID list.
                If UBound(Selection) + 1 = SAFObject.Count Then
                    sTDocuments = SAFObject.Filter
                Else

                    ReDim tDocuments(UBound(Selection))

                    For I = LBound(Selection) To UBound(Selection)
                        ' Each element passes through CLng, so only whole numbers reach the IN
                        ' list; a non-numeric element raises an error that ends in ErrHandle.
                        tDocuments(I) = CStr(CLng(CType(Selection, Array).GetValue(I)))
                    Next I

                    sTmp = Join(tDocuments, ",")
                    If I = 1 Then
                        ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                    End If
                    sTDocuments = "ID IN (" + sTmp + ")"
                End If
            ElseIf IsNumeric(Selection) Then
                sTDocuments = "ID=" & CStr(Selection)
                ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
            Else
                ' Any selection that is neither an array nor a number is used as a ready-made
                ' filter expression.
                sTDocuments = CStr(Selection)
            End If

        Else
            ' bAllDocs later makes the loop skip documents whose DocState is neither H nor P.
            bAllDocs = True
            sTDocuments = SAFObject.Filter
        End If

        ' Opens a fresh forward-only record set with the caller's type and order, limited by
        ' sTDocuments; both export paths read from it.
        oSAFObject = mSAFConnect.Parent.InitObject(SAFObject.SAFType, SAFObject.Order, sTDocuments, "", SAFTypeLibNET.SAFRecordSetType.ebForwardOnly)
        ' Progress runs up to Count + 1, and every record steps it once at NextRec, whether it was
        ' exported or skipped.
        If Not mCallback Is Nothing Then
            mCallback.Notify(123, SAFTypeLibNET.enuSAFNotifies.ebProgress, "", 1)
            mCallback.Notify(123, SAFTypeLibNET.enuSAFNotifies.ebMax, "", oSAFObject.Count + 1)
        End If

        ' dicErr, dicCount and tErrors are shared with AddError and declared outside this method.
        ' Resetting them keeps an earlier run's messages out of this log. At Done and
        ' FinishExport, the Count of dicErr decides whether errors were collected.
        dicErr = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        dicCount = 0
        ReDim tErrors(50)
        sDocs = ""
        sIDs = ""
        Dim OutputID As String = ""

        ' With the ExportSEPAXML stored-procedure option on, none of the per-document checks below
        ' run.
        If CBool(mSAFConnect.GetOption(0, "StoredProcs", "ExportSEPAXML", 1, False)) Then

            ' No DocState or IsOutGo filter is applied on this path; every ID in the record set is
            ' sent.
            Do While oSAFObject.EOF = False
                sIDs = sIDs + "," + CStr(oSAFObject.Field("ID"))
                oSAFObject.NextRec()
            Loop

            ' Each ID is added with a leading comma, and Mid drops the first one, so IDs 5 and 7
            ' give ",5,7" and then "IDs:5,7". sDocs stays non-empty from here on, and the test at
            ' Done uses that.
            sDocs = "IDs:" + Mid(sIDs, 2) + sDocs

            If CStr(ParamsValue(mProperties, "TotalAmountField")) <> "" Then
                sDocs = sDocs & "; TotalAmountField:" & CStr(ParamsValue(mProperties, "TotalAmountField"))
            End If

            bParams = mSAFConnect.Parent.newISAFParams()

            ParamsValue(bParams, "Name") = "ExportSEPAXML"
            AddSPParams(bParams, 1, 3, 1, 0, 0)
            ' Parameter 2 carries sDocs in; parameters 3 to 8 start as Nothing and are read back
            ' after the call.
            AddSPParams(bParams, 2, 203, 1, sDocs, 0)
            AddSPParams(bParams, 3, 203, 2, Nothing, 0)
            AddSPParams(bParams, 4, 203, 2, Nothing, 0)
            AddSPParams(bParams, 5, 203, 2, Nothing, 0)
            AddSPParams(bParams, 6, 203, 2, Nothing, 0)
            AddSPParams(bParams, 7, 203, 2, Nothing, 0)
            AddSPParams(bParams, 8, 3, 2, Nothing, 0)
            mSAFConnect.Execute("ExecuteSP", bParams)
            ' Parameter 3 returns the XML body, 4 and 5 return log text joined by a line break,
            ' and 8 returns the count that the messages report as exported.
            OutputID = CStr(ParamsValue(bParams, "SPParams", "3", "Value"))
            sLogFile = CStr(ParamsValue(bParams, "SPParams", "4", "Value"))

            If CStr(ParamsValue(bParams, "SPParams", "5", "Value")) <> "" Then
                sLogFile = sLogFile & If(sLogFile = "", "", vbCrLf) & CStr(ParamsValue(bParams, "SPParams", "5", "Value"))
            End If
            I = CInt(ParamsValue(bParams, "SPParams", "8", "Value")) + 1
            bParams = Nothing
            ' Only the body comes back, so the declaration is added here; WriteAllText replaces
            ' any existing file.
            OutputID = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & OutputID
            File.WriteAllText(FileName, OutputID)
            ' Jumps straight to the result message, skipping the DOM build and the message ID
            ' update.
            GoTo Done
        End If

        ' The owner company row comes from the Owner/GRCompany option; its Name is used for both
        ' Dbtr and InitgPty.
        nOwner = CInt(mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False))
        oOwnerRs = mSAFConnect.Parent.InitObject("select * from grcompany where id=" & nOwner, "", "", "", SAFTypeLibNET.SAFRecordSetType.ebForwardOnly)
        sName = Trim(CStr(oOwnerRs.Field("Name")))
        ' A custom amount field is used only if VDVoucher has a field with that name. Otherwise,
        ' and when none is set, TotalAmount is used. The chosen field feeds CtrlSum, InstdAmt and
        ' the running total.
        sAmountField = CStr(ParamsValue(mProperties, "TotalAmountField"))
        If sAmountField = "" Then
            sAmountField = "TotalAmount"
        Else
            oCmd = mSAFConnect.Parent.NewObject("VDVoucher")

            If Not oCmd.Fields.Exists(sAmountField) Then
                sAmountField = "TotalAmount"
            End If
            oCmd = Nothing
        End If
        ' domOB is declared outside this method and is recreated for each export.
        domOB = New XmlDocument()
        domOB.PreserveWhitespace = False
        adom = domOB.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8""")
        domOB.AppendChild(adom)
        adom = Nothing
        nodeDoc = domOB.CreateElement("Document")
        domOB.AppendChild(nodeDoc)

        ' The default namespace is set as a plain attribute on Document, which marks the file as
        ' pain.001.001.03.
        AddDOMAttribute(nodeDoc, "xmlns", "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03")
        AddDOMAttribute(nodeDoc, "xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")

        StartDomElement(nodeCstmrCdtTrfInitn, nodeDoc, "CstmrCdtTrfInitn", 0, "")

        'grupp header
        StartDomElement(nodeGrpHdr, nodeCstmrCdtTrfInitn, "GrpHdr", 0, "")

        ' oTmpRs and oSAFObject refer to the same record set. NextRec on one therefore moves both,
        ' and Count in the progress text is that of the whole set.
        oTmpRs = oSAFObject

        I = 1
        Do While Not oTmpRs.EOF
            ' Incoming documents are always skipped. Outgoing ones outside states H and P are
            ' skipped only when the whole filter is exported; an explicit selection exports them
            ' in any state.
            If CInt(oTmpRs.Field("IsOutGo")) = 0 Then
                GoTo NextRec
            Else
                If CStr(oTmpRs.Field("DocState")) <> "H" AndAlso CStr(oTmpRs.Field("DocState")) <> "P" Then
                    If bAllDocs Then GoTo NextRec
                End If
            End If
            ' The document number and date label most error and warning lines.
            sDocNo = Trim(CStr(oTmpRs.Field("Sourcedocno")))
            sDocDate = Vb6Format(oTmpRs.Field("DocDate"), "DD.MM.YYYY")


            sOwnerAcc = Trim(CStr(oTmpRs.Field("OwnerBAcc.BankAccNo")))
            sOwnerBraCode = Trim(CStr(oTmpRs.Field("OwnerBAcc.Code")))
            ' Each failed check adds one error line and goes to NextRec, so a bad document does
            ' not stop the rest. Only the first failing check per document is logged.
            If sOwnerAcc = "" Then
                errDescr = SStr(safStrings.str_Error) & sOwnerBraCode & " - " & SStr(safStrings.str_ErrOwnerBAccMissing)
                AddError(errDescr)
                GoTo NextRec
            End If


            ' The owner bank's CorrespAccount holds the BIC. The message names the bank code when
            ' there is one, and the document number and date otherwise.
            sOwnerBIC = Trim(CStr(oTmpRs.Field("OwnerBAcc.GRBank.CorrespAccount")))
            sOwnerBICCode = Trim(CStr(oTmpRs.Field("OwnerBAcc.GRBank.Code")))
            If sOwnerBIC = "" Then
                If sOwnerBICCode <> "" Then
                    errDescr = SStr(safStrings.str_Error) & sOwnerBICCode & " - " & SStr(safStrings.str_ErrOwnerSWIFTMissing)
                Else
                    errDescr = SStr(safStrings.str_Error) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.str_ErrOwnerSWIFTMissing)
                End If
                AddError(errDescr)
                GoTo NextRec
            End If
            sPartnerAcc = Trim(CStr(oTmpRs.Field("PartnerBAcc.BankAccNo")))
            sPartnerBraCode = Trim(CStr(oTmpRs.Field("PartnerBAcc.Code")))


            ' This foreign flag later sets mMode, and with it the account, charge, clearing and
            ' remittance layout of the payment.
            bIntBank = CBool(oTmpRs.Field("PartnerBAcc.ForeignAccount"))
            sBIC = Trim(CStr(oTmpRs.Field("PartnerBAcc.GRBank.Code")))
            sBICName = Trim(CStr(oTmpRs.Field("PartnerBAcc.GRBank.Name")))
            sBICCity = Trim(CStr(oTmpRs.Field("PartnerBAcc.GRBank.LocationAddr")))
            sBankSwift = Trim(CStr(oTmpRs.Field("PartnerBAcc.GRBank.CorrespAccount")))


            ' A name typed on the document wins over the partner's stored name.
            sPartner = Trim(CStr(oTmpRs.Field("PartnerName")))
            If sPartner = "" Then
                sPartner = Trim(CStr(oTmpRs.Field("Partner.Name")))
            End If

            sPartnerCode = Trim(CStr(oTmpRs.Field("Partner.Code")))

            ' If the partner bank code or account is missing, the first bank account of the
            ' partner company is looked up. Bank fields are always taken from that row. Account
            ' number, code and foreign flag are taken only when the document had no account. With
            ' no row, nothing changes.
            If (Trim(sBIC) = "" Or Trim(sPartnerAcc) = "") Then
                oCmd = mSAFConnect.Parent.InitObject("SELECT TOP 1 B.Code AS BankCode, B.Name as BankName, A.BankAccNo AS BAccNo,A.Code as AccCode, A.IBAN as IBAN, B.LocationAddr, B.CorrespAccount, A.ForeignAccount" + vbCrLf + "FROM GRBank B inner join GRBankAccount A on B.ID=A.IDGRBank" + vbCrLf + "WHERE  A.IDGRCompany=" & CLng(oTmpRs.Field("IDPartner")), "", "", "", SAFTypeLibNET.SAFRecordSetType.ebKeyset)

                If Not oCmd.EOF Then
                    sBIC = Trim(CStr(oCmd.Field("BankCode")))
                    sBICName = Trim(CStr(oCmd.Field("BankName")))
                    sBICCity = Trim(CStr(oCmd.Field("LocationAddr")))
                    sBankSwift = Trim(CStr(oCmd.Field("CorrespAccount")))

                    If sPartnerAcc = "" Then
                        sPartnerAcc = Trim(FieldToFile(oCmd.Field("BAccNo"), 34, " "))
                        sPartnerBraCode = Trim(CStr(oCmd.Field("AccCode")))
                        bIntBank = CBool(oCmd.Field("ForeignAccount"))
                    End If
                End If
                oCmd = Nothing
            End If

            ' The choice is made for each document: "F" for a foreign partner account, empty
            ' otherwise. It overwrites whatever was set through the Mode property.
            If bIntBank Then
                mMode = "F"
            Else
                mMode = ""

            End If

            ' The country on the document wins over the partner's country. A value of X is then
            ' replaced with EE.
            sCountry = Trim(CStr(oTmpRs.Field("Country")))

            If sCountry = "" Then
                sCountry = Trim(CStr(oTmpRs.Field("Partner.Country"))) 'parnerit aadressis
            End If

            If sCountry = "X" Then
                sCountry = "EE"

            End If

            ' This runs after the fallback lookup, so it fails only when neither the document nor
            ' the partner company supplies an account.
            If sPartnerAcc = "" Then
                If sPartnerBraCode <> "" Then
                    errDescr = SStr(safStrings.str_Error) & sPartnerBraCode & " - " & SStr(safStrings.str_ErrPartnerBAccMissing)
                Else
                    errDescr = SStr(safStrings.str_Error) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.str_ErrPartnerBAccMissing)
                End If
                AddError(errDescr)
                GoTo NextRec
            End If
            If sPartner = "" Then
                errDescr = SStr(safStrings.str_Error) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.msg_PartnerName)
                AddError(errDescr)
                GoTo NextRec
            End If

            ' A partner bank BIC is required unless the account starts with EE.
            If sBankSwift = "" And Not (Left(sPartnerAcc, 2) = "EE") Then
                errDescr = SStr(safStrings.str_Error) & sBIC & " - " & SStr(safStrings.str_ErrPartnerSWIFTMissing)
                AddError(errDescr)
                GoTo NextRec
            End If

            ' At least one of Explanation and ReferenceNo must be present, so every RmtInf branch
            ' below writes something.
            If Trim(CStr(oTmpRs.Field("Explanation"))) = "" And Trim(CStr(oTmpRs.Field("Referenceno"))) = "" Then
                errDescr = SStr(safStrings.str_Error) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.msg_RefNoExpl)
                AddError(errDescr)
                GoTo NextRec
            End If

            ' Spaces are stripped from both accounts and both BICs before validation. The original
            ' spaced values are kept in the Charge variables so the warnings below can quote them.
            sOwnerIBANCharge = ""
            sOwnerBICCharge = ""

            sPartnerIBANCharge = ""
            sPartnerBICCharge = ""
            If InStr(sOwnerAcc, " ") > 0 Then
                sOwnerIBANCharge = sOwnerAcc
                sOwnerAcc = Replace(sOwnerAcc, " ", "")
            End If

            If InStr(sPartnerAcc, " ") > 0 Then
                sPartnerIBANCharge = sPartnerAcc
                sPartnerAcc = Replace(sPartnerAcc, " ", "")
            End If

            If InStr(sOwnerBIC, " ") > 0 Then
                sOwnerBICCharge = sOwnerBIC
                sOwnerBIC = Replace(sOwnerBIC, " ", "")
            End If

            If InStr(sBankSwift, " ") > 0 Then
                sPartnerBICCharge = sBankSwift
                sBankSwift = Replace(sBankSwift, " ", "")
            End If

            ' An account passes only when CheckIBAN returns it unchanged. The partner account is
            ' checked this way only outside foreign mode, matching CdtrAcct, which writes foreign
            ' accounts as Othr/Id instead of IBAN.
            If CheckIBAN(sOwnerAcc) <> sOwnerAcc Then
                errDescr = SStr(safStrings.str_Error) & sOwnerBraCode & " - " & SStr(safStrings.str_ErrWrongOwnerIBAN, sOwnerAcc)
                AddError(errDescr)
                GoTo NextRec
            End If
            If CheckBIC(sOwnerBIC) = False Then
                errDescr = SStr(safStrings.str_Error) & sOwnerBICCode & " - " & SStr(safStrings.msg_NotBIC, sOwnerBIC)
                AddError(errDescr)
                GoTo NextRec
            End If
            If mMode <> "F" Then
                If CheckIBAN(sPartnerAcc) <> sPartnerAcc Then
                    errDescr = SStr(safStrings.str_Error) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.str_ErrWrongIBAN, sPartnerAcc)
                    AddError(errDescr)
                    GoTo NextRec
                End If
            End If
            ' A partner BIC may be empty for EE accounts, but when one is given it must pass
            ' CheckBIC.
            If sBankSwift <> "" Then
                If CheckBIC(sBankSwift) = False Then
                    errDescr = SStr(safStrings.str_Error) & sBIC & " - " & SStr(safStrings.msg_NotBIC, sBankSwift)
                    AddError(errDescr)
                    GoTo NextRec
                End If
            End If


            ' bEE is True in foreign mode or for any account not starting with EE. It is passed as
            ' the last AddDOMElement argument for the free-text fields: names, payment IDs, bank
            ' BIC, addresses and remittance text.
            If Left(sPartnerAcc, 2) <> "EE" Or mMode = "F" Then
                bEE = True
            Else
                bEE = False
            End If
            ' Rejects amounts whose value in cents is longer than 14 characters. 99999999999.00
            ' gives 9999999999900 (13 characters) and passes; 1000000000000.00 gives
            ' 100000000000000 (15) and fails.
            If Len(CStr(CDbl(SAFServFunctions.Round(oTmpRs.Field(sAmountField), 2)) * 100)) > 14 Then

                errDescr = SStr(safStrings.str_Error) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.msg_AmountFLen)
                AddError(errDescr)
                GoTo NextRec
            End If

            ' Zero passes; only negative amounts are rejected.
            If CDbl(oTmpRs.Field(sAmountField)) < 0 Then

                errDescr = SStr(safStrings.str_Error) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.msg_AmountNeg)
                AddError(errDescr)
                GoTo NextRec
            End If


            ' These warnings are added only for documents that passed every check, and they never
            ' skip the document.
            If sOwnerIBANCharge <> "" Then
                errDescr = SStr(safStrings.str_Warning) & sOwnerBraCode & " - " & SStr(safStrings.str_OwnerBankAccountNoSpaces, sOwnerIBANCharge)
                AddError(errDescr)
            End If
            If sPartnerIBANCharge <> "" Then
                errDescr = SStr(safStrings.str_Warning) & sPartner & " - " & SStr(safStrings.str_BankAccountNoSpaces, sPartnerIBANCharge)
                AddError(errDescr)
            End If
            If sOwnerBICCharge <> "" Then
                errDescr = SStr(safStrings.str_Warning) & sOwnerBICCode & " - " & SStr(safStrings.str_BicNoSpaces, sOwnerBICCharge)
                AddError(errDescr)
                sOwnerBIC = Replace(sOwnerBIC, " ", "")
            End If
            If sPartnerBICCharge <> "" Then
                errDescr = SStr(safStrings.str_Warning) & sBIC & " - " & SStr(safStrings.str_BicNoSpaces, sPartnerBICCharge)
                AddError(errDescr)
                sBankSwift = Replace(sBankSwift, " ", "")
            End If

            ' PaymentCost maps BEN to CRED, SHR to SHAR and OUR to DEBT; anything else, empty
            ' included, gives SLEV. The result is written only in foreign mode.
            sCharge = Trim(CStr(oTmpRs.Field("PaymentCost")))
            If sCharge = "BEN" Then
                sCharge = "CRED"
            ElseIf sCharge = "SHR" Then
                sCharge = "SHAR"
            ElseIf sCharge = "OUR" Then
                sCharge = "DEBT"
            Else
                sCharge = "SLEV"
            End If

            ' PaymentBalanceCode must convert to an integer; a non-numeric value raises an error
            ' that ends the export through ErrHandle. A non-zero value adds RgltryRptg for non-EE
            ' accounts.
            iBalance = CInt(Trim(CStr(oTmpRs.Field("PaymentBalanceCode"))))


            ' PaymentType U gives URGP and E gives SDVA. Any other value takes the
            ' SEPA/OverrideSEPAPaymentType user option, or SEPA when that option is empty.
            strTmp = Trim(CStr(oTmpRs.Field("PaymentType")))

            If strTmp = "U" Then
                strTmp = "URGP"
            ElseIf strTmp = "E" Then
                strTmp = "SDVA"
            Else
                strTmp = Convert.ToString(mSAFConnect.GetUserOption(mSAFConnect.UserID, "SEPA", "OverrideSEPAPaymentType", "SEPA", False))
                If strTmp = "" Then
                    strTmp = "SEPA"

                End If
            End If

            ' The currency is upper-cased. If it is longer than three characters, it goes through
            ' FieldToFile at width 3, with a warning naming the original code.
            sCurrency = UCase(CStr(oTmpRs.Field("GRCurrency.Code")))
            If Len(sCurrency) > 3 Then
                sCurrency = FieldToFile(sCurrency, 3, " ")

                errDescr = SStr(safStrings.str_Warning) & CStr(oTmpRs.Field("GRCurrency.Code")) & " - " & SStr(safStrings.str_CurrencyTruncated, oTmpRs.Field("GRCurrency.Code"), sCurrency)
                AddError(errDescr)
            End If

            ' Each document gets its own PmtInf holding exactly one CdtTrfTxInf, so NbOfTxs is 1
            ' and CtrlSum equals that payment's amount.
            StartDomElement(nodePmtInf, nodeCstmrCdtTrfInitn, "PmtInf", 0, "")
            Randomize()

            AddDOMElement(nodePmtInf, "PmtInfId", Vb6Format(Now, "ddmmyyyyhhnnss") & "-" & Int((Rnd() * 100000)) & "-" & I, 0, False, False)
            AddDOMElement(nodePmtInf, "PmtMtd", "TRF", 0, False, False)
            AddDOMElement(nodePmtInf, "BtchBookg", "false", 0, False, False)
            AddDOMElement(nodePmtInf, "NbOfTxs", "1", 0, False, False)
            ' Formatting with "0.00" and then turning commas into dots gives 1234.50 for 1234.5
            ' even under a comma-decimal locale.
            AddDOMElement(nodePmtInf, "CtrlSum", Replace(Vb6Format(oTmpRs.Field(sAmountField), "0.00"), ",", "."), 0, False, False)
            StartDomElement(nodePmtTpInf, nodePmtInf, "PmtTpInf", 0, "")
            StartDomElement(nodeSvcLvl, nodePmtTpInf, "SvcLvl", 0, "")
            AddDOMElement(nodeSvcLvl, "Cd", strTmp, 0, False, False)
            EndDOMElement(nodeSvcLvl, 0)
            EndDOMElement(nodePmtTpInf, 0)
            AddDOMElement(nodePmtInf, "ReqdExctnDt", Vb6Format(oTmpRs.Field("DocDate"), "YYYY-MM-DD"), 0, False, False)

            ' http://www.iso20022.org/documents/together_paper/ISO20022BBSC_BusinessCase_Version_1_11.pdf

            StartDomElement(nodeDbtr, nodePmtInf, "Dbtr", 0, "")
            ' sName is shared by all documents and is shortened in place. The truncation warning
            ' therefore appears only for the first exported document, and later ones reuse the
            ' 70-character name. An empty owner name leaves Dbtr without Nm.
            If sName <> "" Then
                If Len(sName) > 70 Then
                    errDescr = SStr(safStrings.str_Warning) & CStr(oOwnerRs.Field("code")) & " - " & SStr(safStrings.str_OwnerNameTruncated)
                    AddError(errDescr)
                    sName = FieldToFile(sName, 70, " ")

                End If

                AddDOMElement(nodeDbtr, "Nm", sName, 0, False, bEE)
            End If
            EndDOMElement(nodeDbtr, 0)
            StartDomElement(nodeDbtrAcct, nodePmtInf, "DbtrAcct", 0, "")
            StartDomElement(nodeId, nodeDbtrAcct, "Id", 0, "")
            AddDOMElement(nodeId, "IBAN", sOwnerAcc, 0, False, False)
            EndDOMElement(nodeId, 0)
            AddDOMElement(nodeDbtrAcct, "Ccy", sCurrency, 0, False, False)
            EndDOMElement(nodeDbtrAcct, 0)
            StartDomElement(nodeDbtrAgt, nodePmtInf, "DbtrAgt", 0, "")
            StartDomElement(nodeFinInstnId, nodeDbtrAgt, "FinInstnId", 0, "")
            AddDOMElement(nodeFinInstnId, "BIC", sOwnerBIC, 0, False, False)
            EndDOMElement(nodeFinInstnId, 0)
            EndDOMElement(nodeDbtrAgt, 0)

            ' Only foreign payments carry the mapped charge bearer; all others get SLEV.
            If mMode = "F" Then

                AddDOMElement(nodePmtInf, "ChrgBr", sCharge, 0, False, False)
            Else
                AddDOMElement(nodePmtInf, "ChrgBr", "SLEV", 0, False, False)

            End If

            StartDomElement(nodeCdtTrfTxInf, nodePmtInf, "CdtTrfTxInf", 0, "")
            StartDomElement(nodePmtId, nodeCdtTrfTxInf, "PmtId", 0, "")
            ' The source document number serves as both InstrId and EndToEndId.
            AddDOMElement(nodePmtId, "InstrId", sDocNo, 0, False, bEE)
            AddDOMElement(nodePmtId, "EndToEndId", sDocNo, 0, False, bEE)
            EndDOMElement(nodePmtId, 0)
            StartDomElement(nodeAmt, nodeCdtTrfTxInf, "Amt", 0, "")
            StartDomElement(nodeInstdAmt, nodeAmt, "InstdAmt", 0, "")
            ' InstdAmt repeats the per-payment amount text, and the same value is added as a
            ' Decimal to sAmount, which becomes the group-header CtrlSum.
            nodeInstdAmt.InnerText = Replace(Vb6Format(oTmpRs.Field(sAmountField), "0.00"), ",", ".")
            sAmount = sAmount + CDec(oTmpRs.Field(sAmountField))
            AddDOMAttribute(nodeInstdAmt, "Ccy", sCurrency)
            StartDomElement(nodeCdtrAgt, nodeCdtTrfTxInf, "CdtrAgt", 0, "")
            StartDomElement(nodeFinInstnId1, nodeCdtrAgt, "FinInstnId", 0, "")

            If sBankSwift <> "" Then
                AddDOMElement(nodeFinInstnId1, "BIC", sBankSwift, 0, False, bEE)
            End If
            ' In foreign mode, if the partner country has a clearing system code, ClrSysMmbId is
            ' added with that code and a fixed MmbId literal.
            If mMode = "F" And ClearingSysCode(sCountry) <> "" Then
                StartDomElement(nodeMmbId, nodeFinInstnId1, "ClrSysMmbId", 0, "")
                StartDomElement(nodeClrSysMmb, nodeMmbId, "ClrSysId", 0, "")
                AddDOMElement(nodeClrSysMmb, "Cd", ClearingSysCode(sCountry), 0, False, False)

                EndDOMElement(nodeClrSysMmb, 0)
                AddDOMElement(nodeMmbId, "MmbId", "123456789", 0, False, False)
                EndDOMElement(nodeMmbId, 0)

            End If
            ' The bank name passes through FieldToFile at width 70, with a warning when it is
            ' longer.
            If sBICName <> "" Then
                If Len(sBICName) > 70 Then
                    errDescr = SStr(safStrings.str_Warning) & sBIC & " - " & SStr(safStrings.str_PartnerBankNameTruncated)
                    AddError(errDescr)

                End If
                AddDOMElement(nodeFinInstnId1, "Nm", FieldToFile(sBICName, 70, " "), 0, False, bEE)
            End If
            ' The bank's PstlAdr appears when there is a city or a BIC. Ctry comes from characters
            ' 5 and 6 of the BIC, and only when the BIC has at least six characters; XXXXDEYY, for
            ' example, gives DE.
            If (Len(sBICCity) > 0 Or Len(sBankSwift) > 0) Then

                StartDomElement(nodePstlAdr, nodeFinInstnId1, "PstlAdr", 0, "")
                If Len(sBankSwift) >= 6 Then
                    AddDOMElement(nodePstlAdr, "Ctry", Mid(sBankSwift, 5, 2), 0, False, False)
                End If
                If Len(sBICCity) > 0 Then
                    If Len(sBICCity) > 70 Then
                        errDescr = SStr(safStrings.str_Warning) & sBIC & " - " & SStr(safStrings.str_PartnerBankAddrTruncated)
                        AddError(errDescr)

                    End If
                    AddDOMElement(nodePstlAdr, "AdrLine", FieldToFile(sBICCity, 70, ""), 0, False, bEE)
                End If
                EndDOMElement(nodePstlAdr, 0)
            End If
            EndDOMElement(nodeFinInstnId1, 0)
            EndDOMElement(nodeCdtrAgt, 0)
            StartDomElement(nodeCdtr, nodeCdtTrfTxInf, "Cdtr", 0, "")

            ' The creditor name passes through FieldToFile at width 70, with a warning when it is
            ' longer.
            If Len(sPartner) > 70 Then
                errDescr = SStr(safStrings.str_Warning) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.str_PartnerNameTruncated)
                AddError(errDescr)

            End If
            AddDOMElement(nodeCdtr, "Nm", FieldToFile(sPartner, 70, ""), 0, False, bEE)

            ' The creditor PstlAdr appears when the country or either address is present. The
            ' country is upper-cased and cut to two characters with a warning. PartnerAddr on the
            ' document wins over the partner's LocationAddr, each limited to 70 characters.
            If sCountry <> "" OrElse CStr(oTmpRs.Field("Partner.LocationAddr")) <> "" OrElse CStr(oTmpRs.Field("PartnerAddr")) <> "" Then

                StartDomElement(nodePstlAdr, nodeCdtr, "PstlAdr", 0, "")
                If sCountry <> "" Then
                    sCountry = UCase(sCountry)
                    If Len(sCountry) > 2 Then
                        sCountry = FieldToFile(sCountry, 2, " ")

                        errDescr = SStr(safStrings.str_Warning) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.str_CountryTruncated, oTmpRs.Field("Country"), sCountry)
                        AddError(errDescr)

                    End If
                    AddDOMElement(nodePstlAdr, "Ctry", sCountry, 0, False, False)
                End If
                If CStr(oTmpRs.Field("PartnerAddr")) <> "" Then
                    If Len(oTmpRs.Field("PartnerAddr")) > 70 Then
                        errDescr = SStr(safStrings.str_Warning) & sPartnerCode & " - " & SStr(safStrings.str_PartnerAddrTruncated)
                        AddError(errDescr)

                    End If

                    AddDOMElement(nodePstlAdr, "AdrLine", FieldToFile(oTmpRs.Field("PartnerAddr"), 70, ""), 0, False, bEE)

                ElseIf CStr(oTmpRs.Field("Partner.LocationAddr")) <> "" Then
                    If Len(oTmpRs.Field("Partner.LocationAddr")) > 70 Then
                        errDescr = SStr(safStrings.str_Warning) & sPartnerCode & " - " & SStr(safStrings.str_PartnerAddrTruncated)
                        AddError(errDescr)

                    End If

                    AddDOMElement(nodePstlAdr, "AdrLine", FieldToFile(oTmpRs.Field("Partner.LocationAddr"), 70, ""), 0, False, bEE)

                End If
                EndDOMElement(nodePstlAdr, 0)

            End If
            EndDOMElement(nodeCdtr, 0)

            StartDomElement(nodeCdtrAcct, nodeCdtTrfTxInf, "CdtrAcct", 0, "")
            StartDomElement(nodeId, nodeCdtrAcct, "Id", 0, "")
            ' Foreign accounts go under Othr/Id exactly as stored; all others go under IBAN.
            If mMode = "F" Then
                StartDomElement(nodeOthr, nodeId, "Othr", 0, "")
                AddDOMElement(nodeOthr, "Id", sPartnerAcc, 0, False, False)
                EndDOMElement(nodeOthr, 0)
            Else
                AddDOMElement(nodeId, "IBAN", sPartnerAcc, 0, False, False)
            End If
            EndDOMElement(nodeId, 0)
            EndDOMElement(nodeCdtrAcct, 0)

            ' Regulatory reporting is added only for non-EE accounts with a non-zero balance code,
            ' and its Ctry only when a country is known.
            If Left(sPartnerAcc, 2) <> "EE" And iBalance <> 0 Then
                StartDomElement(nodeRgltryRptg, nodeCdtTrfTxInf, "RgltryRptg", 0, "")
                StartDomElement(nodeDtls, nodeRgltryRptg, "Dtls", 0, "")

                If sCountry <> "" Then
                    sCountry = UCase(sCountry)
                    If Len(sCountry) > 2 Then
                        sCountry = FieldToFile(sCountry, 2, " ")

                    End If
                    AddDOMElement(nodeDtls, "Ctry", sCountry, 0, False, False)
                End If
                AddDOMElement(nodeDtls, "Cd", CStr(iBalance), 0, False, False)
                EndDOMElement(nodeDtls, 0)
                EndDOMElement(nodeRgltryRptg, 0)

            End If
            StartDomElement(nodeRmtInf, nodeCdtTrfTxInf, "RmtInf", 0, "")
            sExplanation = ""

            ' In foreign mode, ReferenceNo and Explanation are joined by a space, or whichever one
            ' exists is used, as a single Ustrd of at most 140 characters.
            If mMode = "F" Then
                If Trim(CStr(oTmpRs.Field("ReferenceNo"))) <> "" And Trim(CStr(oTmpRs.Field("Explanation"))) <> "" Then
                    sExplanation = Trim(CStr(oTmpRs.Field("ReferenceNo")))
                    sExplanation = sExplanation & " " & Trim(CStr(oTmpRs.Field("Explanation")))
                Else
                    If Trim(CStr(oTmpRs.Field("ReferenceNo"))) <> "" Then
                        sExplanation = Trim(CStr(oTmpRs.Field("ReferenceNo")))
                    ElseIf Trim(CStr(oTmpRs.Field("Explanation"))) <> "" Then
                        sExplanation = Trim(CStr(oTmpRs.Field("Explanation")))
                    End If

                End If

                If Len(sExplanation) > 140 Then
                    errDescr = SStr(safStrings.str_Warning) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.str_ExplanationTruncated)
                    AddError(errDescr)

                End If

                AddDOMElement(nodeRmtInf, "Ustrd", FieldToFile(sExplanation, 140, ""), 0, False, bEE)
            Else
                ' EE accounts can carry both forms: Explanation as Ustrd, and ReferenceNo as a
                ' structured SCOR creditor reference of at most 35 characters.
                If Mid(sPartnerAcc, 1, 2) = "EE" Then
                    If Trim(CStr(oTmpRs.Field("Explanation"))) <> "" Then
                        sExplanation = Trim(CStr(oTmpRs.Field("Explanation")))
                        If Len(sExplanation) > 140 Then
                            errDescr = SStr(safStrings.str_Warning) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.str_ExplanationTruncated)
                            AddError(errDescr)
                        End If

                        AddDOMElement(nodeRmtInf, "Ustrd", FieldToFile(sExplanation, 140, ""), 0, False, bEE)

                    End If
                    If Trim(CStr(oTmpRs.Field("ReferenceNo"))) <> "" Then

                        StartDomElement(nodeStrd, nodeRmtInf, "Strd", 0, "")
                        StartDomElement(nodeCdtrRefInf, nodeStrd, "CdtrRefInf", 0, "")
                        StartDomElement(nodeTp, nodeCdtrRefInf, "Tp", 0, "")
                        StartDomElement(nodeCdOrPrtry, nodeTp, "CdOrPrtry", 0, "")
                        AddDOMElement(nodeCdOrPrtry, "Cd", "SCOR", 0, False, False)
                        EndDOMElement(nodeCdOrPrtry, 0)
                        EndDOMElement(nodeTp, 0)
                        AddDOMElement(nodeCdtrRefInf, "Ref", FieldToFile(oTmpRs.Field("Referenceno"), 35, ""), 0, False, False)

                        EndDOMElement(nodeCdtrRefInf, 0)

                        EndDOMElement(nodeStrd, 0)
                    End If
                Else
                    ' Other non-foreign accounts get one form: both fields give a joined Ustrd, a
                    ' reference alone gives the SCOR structure, and an explanation alone gives
                    ' Ustrd.
                    If Trim(CStr(oTmpRs.Field("Explanation"))) <> "" And Trim(CStr(oTmpRs.Field("ReferenceNo"))) <> "" Then
                        sExplanation = Trim(CStr(oTmpRs.Field("ReferenceNo")))
                        sExplanation = sExplanation & " " & Trim(CStr(oTmpRs.Field("Explanation")))
                        If Len(sExplanation) > 140 Then

                            errDescr = SStr(safStrings.str_Warning) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.str_ExplanationTruncated)
                            AddError(errDescr)
                        End If
                        AddDOMElement(nodeRmtInf, "Ustrd", FieldToFile(sExplanation, 140, ""), 0, False, bEE)
                    Else
                        If Trim(CStr(oTmpRs.Field("ReferenceNo"))) <> "" Then

                            StartDomElement(nodeStrd, nodeRmtInf, "Strd", 0, "")
                            StartDomElement(nodeCdtrRefInf, nodeStrd, "CdtrRefInf", 0, "")
                            StartDomElement(nodeTp, nodeCdtrRefInf, "Tp", 0, "")
                            StartDomElement(nodeCdOrPrtry, nodeTp, "CdOrPrtry", 0, "")
                            AddDOMElement(nodeCdOrPrtry, "Cd", "SCOR", 0, False, False)
                            EndDOMElement(nodeCdOrPrtry, 0)
                            EndDOMElement(nodeTp, 0)
                            AddDOMElement(nodeCdtrRefInf, "Ref", FieldToFile(oTmpRs.Field("Referenceno"), 35, ""), 0, False, False)

                            EndDOMElement(nodeCdtrRefInf, 0)
                            EndDOMElement(nodeStrd, 0)
                        Else
                            sExplanation = Trim(CStr(oTmpRs.Field("Explanation")))
                            If Len(sExplanation) > 140 Then

                                errDescr = SStr(safStrings.str_Warning) & sDocNo & " " & sDocDate & " - " & SStr(safStrings.str_ExplanationTruncated)
                                AddError(errDescr)

                            End If
                            AddDOMElement(nodeRmtInf, "Ustrd", FieldToFile(sExplanation, 140, ""), 0, False, bEE)
                        End If
                    End If

                End If
            End If
            EndDOMElement(nodeRmtInf, 0)
            EndDOMElement(nodeCdtTrfTxInf, 0)
            EndDOMElement(nodePmtInf, 0)

            ' Each exported, uncertified document is set to state P, its bbooking rows are deleted
            ' and its bookstate is cleared. These updates run per document, before the file is
            ' saved, and a later cancel or error does not undo them here.
            If Not bKeepState Then
                If CInt(oTmpRs.Field("IsCertified")) = 0 Then
                    oTmpRs.SAFConnect.ExecuteSQL("update gdocument set docstate='P' where id=" & CLng(oTmpRs.Field("ID")), SQLExecuteEnum.ebExecuteSQL)
                    oTmpRs.SAFConnect.ExecuteSQL("delete from bbooking where iddoc=" & CLng(oTmpRs.Field("ID")), SQLExecuteEnum.ebExecuteSQL)
                    oTmpRs.SAFConnect.ExecuteSQL("update gdocument set bookstate='' where id=" & CLng(oTmpRs.Field("ID")), SQLExecuteEnum.ebExecuteSQL)
                End If
            End If

            I = I + 1
NextRec:
            ' If Notify returns False, the export stops without saving the file or advancing the
            ' message ID. Errors collected so far are still logged at FinishExport.
            If Not mCallback.Notify(123, SAFTypeLibNET.enuSAFNotifies.ebStep, SStr(safStrings.str_Exporting) & " (" & I - 1 & "/" & oSAFObject.Count & ")", Nothing) Then
                sLogFile = ""

                GoTo FinishExport
            End If
            oTmpRs.NextRec()
        Loop
        oTmpRs = Nothing

        ' The group header is filled only now because NbOfTxs and CtrlSum need the final count and
        ' total. GrpHdr was created first, so it still comes before every PmtInf.
        sInitiatorId = CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Export", "NordeaSEPAID", "", False))

        ' MsgId is a counter kept in the SEPA/ExportMsgId option. It is raised by one per export
        ' and written back even when no payment was exported.
        iExpNo = CInt(mSAFConnect.GetUserOption(0, "SEPA", "ExportMsgId", 0, False))
        iExpNo = iExpNo + 1

        AddDOMElement(nodeGrpHdr, "MsgId", CStr(iExpNo), 0, False, False)
        AddDOMElement(nodeGrpHdr, "CreDtTm", Vb6Format(Now, "YYYY-MM-DDTHH:NN:SS"), 0, False, False)
        AddDOMElement(nodeGrpHdr, "NbOfTxs", I - 1, 0, False, False)
        AddDOMElement(nodeGrpHdr, "CtrlSum", Replace(Vb6Format(sAmount, "0.00"), ",", "."), 0, False, False)

        StartDomElement(nodeInitgPty, nodeGrpHdr, "InitgPty", 0, "")
        AddDOMElement(nodeInitgPty, "Nm", sName, 0, False, False)
        ' Initiating-party identification is written only when the initiator ID user option is
        ' set. Its scheme code is the ExternalOrgCode option, or BANK when that is empty.
        If sInitiatorId <> "" Then
            StartDomElement(nodeId, nodeInitgPty, "Id", 0, "")
            StartDomElement(nodeOrgId, nodeId, "OrgId", 0, "")
            StartDomElement(nodeOthr, nodeOrgId, "Othr", 0, "")
            AddDOMElement(nodeOthr, "Id", sInitiatorId, 0, False, False)
            StartDomElement(nodeSchmeNm, nodeOthr, "SchmeNm", 0, "")


            sOrgnCode = CStr(mSAFConnect.GetUserOption(0, "Export", "ExternalOrgCode", "", False))

            If sOrgnCode <> "" Then
                AddDOMElement(nodeSchmeNm, "Cd", sOrgnCode, 0, False, False)
            Else
                AddDOMElement(nodeSchmeNm, "Cd", "BANK", 0, False, False)
            End If


            EndDOMElement(nodeSchmeNm, 0)
            EndDOMElement(nodeOthr, 0)
            EndDOMElement(nodeOrgId, 0)
            EndDOMElement(nodeId, 0)
        End If
        EndDOMElement(nodeInitgPty, 0)
        EndDOMElement(nodeGrpHdr, 0)
        EndDOMElement(nodeCstmrCdtTrfInitn, 0)
        mSAFConnect.SetUserOption(0, "SEPA", "ExportMsgId", iExpNo, False)
        ' The XML is saved only when at least one payment passed; otherwise no XML file is
        ' written, though an error file may be.
        If I - 1 > 0 Then
            domOB.Save(FileName)
        End If
Done:
        ' And binds tighter than Or. The result message shows when no errors were collected, or
        ' when the stored-procedure path returned no log text. With nothing exported, it reports
        ' that no documents exist.
        If dicErr.Count = 0 Or sDocs <> "" And sLogFile = "" Then
            If I - 1 > 0 Then

                mCallback.MsgBox(1, SStr(safStrings.str_ExportOK) & vbCrLf & SStr(safStrings.str_Exported, CStr(I - 1)), SAFMsgBoxStyle.ebInformation, "", "", 0)
            Else
                mCallback.MsgBox(1, SStr(safStrings.msg_DontExist) & vbCrLf, SAFMsgBoxStyle.ebExclamation, "", "", 0)
            End If
        End If

FinishExport:
        On Error Resume Next
        ' Collected errors replace any log text. Empty trailing slots of tErrors join as bare line
        ' breaks; the loop strips them all and exactly one is put back.
        If dicErr.Count > 0 Then
            sLogFile = Join(tErrors, vbCrLf)
            Do While Right(sLogFile, 2) = vbCrLf
                sLogFile = Left(sLogFile, Len(sLogFile) - 2)
            Loop
            sLogFile = sLogFile & If(sLogFile = "", "", vbCrLf)
        End If
        dicErr = Nothing
        ' The log text from either path is appended to FileName plus .err under a timestamped
        ' header with the exported count. The writer appends, so successive runs build up in one
        ' file.
        If Trim(sLogFile) <> "" Then
            sStreamWriter = New StreamWriter(FileName & ".err", True)
            sStreamWriter.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & SStr(safStrings.str_Exported, CStr(I - 1)) & vbCrLf & sLogFile)
            sStreamWriter.Close()

            ' The dialog shows the exported count and the error file path above the same log text.
            sLogFile = SStr(safStrings.str_Exported, CStr(I - 1)) & vbCrLf & SStr(safStrings.str_ErrorsWritten, FileName & ".err") & vbCrLf & vbCrLf & sLogFile

            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.ebStart, " ", Nothing)
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.ebEnd, "", Nothing)

                frmImpMessages = New SAFCompNET.frmImpMessagesBase
                frmImpMessages.Messages = sLogFile
                frmImpMessages.ShowDialog()
                frmImpMessages.Dispose()
                frmImpMessages = Nothing
            End If
        End If

        sErrText = ""

' Normal flow also falls through to this label. sErrText is already empty by then, so Close
' does nothing visible.
ErrHandle:
        ' Reached both by raised errors and by falling through from the normal path; in the normal
        ' case Err.Description is empty.
        errDescr = Err.Description
        GoTo Close
        Resume

Close:
        On Error Resume Next
        oSAFObject = Nothing
        ' Clearing Refresh replaces whatever value the export set. The raised error is appended to
        ' the same .err file that holds per-document messages.
        If sErrText <> "" Then
            ParamsValue(mProperties, "Refresh") = ""
            sStreamWriter = New StreamWriter(FileName & ".err", True)
            sStreamWriter.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & sErrText & vbCrLf & errDescr)
            sStreamWriter.Close()

            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.ebStart, " ", Nothing)
                mCallback.MsgBox(124, sErrText & vbCrLf & errDescr, SAFMsgBoxStyle.ebExclamation, "", "", 0)
            End If

        End If
        Err.Clear()

    End Function

    ''' <summary>
    ''' Always reports success; no options are gathered.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions
        ISAFImportExportNET_SetOptions = True
    End Function

    ''' <summary>
    ''' ExportData passes the partner country here. A two-letter code maps to a five-letter clearing
    ''' system code for ClrSysId/Cd. Unlisted countries give an empty string, which leaves
    ''' ClrSysMmbId out.
    ''' </summary>
    Private Function ClearingSysCode(Swift As String) As String
        Select Case Swift
            Case "AT"
                ClearingSysCode = "ATBLZ"
            Case "AU"
                ClearingSysCode = "AUBSB"
            Case "CA"
                ClearingSysCode = "CACPA"
            Case "CH"
                ClearingSysCode = "CHBCC"
            Case "CN"
                ClearingSysCode = "CNAPS"
            Case "DE"
                ClearingSysCode = "DEBLZ"
            Case "ES"
                ClearingSysCode = "ESNCC"
            Case "GB"
                ClearingSysCode = "GBDSC"
            Case "GR"
                ClearingSysCode = "GRBIC"
            Case "HK"
                ClearingSysCode = "HKNCC"
            Case "IE"
                ClearingSysCode = "IENCC"
            Case "IN"
                ClearingSysCode = "INFSC"
            Case "IT"
                ClearingSysCode = "ITNCC"
            Case "JP"
                ClearingSysCode = "JPZGN"
            Case "NZ"
                ClearingSysCode = "NZNCC"
            Case "PL"
                ClearingSysCode = "PLKNR"
            Case "PT"
                ClearingSysCode = "PTNCC"
            Case "RU"
                ClearingSysCode = "RUCBC"
            Case "SE"
                ClearingSysCode = "SESBA"
            Case "SG"
                ClearingSysCode = "SGIBG"
            Case "TH"
                ClearingSysCode = "THCBC"
            Case "TW"
                ClearingSysCode = "TWNCC"
            Case "US"
                ClearingSysCode = "USABA"
            Case "ZA"
                ClearingSysCode = "ZANCC"
            Case Else
                ClearingSysCode = ""
        End Select
    End Function

    ''' <summary>
    ''' Import is not supported; nothing is read and Nothing is returned.
    ''' </summary>
    Public Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    ''' <summary>
    ''' An empty mask offers no files for import.
    ''' </summary>
    Public ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    ''' <summary>
    ''' The interface's Mode goes through this auto-property's own backing field, apart from mMode;
    ''' only the public Mode setter writes mMode.
    ''' </summary>
    Private Property Mode1 As String Implements SAFPluginNET.ISAFImportExportNET.Mode
End Class
