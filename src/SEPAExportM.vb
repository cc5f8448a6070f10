' Builds a SEPA credit transfer file (pain.001.001.03 XML) from either a payroll report or a set
' of invoices, and is loaded by the host as an ISAFImportExportNET plugin. ExportData does all the
' work in one pass. It picks a grouped SQL query of payees, asks the user through the callback for
' the paying account, date, explanation and document number, and checks the debtor IBAN and BIC.
' It then writes one CdtTrfTxInf per valid row and fills in the totals and group header at the
' end. Finally it saves the file, marks exported payroll rows as sent, and reports warnings and
' errors in a .err file and a dialog. The host must set the callback before exporting. ImportData,
' ImportFileMask and SetOptions return fixed values.
Option Compare Text
Option Explicit On

Imports System.IO
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports System.Xml
Imports Mellaria.SAF.SAFPluginNET

''' <summary>
''' Keeps the callback, the parameter set and the connection between the host's calls. The error
''' list and the XML document used during an export are kept outside this class, in dicErr,
''' dicCount, tErrors and domOB.
''' </summary>
Public Class SEPAExportM
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Supplied by the host through the Callback property. ExportData calls it for the overwrite
    ''' prompt, the parameter input box, some message boxes and progress notifications without first
    ''' checking for Nothing, so it has to be assigned before an export starts.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Created in the constructor, so it exists before the host reads Properties. ExportData writes
    ''' its "Refresh" key: RefreshAll by default, RefreshCurrent for a single selected record, and
    ''' an empty value after a failed export.
    ''' </summary>
    Private mProperties As SAFParamsTypeLib.ISAFParams
    ''' <summary>
    ''' Replaced at the start of every export with the connection of the exported object. Every
    ''' query, option read and update in ExportData goes through it.
    ''' </summary>
    Private mSAFConnect As ISAFConnect

    ''' <summary>
    ''' Write-only, because the plugin only ever calls back into the host and never hands the
    ''' callback out again.
    ''' </summary>
    Private WriteOnly Property ISAFImportExportNET_Callback() As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal value As SAFTypeLibNET.ISAFCallback)
            mCallback = value
        End Set
    End Property

    ''' <summary>
    ''' Lets the host read the parameters. It can also swap them for its own set, which then
    ''' receives the Refresh value written during export.
    ''' </summary>
    Private Property ISAFImportExportNET_Properties() As SAFParamsTypeLib.ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
        Get
            Return mProperties
        End Get
        Set(ByVal value As SAFParamsTypeLib.ISAFParams)
            mProperties = value
        End Set
    End Property

    Public WriteOnly Property Mode() As String
        Set(ByVal value As String)

        End Set
    End Property

    '****************************************************************
    '* Name: Class_Initialize
    '****************** Code Start **********************************
    Private Sub Class_Initialize()
        ' Runs from New, so a freshly built plugin already has a parameter object to report.
        mProperties = VB6Helper.VB6Helper.CreateParams

        ' The default FileMask is the localised "all files" wildcard text.
        SAFServFunctions.ParamsValue(mProperties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.msg_WildCardAll, "", "")

    End Sub
    '******************* Code End ***********************************
    Public Sub New()
        MyBase.New()
        ' Class_Initialize is called by hand because .NET does not run VB6-style initialisers on
        ' its own.
        Class_Initialize()
    End Sub

    '****************************************************************
    '* Name: Class_Terminate
    '****************** Code Start **********************************
    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub
    '******************* Code End ***********************************

    '****************************************************************
    '* Name: ISAFImportExport_ExportData
    '* Desctription:  Eksportimise protseduur
    '* Parameters: SAFObject - Object, mille elemente eksportida
    '*             Selection - valitud kirjete võtmeväljade väärtused või filter
    '*             FileName - String, mis sisaldab koha ja faili nime, kuhu salvestada
    '******************* Code Start ***********************************
    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData
        ' Runs the whole export: source query, user parameters, debtor checks, XML building, save,
        ' payroll bookkeeping and reporting. There are three exits. Export_Exit handles normal
        ' completion, cancellation and validation stops, and it flushes the collected warnings.
        ' Err_Handler catches runtime errors raised before line-by-line error skipping is turned
        ' on. Err_Exit writes the error file only while strErr is still set. No path assigns a
        ' return value, so the caller always gets Nothing.
        Dim strErr As String
        ' Holds the joined warning and error text that is shown to the user and written to the
        ' .err file at Export_Exit.
        Dim strErrAll As String = ""
        ' True only for WPReport objects. It decides which source query is used, which amount
        ' field is read, and whether document rows are gathered and marked as sent.
        Dim blnIsPayroll As Boolean
        Dim Result As SAFMsgBoxResult
        Dim strMsg As String
        Dim objInitData As SAFTypeLibNET.ISAFObject
        Dim i As Integer
        Dim objParams As SAFParamsTypeLib.ISAFParams
        Dim lngMsgId As Integer
        Dim domNode As System.Xml.XmlNode
        Dim objBookSet As SAFTypeLibNET.ISAFObject
        Dim domData As System.Xml.XmlElement
        Dim domCstmrCdtTrfInitn As System.Xml.XmlElement
        Dim streamOB As StreamWriter
        Dim tBAcc() As String
        Dim strBankAC As String
        Dim strMode As String
        Dim lngBAOwner As Integer
        Dim strBAOwner As String
        Dim domGrpHdr As System.Xml.XmlElement
        Dim domDbtrAcct As System.Xml.XmlElement
        Dim domDbtr As System.Xml.XmlElement
        Dim domDbtrAgt As System.Xml.XmlElement
        Dim domPmtTpInf As System.Xml.XmlElement
        Dim domSvcLvl As System.Xml.XmlElement
        Dim domLclInstrm As System.Xml.XmlElement
        Dim domCtgyPurp As System.Xml.XmlElement
        Dim domPmtInf As System.Xml.XmlElement
        Dim domNbOfTxs As System.Xml.XmlElement
        Dim domCtrlSum As System.Xml.XmlElement
        Dim domCdtTrfTxInf As System.Xml.XmlElement
        Dim domPmtId As System.Xml.XmlElement
        Dim domAmt As System.Xml.XmlElement
        Dim domCdtrAgt As System.Xml.XmlElement
        Dim domFinInstnId As System.Xml.XmlElement
        Dim domCdtr As System.Xml.XmlElement
        Dim domCdtrAcct As System.Xml.XmlElement
        Dim domId As System.Xml.XmlElement
        Dim domInstdAmt As System.Xml.XmlElement
        Dim domRmtInf As System.Xml.XmlElement
        Dim domInitgPty As System.Xml.XmlElement
        Dim strAccOwner As String
        Dim strAccOwnerOrig As String
        Dim strBankOwner As String
        Dim strBICOrig As String
        Dim strAmountField As String
        Dim blnExec As Boolean
        Dim tPAcc As String
        Dim tPBank As String
        Dim strPartnerBankAcc As String
        Dim strPartnerBank As String
        Dim strPartnerBankAddress As String
        Dim strPartnerCode As String
        Dim strPartnerName As String
        Dim domOrgId As Xml.XmlElement
        Dim domOthr As Xml.XmlElement
        Dim domSchmeNm As Xml.XmlElement
        Dim blnForeignFormat As Boolean
        Dim blnOptionForeignFileFormat As Boolean
        Dim strRemark As String
        Dim docdate As String
        Dim strPartnerCountry As String
        Dim strPartnerAddress As String
        Dim domPstlAdr2 As Xml.XmlElement
        Dim strExtOrgCode As String
        ' Running sum of the rounded amounts written to InstdAmt. It becomes CtrlSum in both
        ' PmtInf and GrpHdr.
        Dim dTot As Decimal
        Dim strCurrencyCode As String
        Dim strCorrespAccount As String

        strCorrespAccount = ""
        strPartnerBankAddress = ""
        domDbtr = Nothing
        domGrpHdr = Nothing
        domCstmrCdtTrfInitn = Nothing
        domInitgPty = Nothing
        domSchmeNm = Nothing
        domOthr = Nothing
        domOrgId = Nothing
        domPmtInf = Nothing
        domDbtrAcct = Nothing
        domDbtrAgt = Nothing
        domPmtTpInf = Nothing
        domSvcLvl = Nothing
        domLclInstrm = Nothing
        domCtgyPurp = Nothing
        domCdtTrfTxInf = Nothing
        domPmtId = Nothing
        domAmt = Nothing
        domCdtrAgt = Nothing
        domFinInstnId = Nothing
        domCdtr = Nothing
        domCdtrAcct = Nothing
        domId = Nothing
        domRmtInf = Nothing
        domInstdAmt = Nothing
        strAccOwnerOrig = ""
        strBICOrig = ""
        strCurrencyCode = ""
        strBankAC = ""
        domNbOfTxs = Nothing
        domCtrlSum = Nothing
        ' Starts as an empty array, so the account list passed to the input box is valid even when
        ' the company has no bank accounts.
        tBAcc = New String() {}

        Dim strIDs As String
        Dim strFilter As String
        Dim intTxNo As Integer
        Dim p() As String
        Dim strSourceDocNo As String
        Dim InstrID As Integer
        Dim strBIC As String
        Dim strBnkAccOwner As String
        Dim sqlstring As String
        Dim objCurrency As SAFTypeLibNET.ISAFObject
        Dim strCurrencyCodeOrig As String
        Dim blnForeignWP As Boolean
        Dim objTmp As SAFTypeLibNET.ISAFObject
        Dim DocIDs As String
        Dim objCompany As SAFTypeLibNET.ISAFObject
        Dim strOrgId As String
        Dim objBAccSet As SAFTypeLibNET.ISAFObject

        dTot = 0
        strOrgId = ""
        DocIDs = ""
        domPstlAdr2 = Nothing
        strPartnerBank = ""

        ' Stays in force only until the user confirms the input box. After that the method
        ' switches to On Error Resume Next.
        On Error GoTo Err_Handler

        ' strErr keeps this generic message until the normal-completion line just before
        ' Err_Handler clears it. Any runtime error that reaches Err_Handler therefore still has it
        ' set, and Err_Exit writes the .err entry and shows the message.
        strErr = SStr(UIStrings.safStrings.str_ErrInsertRecord)
        ' With no object there is nothing to export. The callback is not touched and no file is
        ' created.
        If SAFObject Is Nothing Then
            Return Nothing
        End If
        mSAFConnect = SAFObject.SAFConnect
        ' A payroll report gets a currency from its CurrencyMode. An empty mode means the base
        ' currency. Any other value means the reference currency named by the
        ' grcurrency/refcurrency option.
        If SAFObject.SAFType = "WPReport" Then
            blnIsPayroll = True
            strMode = SAFObject("CurrencyMode")

            If strMode = "" Then
                strCurrencyCode = SAFServFunctions.BaseCurrencyCode(mSAFConnect)
            Else
                objCurrency = mSAFConnect.Parent.InitObject("select code from grcurrency where id=(select optvalue from safoption where category='grcurrency' and name='refcurrency')", "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFReadOnly)
                strCurrencyCode = objCurrency("code")
            End If
        End If
        ' Adds an extension only when the last path segment has no dot. For example, "C:\out\pay"
        ' becomes "C:\out\pay.xml".
        If Trim(FileName) <> "" Then
            If InStr(FileName, "\") > 0 Then
                Dim aFileName() As String = Split(FileName, "\")
                If InStr(1, aFileName(UBound(aFileName)), ".") = 0 Then FileName = FileName & ".xml"
            End If
        End If
        ' Makes sure the name ends in .xml whatever happened above. "C:\out\pay.txt" becomes
        ' "pay.txt.xml", "pay" without a folder becomes "pay.xml", and "PAY.XML" is left as it is.
        If Not FileName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
            FileName &= ".xml"
        End If

        ' The error store is rebuilt for every export. The case-insensitive set and the 51-slot
        ' tErrors array are read at Export_Exit to decide whether there is anything to report.
        dicErr = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        dicCount = 0
        ReDim tErrors(50)
        ' Answering No jumps to Export_Exit before anything is written. Nothing has been collected
        ' yet, so the export ends without a message.
        If File.Exists(FileName) Then
            Result = mCallback.MsgBox(msgDisplay:=1, prompt:=UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile, FileName), _
                                      msgButton:=SAFMsgBoxStyle.vbQuestion + SAFMsgBoxStyle.vbYesNo)
            If Result = SAFMsgBoxResult.vbNo Then GoTo Export_Exit
        End If
        If blnIsPayroll = True Then
            ' Builds one transfer per payee for the payroll report. For each row it compares the
            ' row's holdback id with the person's second and third holdback ids and takes the
            ' matching bank account, bank code and account owner. The first slot is used
            ' otherwise. An empty owner falls back to the employee's first name plus surname.
            ' Amounts in base and reference currency are summed, and the smallest report row ID is
            ' kept as rowID.
            strFilter = "select case r.idwrpayholdback" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback3 then p.bankaccno3" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback2 then p.bankaccno2" & vbNewLine & _
                    vbTab & vbTab & "else p.bankaccno end as bankaccno" & vbNewLine & _
                    vbTab & ", case r.idwrpayholdback" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback3 then isnull(b3.code,'')" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback2 then isnull(b2.code,'') " & vbNewLine & _
                    vbTab & vbTab & "else isnull(b1.code,'') end as bankcode" & vbNewLine & _
                    vbTab & ", case r.idwrpayholdback" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback3 then isnull(nullif(p.accountowner3,''),e.firstname+' '+e.surname)" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback2 then isnull(nullif(p.accountowner2,''),e.firstname+' '+e.surname) " & vbNewLine & _
                    vbTab & vbTab & "else isnull(nullif(p.accountowner,''),e.firstname+' '+e.surname) end as PartnerName" & vbNewLine & _
                    vbTab & ", r.idwrperson, p.code as PartnerCode, sum(r.amountbase) as amount, sum(r.amountref) as amountref, e.street, e.town_county, " & _
                    "e.postcode, e.region, p.countrycode, min(r.ID) as rowID" & vbNewLine & _
                "from wpreportrow r" & vbNewLine & _
                    vbTab & "inner join wrperson p on r.idwrperson=p.id" & vbNewLine & _
                    vbTab & "inner join eremployee e on p.ideremployee=e.id" & vbNewLine & _
                    vbTab & "left join grbank b1 on p.idgrbank=b1.id" & vbNewLine & _
                    vbTab & "left join grbank b2 on p.idgrbank2=b2.id" & vbNewLine & _
                    vbTab & "left join grbank b3 on p.idgrbank3=b3.id" & vbNewLine & _
                "where r.idwpreport=" & CStr(SAFObject("id"))
            ' The GROUP BY repeats the three CASE expressions word for word, so rows are merged
            ' exactly when they resolve to the same account, bank and owner name for the same
            ' person. Any change to a CASE in the select must be made here too, and in the per-row
            ' lookup query inside the loop.
            strFilter = strFilter & vbNewLine & _
                "group by case r.idwrpayholdback" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback3 then p.bankaccno3" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback2 then p.bankaccno2" & vbNewLine & _
                    vbTab & vbTab & "else p.bankaccno end" & vbNewLine & _
                    vbTab & ", case r.idwrpayholdback" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback3 then isnull(b3.code,'')" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback2 then isnull(b2.code,'') " & vbNewLine & _
                    vbTab & vbTab & "else isnull(b1.code,'') end" & vbNewLine & _
                    vbTab & ", case r.idwrpayholdback" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback3 then isnull(nullif(p.accountowner3,''),e.firstname+' '+e.surname)" & vbNewLine & _
                    vbTab & vbTab & "when p.idwrpayholdback2 then isnull(nullif(p.accountowner2,''),e.firstname+' '+e.surname) " & vbNewLine & _
                    vbTab & vbTab & "else isnull(nullif(p.accountowner,''),e.firstname+' '+e.surname) end" & vbNewLine & _
                    vbTab & ", r.idwrperson, p.code, e.street, e.town_county, " & _
                    "e.postcode, e.region, p.countrycode" & vbNewLine & _
                "order by r.idwrperson desc"
        Else
            ' Starts as a full refresh. It is narrowed to RefreshCurrent below when exactly one
            ' invoice is exported.
            SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshAll"
            If Not IsNothing(Selection) Then
                If IsArray(Selection) Then
                    ' When every record of the object is selected, its current filter is reused
                    ' instead of listing every ID.
                    If UBound(Selection) + 1 = SAFObject.Count Then
                        strFilter = SAFObject.Filter
                    Else
                        ' Copies the selected IDs into a string array for Join. For example,
                        ' Selection {12, 15} gives "ID IN (12,15)".
                        ReDim p(UBound(Selection))
                        For i = LBound(Selection) To UBound(Selection)
                            p(i) = CStr(DirectCast(Selection, Array).GetValue(i))
                        Next
                        strIDs = Join(p, ",")
                        ' After the For loop, i is one past UBound. For a zero-based array, i = 1
                        ' means exactly one ID was selected.
                        If i = 1 Then SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                        strFilter = "ID IN (" & strIDs & ")"
                    End If
                ElseIf IsNumeric(Selection) Then
                    ' A single numeric key, for example 7, becomes "ID=7" and counts as a
                    ' single-record export.
                    strFilter = "ID=" & CStr(Selection)
                    SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                Else
                    ' Any other value is used as a ready-made filter expression.
                    strFilter = Selection
                End If
            Else
                strFilter = SAFObject.Filter
            End If
            ' Reopens the selected invoices as a static recordset so their IDs can be listed for
            ' the payee query.
            objInitData = mSAFConnect.Parent.InitObject(SAFObject.SAFType, "", strFilter, "", SAFTypeLibNET.SAFRecordSetType.StaticReadOnly)
            objInitData.FirstRec()
            strSourceDocNo = objInitData("SOURCEDOCNO")
            strIDs = ""
            ' Builds a comma-prefixed list and drops the first comma with Mid. For example, ",4,9"
            ' becomes "4,9".
            Do While Not objInitData.EOF
                strIDs = strIDs & "," & CStr(objInitData("ID"))
                objInitData.NextRec()
            Loop
            strIDs = Mid(strIDs, 2)
            ' Sums invoice row amounts per worker, in base and reference currency, and reads the
            ' worker's person record for the account, bank, name and address. rowID is always 0
            ' here, so the RIKOEE22 InstrId branch writes 0 for invoices.
            strFilter = "select w.id as idwrperson,w.code as PartnerCode, sum(p.amountbase) as amount, sum(p.amountref) as amountref, " & _
                "w.bankaccno,b.code as bankcode, e.firstname+' ' + e.surname as partnername, " & _
                " e.street, e.town_county, e.postcode, e.region,w.countrycode, 0 as rowID " & _
                "from pdinvoicerow p " & _
                " inner join wrperson w on p.idworker=w.ideremployee inner join eremployee e on e.id=p.idworker " & _
                "left Join grbank b on b.id=w.idgrbank " & _
                "where p.idpdinvoice in (" & strIDs & ") " & _
                "group by w.id, w.bankaccno,b.code,w.code, e.firstname+' '+e.surname, e.street, e.town_county, e.postcode, e.region, w.countrycode"

        End If

        ' The same recordset drives the transaction loop for both modes. Its columns must match in
        ' name: bankaccno, bankcode, PartnerName, PartnerCode, idwrperson, the amount fields, the
        ' address fields, countrycode and rowID.
        objBookSet = mSAFConnect.Parent.InitObject(strFilter, "", "", "", SAFTypeLibNET.SAFRecordSetType.DynamicReadOnly)

        ' Sets the progress bar range to the row count plus one. An empty result shows a "nothing
        ' to export" message and exits before the input box appears.
        If objBookSet.Count <> 0 Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(123, SAFTypeLibNET.enuSAFNotifies.notValue, "", 1)
                mCallback.Notify(123, SAFTypeLibNET.enuSAFNotifies.notFinished, "", objBookSet.Count + 1)
            End If
        Else
            If Not mCallback Is Nothing Then
                mCallback.MsgBox(msgDisplay:=123, prompt:=SStr(UIStrings.safStrings.msg_DontExistM), msgButton:=SAFMsgBoxStyle.vbExclamation)
            End If
            GoTo Export_Exit
        End If

        blnOptionForeignFileFormat = False
        blnForeignWP = False
        Dim rsTmp As SAFTypeLibNET.ISAFObject
        ' Looks for the ForeignFileFormat column on GRBankAccount. When it is missing, the account
        ' queries below select a constant 0 under that name, so reading the field works with both
        ' table layouts.
        rsTmp = mSAFConnect.Parent.InitObject("select count(*) as C from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME='GRBankAccount' AND COLUMN_NAME='ForeignFileFormat'", "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFReadOnly)
        If Not rsTmp.EOF Then
            If CInt(rsTmp("C")) > 0 Then blnOptionForeignFileFormat = True
        End If
        rsTmp = Nothing

        'Otsime firma nime
        lngBAOwner = mSAFConnect.GetOption(0, "Owner", "GRCompany", 0)

        ' The owning company comes from the GRCompany "Owner" option. Its trimmed name is used as
        ' both the debtor name and the initiating party name.
        objCompany = mSAFConnect.Parent.InitObject("select * from grcompany where id=" & CStr(lngBAOwner), "", "", "", SAFTypeLibNET.SAFRecordSetType.StaticReadOnly)
        strBAOwner = Trim(objCompany("Name"))

        'Otsime firma pangakonto
        objBAccSet = mSAFConnect.Parent.InitObject("select a.code as bankacccode, a.bankaccno,a.name, a.id,b.code as bankcode, b.correspaccount as bic, " & _
                    If(blnOptionForeignFileFormat, "a.ForeignFileFormat", "0 as ForeignFileFormat") & _
                    " from grbankaccount a left join grbank b on b.id=a.idgrbank " & _
                                "where a.idgrcompany=" & CStr(lngBAOwner) & " order by a.bankaccno", "", "", "", SAFTypeLibNET.SAFRecordSetType.DynamicReadOnly)
        ' Fills tBAcc with the account names for the input box list. It also preselects the
        ' account whose ID equals the user's VDBankOut option and takes that account's
        ' foreign-format flag. lngMsgId only borrows the option value here and gets the message id
        ' later.
        If Not objBAccSet Is Nothing Then
            objBAccSet.FirstRec()
            lngMsgId = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDBankOut", "GRBankAccount", 0)
            ReDim tBAcc(objBAccSet.Count - 1)
            i = 0
            Do While Not objBAccSet.EOF
                tBAcc(i) = objBAccSet("name")
                If CInt(objBAccSet("ID")) = lngMsgId Then
                    strBankAC = objBAccSet("name")
                    blnForeignWP = CBool(objBAccSet("ForeignFileFormat"))
                End If
                objBAccSet.NextRec()
                i += 1
            Loop
        End If

        ' Used when no saved account matched. It takes the first company account that is shown in
        ' reports, marked default or has a payer name, with default accounts ordered first.
        If strBankAC = "" Then
            Dim rsta As SAFTypeLibNET.ISAFObject
            rsta = mSAFConnect.Parent.InitObject("select top 1 ID, Name, ReferenceNo, IsDefault, PayerName, " & _
                    If(blnOptionForeignFileFormat, "ForeignFileFormat", "0 as ForeignFileFormat") & vbNewLine & _
                    "from GRBankAccount" & vbNewLine & _
                    "where IDGRCompany=" & CStr(lngBAOwner) & " and (ShowInReport<>0 or IsDefault<>0 or PayerName<>N'')" & vbNewLine & _
                    "order by IsDefault desc", "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFReadOnly)
            If Not rsta.EOF Then
                strBankAC = rsta("Name")
                blnForeignWP = CBool(rsta("ForeignFileFormat"))
            End If
            rsta = Nothing
        End If

        ' Sets up the dialog fields. The account must come from the list. The date defaults to
        ' today in DD.MM.YYYY form. The explanation defaults to the last one saved, or
        ' "Massmakse". The document number defaults to the two-digit current month.
        objParams = mSAFConnect.Parent.newISAFParams
        strRemark = mSAFConnect.GetUserOption(mSAFConnect.UserID, "MassPayments", "Explanation", "")
        SAFServFunctions.ParamsValue(objParams, "grbankaccount") = tBAcc
        SAFServFunctions.ParamsValue(objParams, "grbankaccount", "mustexist") = True
        SAFServFunctions.ParamsValue(objParams, "grbankaccount", "selectonly") = True
        SAFServFunctions.ParamsValue(objParams, "grbankaccount", "DefaultValue") = strBankAC
        SAFServFunctions.ParamsValue(objParams, "Date") = VB6Helper.VB6Helper.Vb6Format(Today, "DD.MM.YYYY")
        SAFServFunctions.ParamsValue(objParams, "Date", "DateFormat") = True
        SAFServFunctions.ParamsValue(objParams, "Explanation") = If(strRemark = "", "Massmakse", strRemark)
        SAFServFunctions.ParamsValue(objParams, "Explanation", "mustexist") = True
        SAFServFunctions.ParamsValue(objParams, "SourceDocNo") = VB6Helper.VB6Helper.Vb6Format(Now, "MM")
        SAFServFunctions.ParamsValue(objParams, "SourceDocNo", "mustexist") = True

        ' OK continues with the entered values. Cancel takes the Else branch straight to
        ' Export_Exit, and nothing is written.
        If mCallback.InputBox(123, objParams, SAFMsgBoxStyle.vbOKCancel, "") = True Then
            strRemark = Trim(CStr(SAFServFunctions.ParamsValue(objParams, "Explanation")))
            strSourceDocNo = CStr(SAFServFunctions.ParamsValue(objParams, "SourceDocNo"))
            ' From here to the end of the method, runtime errors no longer jump to Err_Handler and
            ' execution simply continues. That is why the save below checks Err.Number itself.
            On Error Resume Next
            ' Moves the account recordset to the chosen name. The debtor IBAN, the foreign-format
            ' flag, the BIC and the bank codes are all read from that position.
            objBAccSet.Find("name='" & CStr(SAFServFunctions.ParamsValue(objParams, "grbankaccount")) & "'")
            strAccOwner = Trim(objBAccSet("bankaccno"))
            blnForeignWP = CBool(objBAccSet("ForeignFileFormat"))
            ' Kept as entered for now. It picks the invoice currency below and is then converted
            ' to ISO form for the XML and the SentTS update.
            docdate = CStr(SAFServFunctions.ParamsValue(objParams, "Date"))
            ' For invoices, the currency is taken at the entered date. When it matches the base
            ' currency option, Amount is used. Otherwise AmountRef is used. Payroll uses Amount in
            ' the base currency, or AmountRef when CurrencyMode chose the reference currency.
            If blnIsPayroll = False Then
                If IsDate(docdate) Then
                    strCurrencyCode = SAFServFunctions.BaseCurrencyCode(mSAFConnect, CDate(docdate))
                Else
                    strCurrencyCode = SAFServFunctions.BaseCurrencyCode(mSAFConnect, Today)
                End If

                ' Reads the code of the currency named by the basecurrency option, to compare it
                ' with the currency found for the date.
                sqlstring = "select code from grcurrency where id=" & CStr(mSAFConnect.GetOption(0, "grcurrency", "basecurrency", ""))
                objCurrency = mSAFConnect.Parent.InitObject(sqlstring, "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFReadOnly)
                If strCurrencyCode = CStr(objCurrency("code")) Then
                    strAmountField = "Amount"
                Else
                    strAmountField = "AmountRef"
                End If
            Else
                strAmountField = If(strMode = "", "Amount", "AmountRef")
            End If
            ' Converts to YYYY-MM-DD once. ReqdExctnDt, the yymmdd part of EndToEndId and the
            ' SentTS value are all derived from this string.
            If Trim(docdate) <> "" Then docdate = VB6Helper.VB6Helper.Vb6Format(docdate, "YYYY-MM-DD")
            ' The BIC is the bank's CorrespAccount column. The bank code and account code are used
            ' only to name the record in messages.
            strBIC = Trim(objBAccSet("bic"))
            strBankOwner = Trim(objBAccSet("bankcode"))
            strBnkAccOwner = Trim(objBAccSet("bankacccode"))

            ' Without a debtor BIC the export stops. The message names the bank code, or the IBAN
            ' when the account has no bank.
            If strBIC = "" Then
                If strBankOwner <> "" Then
                    mCallback.MsgBox(msgDisplay:=1, prompt:=SStr(UIStrings.safStrings.str_Error) & strBankOwner & " - " & SStr(UIStrings.safStrings.str_ErrOwnerSWIFTMissing))
                Else
                    mCallback.MsgBox(msgDisplay:=1, prompt:=SStr(UIStrings.safStrings.str_Error) & strAccOwner & " - " & SStr(UIStrings.safStrings.str_ErrOwnerSWIFTMissing))
                End If
                GoTo Export_Exit
            End If
            objBAccSet = Nothing
        Else
            GoTo Export_Exit
        End If

        domOB = New XmlDocument

        domOB.PreserveWhitespace = False

        domNode = domOB.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8""")
        domOB.AppendChild(domNode)
        domNode = Nothing

        ' Spaces are removed from the debtor IBAN, for example "EE12 3456" becomes "EE123456". The
        ' original is kept so a warning can show it after validation.
        If InStr(strAccOwner, " ") > 0 Then
            strAccOwnerOrig = strAccOwner
            strAccOwner = Replace(strAccOwner, " ", "")
        End If

        If InStr(strBIC, " ") > 0 Then
            strBICOrig = strBIC
            strBIC = Replace(strBIC, " ", "")
        End If

        ' The IBAN passes only when CheckIBAN returns it unchanged. Any other result stops the
        ' export before the XML gets its root element.
        If SAFServFunctions.CheckIBAN(strAccOwner) <> strAccOwner Then
            mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_Error) & strBnkAccOwner & " - " & SStr(UIStrings.safStrings.str_ErrWrongOwnerIBAN, strAccOwner), _
                                 SAFMsgBoxStyle.vbOKOnly)
            GoTo Export_Exit
        End If

        ' An invalid debtor BIC also stops the export, naming the bank code.
        If SAFServFunctions.CheckBIC(strBIC) = False Then
            mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_Error) & strBankOwner & " - " & SStr(UIStrings.safStrings.msg_NotBIC, strBIC), _
                                     SAFMsgBoxStyle.vbOKOnly)
            GoTo Export_Exit
        End If

        ' Space-removal warnings are logged only after both checks pass, so they appear only for
        ' exports that go on to build the file.
        If strAccOwnerOrig <> "" Then
            AddError(SStr(UIStrings.safStrings.str_Warning) & strBnkAccOwner & " - " & SStr(UIStrings.safStrings.str_OwnerBankAccountNoSpaces, strAccOwnerOrig))
        End If

        If strBICOrig <> "" Then
            AddError(SStr(UIStrings.safStrings.str_Warning) & strBankOwner & " - " & SStr(UIStrings.safStrings.str_BicNoSpaces, strBICOrig))
            strBIC = Replace(strBIC, " ", "")
        End If


        ' A currency code longer than three characters is shortened with FieldToFile and logged as
        ' a warning. The shortened code is used both for DbtrAcct/Ccy and for every InstdAmt Ccy
        ' attribute.
        If Len(strCurrencyCode) > 3 Then
            strCurrencyCodeOrig = strCurrencyCode
            strCurrencyCode = FieldToFile(strCurrencyCode, 3, " ")
            AddError(SStr(UIStrings.safStrings.str_Warning) & strCurrencyCodeOrig & " - " & SStr(UIStrings.safStrings.str_CurrencyTruncated, strCurrencyCodeOrig, strCurrencyCode))
        End If


        ' The root element takes the pain.001.001.03 namespace and the schema-instance prefix as
        ' attributes.
        domData = domOB.CreateElement("Document")
        domOB.AppendChild(domData)
        AddDOMAttribute(domData, "xmlns", "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03")
        AddDOMAttribute(domData, "xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")

        ' GrpHdr is opened here, ahead of PmtInf, but gets its children only after the loop, once
        ' the count, sum and message id are known.
        StartDomElement(domCstmrCdtTrfInitn, domData, "CstmrCdtTrfInitn")

        StartDomElement(domGrpHdr, domCstmrCdtTrfInitn, "GrpHdr")

        StartDomElement(domPmtInf, domCstmrCdtTrfInitn, "PmtInf")

        ' PmtInfId is the document number the user entered.
        AddDOMElement(domPmtInf, "PmtInfId", strSourceDocNo)

        ' One TRF payment block booked as a batch. All transactions share the debtor, date and
        ' currency.
        AddDOMElement(domPmtInf, "PmtMtd", "TRF")
        AddDOMElement(domPmtInf, "BtchBookg", "true")
        ' NbOfTxs and CtrlSum are empty placeholders here. They are filled after the loop from
        ' intTxNo and dTot.
        StartDomElement(domNbOfTxs, domPmtInf, "NbOfTxs")
        StartDomElement(domCtrlSum, domPmtInf, "CtrlSum")

        ' The payment type block (SEPA service level, NORM local instrument, SALA category) is
        ' written the same way for payroll and invoice exports.
        StartDomElement(domPmtTpInf, domPmtInf, "PmtTpInf")
        StartDomElement(domSvcLvl, domPmtTpInf, "SvcLvl")
        AddDOMElement(domSvcLvl, "Cd", "SEPA")
        EndDOMElement(domSvcLvl)
        StartDomElement(domLclInstrm, domPmtTpInf, "LclInstrm")
        AddDOMElement(domLclInstrm, "Prtry", "NORM")
        EndDOMElement(domLclInstrm)

        StartDomElement(domCtgyPurp, domPmtTpInf, "CtgyPurp")
        AddDOMElement(domCtgyPurp, "Cd", "SALA")
        EndDOMElement(domCtgyPurp)

        EndDOMElement(domPmtTpInf)

        ' Formats docdate again. It is already in YYYY-MM-DD form, so the value passes through
        ' unchanged.
        AddDOMElement(domPmtInf, "ReqdExctnDt", VB6Helper.VB6Helper.Vb6Format(docdate, "YYYY-MM-DD"))



        ' The debtor name is cut to 70 characters with a warning that names the company code. When
        ' the chosen account uses the foreign file format, the extra AddDOMElement flag is passed
        ' for the name.
        StartDomElement(domDbtr, domPmtInf, "Dbtr")
        If strBAOwner <> "" Then
            If Len(strBAOwner) > 70 Then
                AddError(SStr(UIStrings.safStrings.str_Warning) & CStr(objCompany("code")) & " - " & SStr(UIStrings.safStrings.str_OwnerNameTruncated))
                strBAOwner = FieldToFile(strBAOwner, 70, " ")
            End If
            If blnForeignWP Then
                AddDOMElement(domDbtr, "Nm", strBAOwner, , , True)
            Else
                AddDOMElement(domDbtr, "Nm", strBAOwner)
            End If
        End If

        EndDOMElement(domDbtr)

        ' domDbtr is reused as a scratch element for DbtrAcct/Id and DbtrAgt/FinInstnId, so it no
        ' longer points at the Dbtr element after this.
        StartDomElement(domDbtrAcct, domPmtInf, "DbtrAcct")
        StartDomElement(domDbtr, domDbtrAcct, "Id")
        AddDOMElement(domDbtr, "IBAN", strAccOwner)
        EndDOMElement(domDbtr)
        AddDOMElement(domDbtrAcct, "Ccy", strCurrencyCode)
        EndDOMElement(domDbtrAcct)

        StartDomElement(domDbtrAgt, domPmtInf, "DbtrAgt")
        StartDomElement(domDbtr, domDbtrAgt, "FinInstnId")
        AddDOMElement(domDbtr, "BIC", strBIC)
        EndDOMElement(domDbtr)
        EndDOMElement(domDbtrAgt)
        ' Charge bearer SLEV applies to every transaction in the block.
        AddDOMElement(domPmtInf, "ChrgBr", "SLEV")

        ' The explanation is saved as the user's default for the next export, once the debtor data
        ' has passed its checks.
        mSAFConnect.SetUserOption(mSAFConnect.UserID, "MassPayments", "Explanation", strRemark, True)
        With objBookSet
            ' intTxNo starts at 1 and increases only when a transaction is written. Rows skipped
            ' through Next_NoSave do not count, so intTxNo - 1 is the number of transactions in the
            ' file.
            intTxNo = 1
            ' Each row is either written as one CdtTrfTxInf or skipped to Next_NoSave with an
            ' error logged. The checks run in order: name, account, IBAN, partner BIC, amount
            ' length, amount sign.
            Do While Not .EOF
                ' Only payroll exports need this lookup. The query is built before the checks but
                ' is run only for rows that are actually written.
                If blnIsPayroll = True Then
                    ' Rebuilt for each grouped row. It selects the report rows that were merged
                    ' into this transfer by repeating the same CASE filters with the current row's
                    ' account, bank code, owner name and person. Quotes in these values are
                    ' doubled. The document row IDs it returns are gathered for written transfers.
                    sqlstring = "select r.idwdocumentrow" & vbNewLine & _
                    " from wpreportrow r" & vbNewLine & _
                        vbTab & "inner join wrperson p on r.idwrperson=p.id" & vbNewLine & _
                        vbTab & "inner join eremployee e on p.ideremployee=e.id" & vbNewLine & _
                        vbTab & "left join grbank b1 on p.idgrbank=b1.id" & vbNewLine & _
                        vbTab & "left join grbank b2 on p.idgrbank2=b2.id" & vbNewLine & _
                        vbTab & "left join grbank b3 on p.idgrbank3=b3.id" & vbNewLine & _
                        " where " & vbNewLine & _
                        "  case r.idwrpayholdback" & vbNewLine & _
                        vbTab & vbTab & "when p.idwrpayholdback3 then p.bankaccno3" & vbNewLine & _
                        vbTab & vbTab & "when p.idwrpayholdback2 then p.bankaccno2" & vbNewLine & _
                        vbTab & vbTab & "else p.bankaccno end='" & Replace(Convert.ToString(.Field("bankaccno")), "'", "''") & "'" & vbNewLine & _
                        vbTab & "and case r.idwrpayholdback" & vbNewLine & _
                        vbTab & vbTab & "when p.idwrpayholdback3 then isnull(b3.code,'')" & vbNewLine & _
                        vbTab & vbTab & "when p.idwrpayholdback2 then isnull(b2.code,'') " & vbNewLine & _
                        vbTab & vbTab & "else isnull(b1.code,'') end='" & Replace(Convert.ToString(.Field("bankcode")), "'", "''") & "'" & vbNewLine & _
                        vbTab & "and case r.idwrpayholdback" & vbNewLine & _
                        vbTab & vbTab & "when p.idwrpayholdback3 then isnull(nullif(p.accountowner3,''),e.firstname+' '+e.surname)" & vbNewLine & _
                        vbTab & vbTab & "when p.idwrpayholdback2 then isnull(nullif(p.accountowner2,''),e.firstname+' '+e.surname) " & vbNewLine & _
                        vbTab & vbTab & "else isnull(nullif(p.accountowner,''),e.firstname+' '+e.surname) end='" & Replace(Convert.ToString(.Field("Partnername")), "'", "''") & "'" & vbNewLine & _
                        vbTab & "and r.idwrperson=" & Convert.ToString(.Field("idwrperson")) & vbNewLine & _
                        "   and r.idwpreport=" & CStr(SAFObject("id"))
                End If
                strPartnerBankAcc = Trim(.Field("BankAccNo"))
                strBankOwner = Trim(.Field("BankCode"))
                ' Bank name, address and BIC are cleared on every row, so a payee without a bank
                ' code never inherits the previous payee's bank data.
                strPartnerBank = ""
                strPartnerBankAddress = ""
                strCorrespAccount = ""
                If strBankOwner <> "" Then
                    ' Looks up the payee's bank by code. CorrespAccount is used as the creditor
                    ' agent BIC. Quotes in the code are doubled for the literal.
                    rsTmp = mSAFConnect.Parent.InitObject("select name,locationaddr, correspaccount from grbank where code='" & Replace(strBankOwner, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.StaticReadOnly)
                    strPartnerBank = Trim(rsTmp("Name"))
                    strPartnerBankAddress = Trim(rsTmp("LocationAddr"))
                    strCorrespAccount = Trim(rsTmp("CorrespAccount"))
                End If
                strPartnerName = Trim(.Field("PartnerName"))
                strPartnerCode = Trim(.Field("PartnerCode"))
                ' A payee without a name is skipped. The error names the partner code, because no
                ' name is available.
                If strPartnerName = "" Then
                    AddError(SStr(UIStrings.safStrings.str_Error) & strPartnerCode & " - " & SStr(UIStrings.safStrings.msg_PartnerName))
                    GoTo Next_NoSave
                End If

                If strPartnerBankAcc = "" Then
                    AddError(SStr(UIStrings.safStrings.str_Error) & strPartnerName & " - " & SStr(UIStrings.safStrings.str_ErrPartnerBAccMissing))
                    GoTo Next_NoSave
                End If

                tPAcc = ""
                tPBank = ""
                ' Removes spaces from the payee IBAN and the bank BIC. The originals are kept in
                ' tPBank and tPAcc for warnings that are logged only if the row passes every
                ' check.
                If InStr(strPartnerBankAcc, " ") > 0 Then
                    tPBank = strPartnerBankAcc
                    strPartnerBankAcc = Replace(strPartnerBankAcc, " ", "")
                End If

                If InStr(strCorrespAccount, " ") > 0 Then
                    tPAcc = strCorrespAccount
                    strCorrespAccount = Replace(strCorrespAccount, " ", "")
                End If

                ' Like the debtor check, the payee IBAN must come back unchanged from CheckIBAN,
                ' otherwise the row is skipped.
                If SAFServFunctions.CheckIBAN(strPartnerBankAcc) <> strPartnerBankAcc Then
                    AddError(SStr(UIStrings.safStrings.str_Error) & strPartnerName & " - " & SStr(UIStrings.safStrings.str_ErrWrongIBAN, strPartnerBankAcc))
                    GoTo Next_NoSave
                End If

                ' An IBAN that does not start with "EE" uses the foreign format, for example
                ' "LV...". The chosen debtor account can force the foreign format for every row.
                If Left(strPartnerBankAcc, 2) <> "EE" Then
                    blnForeignFormat = True
                Else
                    blnForeignFormat = False
                End If
                If blnForeignWP Then blnForeignFormat = True

                strPartnerCountry = ""
                strPartnerAddress = ""
                ' The country comes from the person record, or else from the first two letters of
                ' the IBAN. The value "X" is mapped to "EE".
                strPartnerCountry = Trim(.Field("CountryCode"))
                If strPartnerCountry = "" Then
                    strPartnerCountry = Left(strPartnerBankAcc, 2)
                End If
                If strPartnerCountry = "X" Then strPartnerCountry = "EE"
                ' Joins street, postcode, town and region with ", ". When the street is empty, the
                ' result starts with ", ", which is then removed. For example, empty street,
                ' postcode "10111" and town "Town" give "10111, Town".
                If Trim(.Field("street")) <> "" Then strPartnerAddress = Trim(.Field("street"))
                If Trim(.Field("postcode")) <> "" Then strPartnerAddress = strPartnerAddress & ", " & Trim(.Field("postcode"))
                If Trim(.Field("town_county")) <> "" Then strPartnerAddress = strPartnerAddress & ", " & Trim(.Field("town_county"))
                If Trim(.Field("region")) <> "" Then strPartnerAddress = strPartnerAddress & ", " & Trim(.Field("region"))

                If Left(strPartnerAddress, 2) = ", " Then strPartnerAddress = Mid(strPartnerAddress, 3)
                ' The payee BIC is optional, but when the bank has one it must pass CheckBIC, or
                ' the row is skipped.
                If strCorrespAccount <> "" Then
                    If SAFServFunctions.CheckBIC(strCorrespAccount) = False Then
                        AddError(SStr(UIStrings.safStrings.str_Error) & strBankOwner & " - " & SStr(UIStrings.safStrings.msg_NotBIC, strCorrespAccount))
                        GoTo Next_NoSave
                    End If
                End If

                ' Limits the amount to 14 digits in cents. For example, 1234.56 rounds and scales
                ' to 123456, which is 6 characters and passes.
                If Len(CStr(CDbl(SAFServFunctions.Round(.Field(strAmountField), 2)) * 100)) > 14 Then
                    AddError(SStr(UIStrings.safStrings.str_Error) & strPartnerName & " - " & SStr(UIStrings.safStrings.msg_AmountFLen))
                    GoTo Next_NoSave
                End If

                ' Zero and negative sums are skipped, so a payee whose grouped rows cancel out
                ' gets no transfer.
                If CDbl(.Field(strAmountField)) <= 0 Then
                    AddError(SStr(UIStrings.safStrings.str_Error) & strPartnerName & " - " & SStr(UIStrings.safStrings.msg_AmountNeg))
                    GoTo Next_NoSave
                End If


                If tPBank <> "" Then
                    AddError(SStr(UIStrings.safStrings.str_Warning) & strPartnerName & " - " & SStr(UIStrings.safStrings.str_BankAccountNoSpaces, tPBank))
                End If


                If tPAcc <> "" Then
                    AddError(SStr(UIStrings.safStrings.str_Warning) & strBankOwner & " - " & SStr(UIStrings.safStrings.str_BicNoSpaces, tPAcc))
                    strCorrespAccount = Replace(strCorrespAccount, " ", "")
                End If

                ' The country is upper-cased and cut to two characters with a warning. For
                ' example, "est" becomes "ES".
                If strPartnerCountry <> "" Then
                    strPartnerCountry = UCase(strPartnerCountry)
                    If Len(strPartnerCountry) > 2 Then
                        AddError(SStr(UIStrings.safStrings.str_Warning) & strPartnerName & " - " & SStr(UIStrings.safStrings.str_CountryTruncatedM, strPartnerCountry, FieldToFile(strPartnerCountry, 2, " ")))
                        strPartnerCountry = FieldToFile(strPartnerCountry, 2, " ")
                    End If
                End If

                ' Only warns here. The address is actually cut to 70 characters when the AdrLine
                ' is written.
                If strPartnerAddress <> "" Then
                    If Len(strPartnerAddress) > 70 Then AddError(SStr(UIStrings.safStrings.str_Warning) & strPartnerName & " - " & SStr(UIStrings.safStrings.str_PartnerAddrTruncated))
                End If

                StartDomElement(domCdtTrfTxInf, domPmtInf, "CdtTrfTxInf")
                StartDomElement(domPmtId, domCdtTrfTxInf, "PmtId")

                ' When the debtor BIC is RIKOEE22, InstrId is the grouped row's rowID (the
                ' smallest report row ID for payroll, 0 for invoices). Otherwise it is the
                ' document number.
                If strBIC = "RIKOEE22" Then
                    AddDOMElement(domPmtId, "InstrId", Convert.ToString(.Field("rowID")), , , blnForeignFormat)
                Else
                    AddDOMElement(domPmtId, "InstrId", strSourceDocNo, , , blnForeignFormat)
                End If

                ' Adds a random number from 1 to 1000000000 to the EndToEndId to make collisions
                ' between payees and exports less likely.
                Randomize()
                InstrID = Format(Int((1000000000 - 1 + 1) * Rnd() + 1), "000000000")

                ' Built from the document number, the yymmdd date, the person id and the random
                ' number, then cut to 35 characters. For example, "05" + yymmdd + "17" +
                ' "123456789" is 19 characters.
                AddDOMElement(domPmtId, "EndToEndId", Left(strSourceDocNo & VB6Helper.VB6Helper.Vb6Format(docdate, "yymmdd") & Convert.ToString(.Field("idwrperson")) & Convert.ToString(InstrID), 35), , , blnForeignFormat)

                EndDOMElement(domPmtId)
                StartDomElement(domAmt, domCdtTrfTxInf, "Amt")
                StartDomElement(domInstdAmt, domAmt, "InstdAmt")
                ' Two decimals, with any comma turned into a dot whatever the locale. For example,
                ' 100.5 and 20.25 are written as "100.50" and "20.25", and dTot becomes 120.75.
                domInstdAmt.InnerText = Replace(VB6Helper.VB6Helper.Vb6Format(.Field(strAmountField), "0.00"), ",", ".")
                dTot += CDec(SAFServFunctions.Round(.Field(strAmountField), 2))
                AddDOMAttribute(domInstdAmt, "Ccy", strCurrencyCode)
                StartDomElement(domCdtrAgt, domCdtTrfTxInf, "CdtrAgt")
                StartDomElement(domFinInstnId, domCdtrAgt, "FinInstnId")
                ' The creditor agent BIC is written only when the bank record has one. Bank name
                ' and address follow when known.
                If strCorrespAccount <> "" Then AddDOMElement(domFinInstnId, "BIC", strCorrespAccount)
                If strPartnerBank <> "" Then
                    If Len(strPartnerBank) > 70 Then AddError(SStr(UIStrings.safStrings.str_Warning) & strBankOwner & " - " & SStr(UIStrings.safStrings.str_PartnerBankNameTruncated))
                    AddDOMElement(domFinInstnId, "Nm", FieldToFile(strPartnerBank, 70, " "), , , blnForeignFormat)
                End If
                If Len(strPartnerBankAddress) > 0 Then
                    StartDomElement(domPstlAdr2, domFinInstnId, "PstlAdr")
                    If Len(strPartnerBankAddress) > 70 Then AddError(SStr(UIStrings.safStrings.str_Warning) & strBankOwner & " - " & SStr(UIStrings.safStrings.str_PartnerBankAddrTruncated))
                    AddDOMElement(domPstlAdr2, "AdrLine", FieldToFile(strPartnerBankAddress, 70, ""), , , blnForeignFormat)
                    EndDOMElement(domPstlAdr2)
                End If
                EndDOMElement(domFinInstnId)
                EndDOMElement(domCdtrAgt)
                StartDomElement(domCdtr, domCdtTrfTxInf, "Cdtr")
                If Len(strPartnerName) > 70 Then AddError(SStr(UIStrings.safStrings.str_Warning) & strPartnerName & " - " & SStr(UIStrings.safStrings.str_PartnerNameTruncated))
                ' The name is cut to 70 characters. PstlAdr is written only when a country or an
                ' address exists.
                AddDOMElement(domCdtr, "Nm", FieldToFile(strPartnerName, 70, ""), , , blnForeignFormat)
                If strPartnerCountry <> "" Or _
                            strPartnerAddress <> "" Then
                    StartDomElement(domPstlAdr2, domCdtr, "PstlAdr")
                    If strPartnerCountry <> "" Then
                        AddDOMElement(domPstlAdr2, "Ctry", strPartnerCountry, , , blnForeignFormat)
                    End If
                    If strPartnerAddress <> "" Then
                        AddDOMElement(domPstlAdr2, "AdrLine", FieldToFile(strPartnerAddress, 70, ""), , , blnForeignFormat)
                    End If
                    EndDOMElement(domPstlAdr2)
                End If
                EndDOMElement(domCdtr)
                StartDomElement(domCdtrAcct, domCdtTrfTxInf, "CdtrAcct")
                StartDomElement(domId, domCdtrAcct, "Id")
                AddDOMElement(domId, "IBAN", strPartnerBankAcc)
                EndDOMElement(domId)
                EndDOMElement(domCdtrAcct)
                StartDomElement(domRmtInf, domCdtTrfTxInf, "RmtInf")
                ' Every transfer gets the same remittance text, cut to 140 characters.
                AddDOMElement(domRmtInf, "Ustrd", FieldToFile(strRemark, 140, ""), , , blnForeignFormat)
                EndDOMElement(domRmtInf)
                EndDOMElement(domCdtTrfTxInf)
                ' Counts written transfers only. The document rows of this payee are gathered only
                ' after the transfer has been written.
                intTxNo += 1
                If blnIsPayroll Then
                    objTmp = mSAFConnect.Parent.InitObject(sqlstring, "", "", "", SAFTypeLibNET.SAFRecordSetType.StaticReadOnly)
                    If Not objTmp Is Nothing Then
                        Do While Not objTmp.EOF
                            DocIDs = DocIDs & "," & Convert.ToString(objTmp("idwdocumentrow"))
                            objTmp.NextRec()
                        Loop
                    End If
                End If
Next_NoSave:
                ' Reached by both written and skipped rows. The counter shown is intTxNo, one more
                ' than the transfers written so far. A false result from the host cancels: the
                ' file is not saved and no rows are marked as sent.
                If Not mCallback.Notify(123, SAFTypeLibNET.enuSAFNotifies.notProgress, SStr(UIStrings.safStrings.str_Exporting) & " (" & intTxNo & "/" & objBookSet.Count & ")") Then
                    strErrAll = ""
                    GoTo Export_Exit
                End If

                .NextRec()
            Loop
        End With

        ' Fills the placeholders created before the loop. For example, after 3 transfers intTxNo
        ' is 4, so NbOfTxs is 3.
        domCtrlSum.InnerText = Replace(VB6Helper.VB6Helper.Vb6Format(dTot, "0.00"), ",", ".")
        EndDOMElement(domCtrlSum)

        'Counts
        domNbOfTxs.InnerText = CStr(intTxNo - 1)
        EndDOMElement(domNbOfTxs)
        EndDOMElement(domPmtInf)

        ' Reads the organisation identifier for the initiating party from the user's Export
        ' options. It is empty when not set up.
        strExtOrgCode = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Export", "NordeaSEPAID", "")
        ' The message id is a counter kept as an option for user 0, so it is shared by all users.
        ' For example, 41 is read and 42 is written.
        lngMsgId = mSAFConnect.GetUserOption(0, "SEPA", "ExportMsgId", 0)
        lngMsgId += 1

        AddDOMElement(domGrpHdr, "MsgId", CStr(lngMsgId))
        ' NN is the minutes token of the VB6-style format, which gives an ISO-like timestamp
        ' without a time zone.
        AddDOMElement(domGrpHdr, "CreDtTm", VB6Helper.VB6Helper.Vb6Format(Now, "YYYY-MM-DDTHH:NN:SS"))
        AddDOMElement(domGrpHdr, "NbOfTxs", intTxNo - 1)
        AddDOMElement(domGrpHdr, "CtrlSum", Replace(VB6Helper.VB6Helper.Vb6Format(dTot, "0.00"), ",", "."))

        StartDomElement(domInitgPty, domGrpHdr, "InitgPty")
        ' The foreign-format flag here is whatever the last row that reached that check left in
        ' blnForeignFormat.
        AddDOMElement(domInitgPty, "Nm", strBAOwner, , , blnForeignFormat)
        ' The Id/OrgId/Othr block appears only when an identifier is set. Its scheme code comes
        ' from the ExternalOrgCode option, or is "BANK".
        If strExtOrgCode <> "" Then
            StartDomElement(domId, domInitgPty, "Id")
            StartDomElement(domOrgId, domId, "OrgId")
            StartDomElement(domOthr, domOrgId, "Othr")
            AddDOMElement(domOthr, "Id", strExtOrgCode)
            StartDomElement(domSchmeNm, domOthr, "SchmeNm")
            strOrgId = mSAFConnect.GetUserOption(0, "Export", "ExternalOrgCode", "")
            If strOrgId <> "" Then
                AddDOMElement(domSchmeNm, "Cd", strOrgId)
            Else
                AddDOMElement(domSchmeNm, "Cd", "BANK")
            End If
            EndDOMElement(domSchmeNm)
            EndDOMElement(domOthr)
            EndDOMElement(domOrgId)
            EndDOMElement(domId)
        End If

        EndDOMElement(domInitgPty)

        EndDOMElement(domGrpHdr)

        EndDOMElement(domCstmrCdtTrfInitn)

        ' The counter is saved even when no transaction was written and the file is not saved.
        mSAFConnect.SetUserOption(0, "SEPA", "ExportMsgId", lngMsgId, False)

        ' An export with no valid rows leaves no XML file. Only the .err file can be produced.
        If intTxNo - 1 > 0 Then
            domOB.Save(FileName)
            ' A file that can't be saved is reported through Err_Handler; no row is marked sent.
            If Err.Number <> 0 Then GoTo Err_Handler
        End If
        ' Marks the payroll document rows behind the exported transfers. The first update clears
        ' IDVDVoucherRow and sets SentTS to the payment date.
        If blnIsPayroll Then
            If DocIDs <> "" Then
                DocIDs = Mid(DocIDs, 2)
                sqlstring = "update wdocumentrow set idvdvoucherrow=null, sentts=" & _
                        SAFServFunctions.SQLDate(docdate, False, True) & " where id in(" & DocIDs & ")"

                blnExec = mSAFConnect.ExecuteSQL(sqlstring, SAFTypeLibNET.SQLExecuteEnum.extLoadToGrid)
                ' Copies the sent mark to matching rows of documents linked through GDocRel in
                ' either direction. It applies only to exported rows that are now marked sent with
                ' no voucher row. The other row must have the same person, holdback and every
                ' dimension column, where two NULLs count as equal.
                sqlstring = "update R2" & vbNewLine & _
                "set IDVDVoucherRow=null, SentTS=" & SAFServFunctions.SQLDate(docdate, False, True) & vbNewLine & _
                "    from WDocumentRow R " & vbNewLine & _
                "    left join GDocRel REL1 on R.IDWDocument=REL1.IDPrevDoc" & vbNewLine & _
                "    left join GDocRel REL2 on R.IDWDocument=REL2.IDNextDoc" & vbNewLine & _
                "    left join WDocumentRow R2 on R2.IDWDocument=isnull(REL1.IDNextDoc,REL2.IDPrevDoc)" & vbNewLine & _
                "where R.ID IN(" & DocIDs & ")" & vbNewLine & _
                vbTab & " and r.sentts>'1899-12-30'" & vbNewLine & _
                "    and R.IDVDVoucherRow is null" & vbNewLine & _
                "    and R.IDWRPerson=R2.IDWRPerson" & vbNewLine & _
                "    and R.IDWRPayHoldback=R2.IDWRPayHoldback" & vbNewLine & _
                "    and (R.IDWorker=R2.IDWorker or (R.IDWorker is null and R2.IDWorker is null)) and (R.IDGRDepartment=R2.IDGRDepartment or (R.IDGRDepartment is null and R2.IDGRDepartment is null)) and (R.IDGRProject=R2.IDGRProject or (R.IDGRProject is null and R2.IDGRProject is null))" & vbNewLine & _
                "    and (R.IDGRArticle=R2.IDGRArticle or (R.IDGRArticle is null and R2.IDGRArticle is null)) and (R.IDGRCompany=R2.IDGRCompany or (R.IDGRCompany is null and R2.IDGRCompany is null)) and (R.IDDRStore=R2.IDDRStore or (R.IDDRStore is null and R2.IDDRStore is null))" & vbNewLine & _
                "    and (R.IDBRAccount=R2.IDBRAccount or (R.IDBRAccount is null and R2.IDBRAccount is null)) and (R.IDInterimAccount=R2.IDInterimAccount or (R.IDInterimAccount is null and R2.IDInterimAccount is null)) and (R.IDExpenseAccount=R2.IDExpenseAccount or (R.IDExpenseAccount is null and R2.IDExpenseAccount is null))" & vbNewLine & _
                "    and (R.IDWRIncome=R2.IDWRIncome or (R.IDWRIncome is null and R2.IDWRIncome is null)) and (R.IDWROECD=R2.IDWROECD or (R.IDWROECD is null and R2.IDWROECD is null))" & vbNewLine & _
                "    and (R.IDGARegister1=R2.IDGARegister1 or (R.IDGARegister1 is null and R2.IDGARegister1 is null)) and (R.IDGARegister2=R2.IDGARegister2 or (R.IDGARegister2 is null and R2.IDGARegister2 is null)) and (R.IDGARegister3=R2.IDGARegister3 or (R.IDGARegister3 is null and R2.IDGARegister3 is null)) and (R.IDGARegister4=R2.IDGARegister4 or (R.IDGARegister4 is null and R2.IDGARegister4 is null)) and (R.IDGARegister5=R2.IDGARegister5 or (R.IDGARegister5 is null and R2.IDGARegister5 is null))" & vbNewLine & _
                "    and (R.IDGBRegister1=R2.IDGBRegister1 or (R.IDGBRegister1 is null and R2.IDGBRegister1 is null)) and (R.IDGBRegister2=R2.IDGBRegister2 or (R.IDGBRegister2 is null and R2.IDGBRegister2 is null)) and (R.IDGBRegister3=R2.IDGBRegister3 or (R.IDGBRegister3 is null and R2.IDGBRegister3 is null)) and (R.IDGBRegister4=R2.IDGBRegister4 or (R.IDGBRegister4 is null and R2.IDGBRegister4 is null)) and (R.IDGBRegister5=R2.IDGBRegister5 or (R.IDGBRegister5 is null and R2.IDGBRegister5 is null))"
                blnExec = mSAFConnect.ExecuteSQL(sqlstring, SAFTypeLibNET.SQLExecuteEnum.extLoadToGrid)

            End If
        End If

        ' The success message appears only when nothing was collected. With warnings or errors,
        ' the summary comes from Export_Exit instead.
        If dicErr.Count = 0 Then
            If intTxNo - 1 > 0 Then
                mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ExportOK) & vbCrLf & SStr(UIStrings.safStrings.str_Exported, CStr(intTxNo - 1)), SAFMsgBoxStyle.vbInformation)
            Else
                mCallback.MsgBox(msgDisplay:=1, prompt:=SStr(UIStrings.safStrings.msg_DontExist) & vbNewLine, msgButton:=SAFMsgBoxStyle.vbExclamation)
            End If
        End If

Export_Exit:
        On Error Resume Next
        If dicErr.Count > 0 Then
            ' Unused tErrors slots join as empty strings and leave trailing line breaks. The loop
            ' strips them before one final newline is added.
            strErrAll = Join(tErrors, vbCrLf)
            Do While Right(strErrAll, 2) = vbCrLf
                strErrAll = Left(strErrAll, Len(strErrAll) - 2)
            Loop
            strErrAll &= vbNewLine
        End If
        dicErr = Nothing
        'errori tekstifail
        If Trim(strErrAll) <> "" Then
            ' Appends to a .err file next to the export file. It gets a timestamp header, the
            ' exported count and the messages, and the same text is then shown in the message
            ' dialog.
            streamOB = New StreamWriter(FileName & ".err", True)
            streamOB.WriteLine("****** Errors " & Today() & " " & TimeOfDay() & " ******" & vbNewLine & SStr(UIStrings.safStrings.str_Exported, CStr(intTxNo - 1)) & vbNewLine & strErrAll)
            streamOB.Close()
            strErrAll = SStr(UIStrings.safStrings.str_Exported, CStr(intTxNo - 1)) & vbNewLine & _
                SStr(UIStrings.safStrings.str_ErrorsWritten, FileName & ".err") & vbNewLine & vbNewLine & _
                strErrAll
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notStatus, " ")
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notEnd, "")
                Dim frmImpMessages As SAFCompNET.frmImpMessagesBase
                frmImpMessages = New SAFCompNET.frmImpMessagesBase
                frmImpMessages.Messages = strErrAll
                frmImpMessages.ShowDialog()
                frmImpMessages.Dispose()
                frmImpMessages = Nothing
            End If
        End If
        ' Marks normal completion. Control falls through Err_Handler with strErr empty, so
        ' Err_Exit does no error reporting.
        strErr = ""
Err_Handler:
        ' Keeps the runtime error text shown under the generic strErr message.
        strMsg = Err.Description
        GoTo Err_Exit
        Resume
Err_Exit:
        On Error Resume Next
        objBookSet = Nothing

        ' Only runtime failures get here with strErr set. They clear the Refresh request, append
        ' the error to the .err file and show it to the user.
        If strErr <> "" Then
            SAFServFunctions.ParamsValue(mProperties, "Refresh") = ""
            streamOB = New StreamWriter(FileName & ".err", True)
            streamOB.WriteLine("****** Errors " & Today() & " " & TimeOfDay() & " ******" & vbNewLine & strErr & vbNewLine & strMsg)
            streamOB.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notStatus, " ")
                mCallback.MsgBox(124, strErr & vbNewLine & strMsg, SAFMsgBoxStyle.vbExclamation)
            End If
        End If
        ' Clears any error left by the On Error Resume Next section, so it does not leak to the
        ' caller.
        Err.Clear()
    End Function
    '******************* Code End ***********************************

    '****************************************************************
    '* Name: ISAFImportExport_SetOptions
    '* Parameters: SAFObject - Object, mille elemente eksportida
    '*             Selection - valitud kirjete võtmeväljade väärtused
    '* Returns: result of function.
    '******************* Code Start ***********************************
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions
        Dim Result As Boolean

        Result = True
        ' Always reports success, so the host goes ahead with the export without a separate
        ' options step.
        ISAFImportExportNET_SetOptions = Result
    End Function
    '******************* Code End ***********************************

    '****************************************************************
    '* Name: ImportData
    '* Desctription:  Importimise protseduur
    '* Parameters: SAFConnect - ühendus
    '*             FileName - String, mis sisaldab importimise faili täispika nime
    '******************* Code Start ***********************************
    Public Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData
        ' This plugin only exports. An import returns Nothing.
        Return Nothing
    End Function
    '******************* Code End ***********************************

    Public ReadOnly Property ImportFileMask() As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            ' An empty mask, matching the fact that no import is offered.
            Return ""
        End Get
    End Property
    Public Property IsNETPlugin As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin

    ''' <summary>
    ''' Carries the interface's Mode member separately from the public Mode setter above.
    ''' </summary>
    Private Property Mode1 As String Implements SAFPluginNET.ISAFImportExportNET.Mode
End Class
