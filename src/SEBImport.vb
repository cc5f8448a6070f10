' Reads a text bank statement in which each payment is a block of lines starting with "#7", and
' turns the payments into VDBank vouchers matched to sales invoices, orders or contracts by
' reference number and amount. ImportData drives the run: it resolves the owner bank account,
' reads options and stages every block as a row in the per-user SQL table tmp_TFRow_<userID>. It
' then calls CreatePayments for grouped terminal, cash and reference payments and CreateVoucher
' for each remaining matched row. The staging columns RowMark, RowError and IDSDInvoice carry
' state between these passes. Results go to a semicolon log through CreateLogFile and AddLogEntry,
' and to an .err file beside the input; Option Compare Text makes the string comparisons in this
' file case-insensitive.
Option Compare Text
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFCompNET
Imports System.IO
Imports System.Text

''' <summary>
''' ImportData reads mProperties and mCallback, so both should be set through the interface
''' properties before it runs. Every use of mCallback is guarded, so a Nothing callback only
''' suppresses prompts, notifications and message boxes.
''' </summary>
Public Class SEBImport
    Implements ISAFImportExportNET

    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Created empty in Class_Initialize, so ParamsValue lookups in ImportData have an object to
    ''' read even when the host never assigns Properties.
    ''' </summary>
    Private mProperties As SAFParamsTypeLib.ISAFParams
    ''' <summary>
    ''' Kept from the ImportData call so that CreateVoucher, CreatePayments, CheckRowData and
    ''' AddBankAccount can query and write through the same connection.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ' Current processed row
    Private mTBRow As String
    ' Some data from current row
    Private mVDate As Date
    ''' <summary>
    ''' Amount in major units: the file carries minor units, so ImportData divides the file value by
    ''' 100.
    ''' </summary>
    Private mVAmount As Decimal
    ''' <summary>
    ''' Set by the two-argument constructor and written into OmaKontonumber of every staged row; the
    ''' final pass reloads it from that column.
    ''' </summary>
    Private mOwnerBAcc As String
    ' Current bank parameters
    Private mBaseCurrencyID As Integer
    ''' <summary>
    ''' Starts as the constructor value and is then overwritten by each "#7" block with the file's
    ''' currency or, when that is empty, the base currency code for the payment date.
    ''' </summary>
    Private mCurrency As String
    Private mCurrencyID As Integer
    Private mRefNo As String
    Private mDocNo As String
    Private mDescr As String
    ''' <summary>
    ''' Holds Err.Description as captured at the Done label, so it can still be written after On
    ''' Error Resume Next resets the error state.
    ''' </summary>
    Private mErrDescr As String
    ' ID's of current VD_Bank
    Private mVTypeID As Integer
    Private mVSeriesID As Integer
    ''' <summary>
    ''' GRBankAccount ID chosen in ImportData; CreateVoucher uses it as the voucher's owner account
    ''' and goes to its own account lookup only when this is 0.
    ''' </summary>
    Private mOwnerBAccID As Integer
    ''' <summary>
    ''' Filled only by CreateVoucher's account lookup; copied into IDBRAccount when the
    ''' FillBRAccount option is on and the value is nonzero.
    ''' </summary>
    Private mAccountID As Integer
    ' Telebank payments
    Private mPaymentTable As String
    Private mTerminalPaymentTable As String
    Private mTerminalAccountID As Integer
    Private mTerminalDocTypeID As Integer
    ''' <summary>
    ''' From the CheckOnImportOnlyRefNo option: enables the reference-group pass of CreatePayments
    ''' and makes order matching ignore the amount.
    ''' </summary>
    Private mJoinPaymentsByReferenceNo As Boolean
    ''' <summary>
    ''' Set when a GRCommentType with code Makseterminal exists; then a terminal document type is
    ''' required and terminal rows are processed.
    ''' </summary>
    Private mProcessTerminalPayments As Boolean
    Private mImportPrepayments As Boolean
    ''' <summary>
    ''' Set when a company-wide SAFUserOption named EttemImp_ plus the bank account name holds '0'.
    ''' It blocks order and contract vouchers and reference payments larger than the open balance.
    ''' </summary>
    Private mNoPrepaymentsInAccount As Boolean
    Private mImportToRegularInvoices As Boolean
    Private mProcessCashPayments As Boolean
    ' Positions of fields
    Private THFPos(14) As Integer
    ''' <summary>
    ''' Field widths matching THFPos index by index; GetTHField passes the pair to Mid.
    ''' </summary>
    Private THFLen(14) As Integer
    ' Secondary file - error log file
    Private m_LogName As String
    ''' <summary>
    ''' Number of lines actually written to the log file; ImportData tests it to choose between the
    ''' log text and the .err file.
    ''' </summary>
    Private m_LogCount As Integer
    ''' <summary>
    ''' Every log line passed to AddLogEntry, kept whether or not the file write succeeds; cleared
    ''' by CreateLogFile.
    ''' </summary>
    Private m_LogText As String
    ''' <summary>
    ''' When True, ImportData looks the bank account up directly instead of prompting and does not
    ''' show the final message dialog.
    ''' </summary>
    Private bNoUI As Boolean

    Public WriteOnly Property Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal Value As ISAFCallback)
            mCallback = Value
        End Set
    End Property

    ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ' The mask comes from the shared UI string table rather than a literal, so it follows
            ' the UI language.
            ImportFileMask = UIStrings.SStr(UIStrings.safStrings.str_ImportMask_TextFiles_MASK, "", "")
        End Get
    End Property

    Property Properties() As SAFParamsTypeLib.ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Properties = mProperties
        End Get
        Set(ByVal Value As SAFParamsTypeLib.ISAFParams)
            mProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared by both constructors. It replaces the shared currency-code cache gCurIDColl with an
    ''' empty case-insensitive dictionary that CreateVoucher fills, and sets gOwnerBank, the bank
    ''' code AddBankAccount uses.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = VB6Helper.VB6Helper.CreateParams
        gCurIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gOwnerBank = "401"
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    ''' <summary>
    ''' When both currency and account number are non-empty, ImportData finds the account by number
    ''' and currency instead of prompting; pNoUI set to True forces that direct lookup as well.
    ''' </summary>
    Public Sub New(ByVal pCurrency As String, ByVal pOwnerBankAccount As String, ByVal pNoUI As Boolean)
        Class_Initialize()

        mCurrency = pCurrency
        mOwnerBAcc = pOwnerBankAccount
        bNoUI = pNoUI
    End Sub

    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Indexes into THFPos and THFLen; thFirst and thLast only bound the range and get no position
    ''' or width.
    ''' </summary>
    Private Enum thFields
        thFirst = 0
        thAinetunnus = 1
        thKirjetunnus = 2
        thPangaViide = 3
        thOpLiik = 4
        thOmaKontonumber = 5
        thValuuta = 6
        thPank = 7
        thNimi = 8
        thDokNr = 9
        thSisu = 10
        thCD = 11
        thSumma = 12
        thKliendiViide = 13
        thLast = 14
    End Enum

    ''' <summary>
    ''' Runs the whole import and returns True after a full run or Nothing on any early exit. Order:
    ''' resolve doc type, series and owner account, read the file, stage each "#7" block with its
    ''' matched document, create grouped payments, create single vouchers, then write logs. Each
    ''' block's first-pass result sits in the staging table, and later passes read it back from
    ''' there, not from the file.
    ''' </summary>
    Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        ' bImportViaDB comes from the DisableSAFImport property: rows are staged and logged but no
        ' vouchers are created.
        Dim bOK As Boolean, bImportViaDB As Boolean, bTerminalRowError As Boolean
        Dim BankCodes() As String
        Dim i As Integer
        Dim sr As StreamReader
        Dim f As StreamWriter
        Dim FileRows() As String
        Dim sTerminalID As String, sFileContents As String, sAmount As String, RowErrors As String
        Dim sCompanyID As String, sErrText As String, sPartnerRegNo As String
        Dim FileErrors As String = ""
        sErrText = ""
        i = 0
        RowErrors = ""
        ' Fields of current row
        Dim sDescription As String
        Dim iInvoiceCount As Integer
        Dim pField As String
        Dim mCount As Integer
        Dim L As ISAFObject, L2 As ISAFObject
        Dim CAcc As ISAFParams
        Dim fErr As frmImpMessagesBase
        Dim iAccId As Integer
        Dim s As String, sExplanation As String
        Dim sSourceDocNo As String = ""
        sExplanation = ""

        ImportData = Nothing
        ' Any runtime error jumps to Done, which writes Err.Description to the .err file and shows
        ' it through the callback.
        On Error GoTo Done
        Dim sPartnerName As String, s2 As String, sPartnerID As String, sRowMark As String, sDocNo As String

        If CStr(ParamsValue(mProperties, "FileName")) <> "" Then CreateLogFile(CStr(ParamsValue(mProperties, "FileName")), ".err", True)
        If ParamsValue(mProperties, "DisableSAFImport") Then bImportViaDB = True
        ' Non-empty SourceDocNo and Explanation values from the General section are passed to
        ' every voucher and override the per-payment document number and description.
        If CStr(ParamsValue(mProperties, "General", "SourceDocNo")) <> "" Then sSourceDocNo = CStr(ParamsValue(mProperties, "General", "SourceDocNo"))
        If CStr(ParamsValue(mProperties, "General", "Explanation")) <> "" Then sExplanation = CStr(ParamsValue(mProperties, "General", "Explanation"))

        If Not mCallback Is Nothing Then
            mCallback.Notify(124, enuSAFNotifies.SAFNotifyCancelByUser, "", 10)
            mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel)
        End If

        mSAFConnect = SAFConnect
        ' Without a connection the function returns Nothing before any file or error output.
        If mSAFConnect Is Nothing Then
            Exit Function
        End If

        ' With an empty FileName, Done finds no FileErrors and no error text, so nothing is
        ' written.
        If FileName = "" Then GoTo Done

        mBaseCurrencyID = mSAFConnect.GetOption(, "GRCurrency", "BaseCurrency")
        mVTypeID = mSAFConnect.GetUserOption(mSAFConnect.userID, "VDBankIn", "GRDocType")
        mVSeriesID = mSAFConnect.GetUserOption(mSAFConnect.userID, "VDBankIn", "GRDocSeries")
        ' Both document type and series must be configured; the message joins the translated
        ' option name with the translated error text.
        If mVTypeID = 0 Then
            FileErrors = mSAFConnect.Parent.Translate("VDBankIn") & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing")
            GoTo Done
        ElseIf mVSeriesID = 0 Then
            FileErrors = mSAFConnect.Parent.Translate("VDBankIn") & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing")
            GoTo Done
        End If

        s = ""
        s2 = ""
        ' Unless the user may see archived registers, the account list excludes records in state
        ' 'A'.
        If Not CBool(mSAFConnect.GetUserOption(mSAFConnect.userID, "Reports", "ShowArchiveRegisters")) Then s2 = " AND RECORD_STATE<>'A'"

        Dim rc As Integer
        CAcc = mSAFConnect.Parent.newISAFParams
        ' The user's default bank account; it is the fallback result and the preselected entry in
        ' the prompt.
        iAccId = mSAFConnect.GetUserOption(mSAFConnect.userID, "VDBankIn", "GRBankAccount")
        If mOwnerBAcc = "" OrElse mCurrency = "" Then
            rc = 0
        Else
            rc = 1
        End If
        ' rc is 1 only when both account number and currency are known; the Or with bNoUI makes
        ' the condition true in that case or when bNoUI is set.
        If rc Or bNoUI Then
            ' The first query needs account number, currency code and owner company to match; the
            ' second drops the currency test. If neither finds a row, iAccId keeps the user-option
            ' value.
            L = mSAFConnect.Parent.InitObject("SELECT ID" & Chr(13) & Chr(10) & _
                "FROM GRBankAccount" & Chr(13) & Chr(10) & _
                "WHERE BANKACCNO='" & SQLReplace(mOwnerBAcc) & "'" & Chr(13) & Chr(10) & _
                "   and IDGRCURRENCY=(Select ID from GRCURRENCY where CODE='" & SQLReplace(mCurrency) & "')" & Chr(13) & Chr(10) & _
                "   and IDGRCompany=" & CLng(mSAFConnect.GetOption(, "Owner", "GRCompany")), , , , 8)
            If L.EOF Then
                L = mSAFConnect.Parent.InitObject("SELECT ID" & Chr(13) & Chr(10) & _
                    "FROM GRBankAccount" & Chr(13) & Chr(10) & _
                    "WHERE BANKACCNO='" & SQLReplace(mOwnerBAcc) & "' and IDGRCompany=" & CLng(mSAFConnect.GetOption(, "Owner", "GRCompany")), , , , 8)
            End If
            If Not L.EOF Then iAccId = CInt(L("id"))
        Else
            ' ORDER BY ABS(IsDefault) DESC puts default accounts first, so they head the prompt
            ' list; Name is aliased to Code and shown to the user.
            L = mSAFConnect.Parent.InitObject("SELECT ID, Name AS Code, ReferenceNo, IsDefault " & _
                                      "FROM GRBankAccount " & _
                                      "WHERE IDGRCompany=" & CLng(mSAFConnect.GetOption(, "Owner", "GRCompany")) & s2 & _
                                      " ORDER BY ABS(IsDefault) DESC", , , , SAFRecordSetType.saRecordsetReadOnly)
            If L.EOF Then
                If Not mCallback Is Nothing Then
                    mCallback.MsgBox(1001, mSAFConnect.Parent.Translate("Err_BankMissing"), SAFMsgBoxStyle.vbOKOnly)
                End If
                GoTo Done
            End If
            ' BankCodes and imp are parallel arrays: the name and the ID of one account share an
            ' index. i is still 0 here and is reused as the file loop counter later.
            ReDim BankCodes(L.Count - 1)
            Dim imp(L.Count - 1) As Integer
            While Not L.EOF
                ' s gets the name of the account matching the user's default, which the prompt
                ' then preselects.
                If iAccId = CInt(L("ID")) Then s = CStr(L("code"))
                BankCodes(i) = CStr(L("code"))
                imp(i) = CInt(L("ID"))
                i = i + 1
                L.NextRec()
            End While

            If Not mCallback Is Nothing Then
                ParamsValue(CAcc, "GRBankAccount") = BankCodes
                ParamsValue(CAcc, "GRBankAccount", "DefaultValue") = s
                ParamsValue(CAcc, "GRBankAccount", "MinValue") = s
                ' Cancelling the prompt ends the import through Done. With duplicate names the
                ' first matching index wins, and with no callback iAccId stays the user-option
                ' value.
                If mCallback.InputBox(1001, CAcc, SAFMsgBoxStyle.vbOKCancel, "") Then
                    s = CStr(ParamsValue(CAcc, "GRBankAccount"))
                    For i = 0 To UBound(BankCodes)
                        If BankCodes(i) = s Then
                            iAccId = imp(i)
                            Exit For
                        End If
                    Next
                Else
                    GoTo Done
                End If
            End If
            L = Nothing
        End If
        ' Every later voucher needs an owner account, so a zero ID stops the import with a
        ' message.
        If iAccId = 0 Then
            If Not mCallback Is Nothing Then
                mCallback.MsgBox(1001, mSAFConnect.Parent.Translate("GRBankAccount") & mSAFConnect.Parent.Translate("Err_MustBeAssign"), SAFMsgBoxStyle.vbOKOnly)
            End If
            GoTo Done
        Else
            mOwnerBAccID = iAccId
        End If

        sFileContents = ""
        mCount = 0
        ' Preset to the open-file error so that a failing StreamReader is reported at Done. It
        ' stays the reported text for any later error that jumps to Done before FileErrors is
        ' reassigned.
        FileErrors = UIStrings.SStr(UIStrings.safStrings.str_ErrOpenFile)
        ' Encoding.Default is used unless a byte-order mark is found, because
        ' detectEncodingFromByteOrderMarks is True.
        sr = New StreamReader(FileName, Encoding.Default, True)
        sFileContents = sr.ReadToEnd()
        sr.Close()
        ' Splitting only on CRLF means mCount is the last index, not the line count; for a file of
        ' 30 lines it is 29.
        FileRows = Split(sFileContents, vbCrLf)
        mCount = UBound(FileRows)
        ' For a normal import the log goes beside the input; CreateLogFile turns stmt.txt into
        ' stmt.errors.txt and deletes any old one.
        If Not bImportViaDB Then CreateLogFile(FileName, ".errors.txt", True)

        LoadTHFileFormat()
        If Not mCallback Is Nothing Then mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel)

        ' Check if current company needs terminal payments
        L = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GRCommentType WHERE Code='Makseterminal'", , , , SAFRecordSetType.saRecordsetReadOnly)
        If CInt(L("C")) > 0 Then
            mProcessTerminalPayments = True
            mTerminalAccountID = mSAFConnect.GetUserOption(mSAFConnect.userID, "Default_BRAccount", "TerminalPaymentExpenses")
            mTerminalDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.userID, "VDBankIn", "TerminalPaymentDocType")
            ' A missing terminal document type aborts the whole import, not only the terminal
            ' rows.
            If mTerminalDocTypeID = 0 Then
                FileErrors = mSAFConnect.Parent.Translate("TerminalPaymentDocType") & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing")
                GoTo Done
            End If
        End If
        L = Nothing

        ' Check if payments should be joined by reference no
        mJoinPaymentsByReferenceNo = mSAFConnect.GetUserOption(mSAFConnect.userID, "VDVoucher", "CheckOnImportOnlyRefNo")
        mImportPrepayments = mSAFConnect.GetUserOption(mSAFConnect.userID, "VDVoucher", "ImportPrepayments")
        ' Read without a user ID, so this option is taken at company level rather than per user.
        mImportToRegularInvoices = mSAFConnect.GetUserOption(Nothing, "VDVoucher", "ImportToRegularInvoices")

        ' Counts company-wide options (IDSAFUser IS NULL) whose name is EttemImp_ followed by the
        ' chosen bank account's name and whose value is '0'.
        L = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM SAFUserOption" & Chr(13) & Chr(10) & _
            "WHERE Category=N'VDVoucher'" & Chr(13) & Chr(10) & _
            vbTab & "AND Name='EttemImp_'+(SELECT Name FROM GRBankAccount WHERE ID=" & CStr(mOwnerBAccID) & ") AND IDSAFUser IS NULL AND OptValue='0'", , , , SAFRecordSetType.saRecordsetReadOnly)
        If CInt(L("C")) > 0 Then mNoPrepaymentsInAccount = True
        L = Nothing

        If Not mCallback Is Nothing Then mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel)

        sDescription = ""
        sPartnerRegNo = ""
        sTerminalID = ""
        sAmount = ""
        sRowMark = ""
        sCompanyID = ""
        pField = ""
        L2 = Nothing
        sDocNo = ""
        sPartnerName = ""
        sPartnerID = ""

        ' The user ID suffix keeps different users' imports apart; the DROP runs under Resume Next
        ' because the table usually does not exist yet.
        mPaymentTable = "tmp_TFRow_" & CStr(mSAFConnect.userID)
        On Error Resume Next
        mSAFConnect.ExecuteSQL("DROP TABLE " & mPaymentTable)
        On Error GoTo Done
        ' RowMark holds I (invoice), O (order), C (contract) or empty; the later passes also
        ' select K (terminal) and M (cash). IDSDInvoice holds the matched document ID and is set
        ' to -1 once CreatePayments has consumed the row.
        mSAFConnect.ExecuteSQL("CREATE TABLE " & mPaymentTable & vbCrLf & " (RowID int, RowMark nvarCHAR(1), RowError nvarCHAR(127)" & _
                ", Ainetunnus nvarCHAR(4), Kirjetunnus nvarCHAR(1), OpLiik nvarCHAR(4), CD nvarCHAR(2)" & vbCrLf & _
                ", OmaKontonumber nvarCHAR(20), Valuuta nvarCHAR(3), Nimi nvarCHAR(70), Sisu nvarCHAR(255)" & vbCrLf & _
                ", VDate datetime, VDocNo nvarCHAR(127), VAmount money, ReferenceNo nvarCHAR(35)" & vbCrLf & _
                ", DocDate datetime, TerminalNo nvarCHAR(50), TerminalAmount money, IDGRCompany int, IDSDInvoice int, ICount int)")

        ' Go thru file and insert payments into temp table
        '--------------------------------------------
        For i = 0 To mCount
            ' Each "#7" header is read together with the fixed lines after it; all other lines are
            ' passed over by the loop.
            mTBRow = Trim(FileRows(i))
            ' Lines shorter than two characters cannot hold the "#7" marker and are skipped.
            If Len(mTBRow) < 2 Then GoTo NextRow
            ' Block layout relative to the header: +3 date as ddmmyyyy, +4 document number, +5
            ' reference, +6 amount in minor units, +7 partner name, +9 description, +11 currency
            ' and +13 partner ID. It matches the output of GenerateFileString.
            If Left(mTBRow, 2) = "#7" Then
                ' Day is characters 1-2, month 3-4 and year from 5 on. A date line that is not 8
                ' characters long leaves mVDate at the previous block's value.
                If Len(FileRows(i + 3)) = 8 Then mVDate = DateSerial(CInt(Mid(FileRows(i + 3), 5)), CInt(Mid(FileRows(i + 3), 3, 2)), CInt(Left(FileRows(i + 3), 2)))
                sDocNo = Trim(FileRows(i + 4))
                mRefNo = Trim(FileRows(i + 5))

                ' The value "12345" gives 123.45; a non-numeric amount line leaves mVAmount at the
                ' previous block's value.
                If IsNumeric(FileRows(i + 6)) Then mVAmount = CDec(FileRows(i + 6)) / 100

                sPartnerName = Trim(FileRows(i + 7))

                sDescription = Trim(FileRows(i + 9))
                sPartnerID = Trim(FileRows(i + 13))
                mCurrency = Trim(FileRows(i + 11))

                ' A block without a currency takes the base currency code valid on the payment
                ' date.
                If mCurrency = "" Then
                    mCurrency = BaseCurrencyCode(mSAFConnect, mVDate)
                End If

                ' A non-empty result marks the row as failed but it is still staged, so it appears
                ' in the report.
                RowErrors = CheckRowData()
                sRowMark = ""
                sAmount = ""
                sPartnerRegNo = ""
                ' Per-block defaults: pField stays the literal text NULL unless a document is
                ' matched, and sCompanyID stays NULL for every row.
                sTerminalID = "0"
                sCompanyID = "NULL"
                iInvoiceCount = 0
                pField = "NULL"

                ' Only error-free positive amounts are matched; zero and negative payments are
                ' staged with an empty RowMark and no document.
                If RowErrors = "" AndAlso mVAmount > 0 Then
                    sRowMark = "I"
                    ' Matches open invoices (DocState not 'F') with the same reference and exact
                    ' amount that are not already claimed in the staging table or paid by a
                    ' voucher row. VCount counts VDBank vouchers with the same reference, amount
                    ' and date, which are reported as duplicates.
                    L = mSAFConnect.Parent.InitObject("SELECT D.ID, (SELECT COUNT(*) FROM VDBank WHERE ReferenceNo='" & SQLReplace(mRefNo) & "' AND TotalAmount=" & SQLDouble(mVAmount) & " AND DocDate=" & SQLDate(mVDate) & ") AS VCount" & _
                        " FROM SDInvoice D WHERE D.RefType='SDInvoice' AND D.ReferenceNo='" & SQLReplace(mRefNo) & "' AND D.DocState<>'F' AND D.TotalAmount=" & SQLDouble(mVAmount) & " AND NOT EXISTS(SELECT * FROM " & mPaymentTable & " X WHERE D.ID=X.IDSDInvoice)" & _
                        " AND NOT EXISTS(SELECT * FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc) ORDER BY D.DocDate, D.APInvoice", , , , SAFRecordSetType.saRecordsetReadOnly)
                    ' With prepayments allowed, an order is tried when no invoice matched. When
                    ' joining by reference, any order with the reference qualifies regardless of
                    ' amount, as long as no open invoice carries that reference.
                    If L.EOF And mImportPrepayments Then
                        sRowMark = "O"
                        If mJoinPaymentsByReferenceNo Then
                            L = mSAFConnect.Parent.InitObject("SELECT D.ID, 0 AS VCount" & _
                                " FROM SDOrder D WHERE D.RefType='SDOrder' AND D.ReferenceNo='" & SQLReplace(mRefNo) & "'" & _
                                "  AND NOT EXISTS(SELECT * FROM VDBank WHERE ReferenceNo='" & SQLReplace(mRefNo) & "' AND TotalAmount=" & SQLDouble(mVAmount) & ")" & _
                                " AND NOT EXISTS(SELECT * FROM SDInvoice X WHERE X.ReferenceNo='" & SQLReplace(mRefNo) & "' AND X.DocState<>'F') AND NOT EXISTS(SELECT * FROM SDInvoice X WHERE D.ID=X.IDSDOrder) ORDER BY D.DocDate", , , , SAFRecordSetType.saRecordsetReadOnly)
                            ' No order either: the mark falls back to I, so the row is reported as
                            ' having no invoice unless the contract lookup below succeeds.
                            If L.EOF Then
                                sRowMark = "I"
                            End If
                        Else
                            L = mSAFConnect.Parent.InitObject("SELECT D.ID, 0 AS VCount" & _
                                " FROM SDOrder D WHERE D.RefType='SDOrder' AND D.ReferenceNo='" & SQLReplace(mRefNo) & "' AND D.TotalAmount=" & _
                                SQLDouble(mVAmount) & " AND NOT EXISTS(SELECT * FROM VDBank WHERE ReferenceNo='" & _
                                SQLReplace(mRefNo) & "' AND TotalAmount=" & SQLDouble(mVAmount) & ") AND NOT EXISTS(SELECT * FROM SDInvoice X WHERE D.ID=X.IDSDOrder) ORDER BY D.DocDate", , , , SAFRecordSetType.saRecordsetReadOnly)
                        End If
                    End If
                    ' Contracts are tried only when prepayments and reference joining are both on;
                    ' the newest contract is listed first.
                    If L.EOF And mImportPrepayments And mJoinPaymentsByReferenceNo Then
                        L = mSAFConnect.Parent.InitObject("SELECT D.ID, 0 AS VCount" & _
                        " FROM GDContract D WHERE D.ReferenceNo='" & SQLReplace(mRefNo) & "' " & _
                        " AND NOT EXISTS(SELECT * FROM VDBank WHERE ReferenceNo='" & SQLReplace(mRefNo) & "' AND TotalAmount=" & SQLDouble(mVAmount) & ")" & _
                        " AND NOT EXISTS(SELECT * FROM SDInvoice X WHERE X.ReferenceNo='" & SQLReplace(mRefNo) & "' AND X.DocState<>'F') ORDER BY D.DocDate DESC", , , , SAFRecordSetType.saRecordsetReadOnly)
                        If Not L.EOF Then
                            sRowMark = "C"
                        End If
                    End If
                    If L.EOF Then
                        RowErrors = UIStrings.SStr(UIStrings.safStrings.str_ErrNoInvoice) & mVAmount & "; " & mRefNo
                    ElseIf CInt(L("VCount")) > 0 Then
                        RowErrors = UIStrings.SStr(UIStrings.safStrings.str_ErrBankDocExists) & mVAmount & "; " & mRefNo
                    ElseIf L.Count > 1 Then
                        If sRowMark = "C" Then
                        ElseIf sRowMark = "O" Then
                            L2 = mSAFConnect.Parent.InitObject("SELECT D.IDPartner" & " FROM SDOrder D WHERE D.RefType='SDOrder' AND D.ReferenceNo='" & SQLReplace(mRefNo) & "' AND D.DocState<>'F' AND D.TotalAmount=" & SQLDouble(mVAmount) & " GROUP BY D.IDPartner", , , , SAFRecordSetType.saRecordsetReadOnly)
                        Else
                            L2 = mSAFConnect.Parent.InitObject("SELECT D.IDPartner" & " FROM SDInvoice D WHERE D.RefType='SDInvoice' AND D.ReferenceNo='" & SQLReplace(mRefNo) & "' AND D.DocState<>'F' AND NOT EXISTS(SELECT * FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc) AND D.TotalAmount=" & SQLDouble(mVAmount) & " Group BY D.IDPartner", , , , SAFRecordSetType.saRecordsetReadOnly)
                        End If
                        If sRowMark <> "C" AndAlso L2.Count > 1 Then
                            RowErrors = UIStrings.SStr(UIStrings.safStrings.str_ErrManyInvoices)
                        Else
                            L2 = Nothing
                            L.FirstRec()
                            ' Walks the candidates and stops at the first one with no voucher row
                            ' yet; bOK stays True only when every candidate is already paid, which
                            ' is reported as a duplicate payment.
                            While Not L.EOF
                                L2 = mSAFConnect.Parent.InitObject("SELECT ID FROM VDVoucherRow WHERE IDSourceDoc=" & CStr(L("ID")), , , , SAFRecordSetType.saRecordsetReadOnly)
                                If Not L2.EOF Then
                                    bOK = True
                                Else
                                    bOK = False
                                    Exit While
                                End If
                                L.NextRec()
                            End While

                            If bOK Then
                                RowErrors = UIStrings.SStr(UIStrings.safStrings.str_ErrBankDocExists) & mVAmount & "; " & mRefNo
                            End If
                            ' L is positioned on the first unpaid candidate, so its ID becomes the
                            ' row's matched document.
                            pField = CStr(L("ID"))
                        End If
                        L2 = Nothing
                    ElseIf mJoinPaymentsByReferenceNo And _
                        CStr(mSAFConnect.GetUserOption(mSAFConnect.userID, "VDVoucher", "OrderOnImport", "")) <> "" Then
                    Else
                        pField = CStr(L("ID"))
                    End If
                    L = Nothing
                End If
                ' Column mapping: the +7 line goes to Nimi, the +9 line to Sisu, and the +4 line
                ' to VDocNo. sCompanyID is always NULL here, so every staged row has IDGRCompany
                ' NULL, which the later "IDGRCompany IS NULL" filters depend on.
                mSAFConnect.ExecuteSQL("INSERT INTO " & mPaymentTable & _
                        "(RowID, RowMark, RowError, Ainetunnus, Kirjetunnus, OpLiik, CD, OmaKontonumber, Valuuta, Nimi, Sisu, VDate, VDocNo, VAmount, ReferenceNo, IDGRCompany, IDSDInvoice, ICount) VALUES (" & _
                        CStr(i) & ", N'" & sRowMark & "', N'" & SQLReplace(RowErrors) & "', N'', N'', '', N'', N'" & SQLReplace(mOwnerBAcc) & "', N'" & SQLReplace(mCurrency) & "', N'" & Replace(sPartnerName, "'", "''") & "', N'" & Replace(sDescription, "'", "''") & "', " & SQLDate(mVDate) & _
                        ", N'" & Replace(sDocNo, "'", "''") & "', " & SQLDouble(mVAmount) & ", N'" & SQLReplace(mRefNo) & "', " & sCompanyID & ", " & pField & ", " & CStr(iInvoiceCount) & ")")
            End If

NextRow:
        Next
        If Not mCallback Is Nothing Then mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel)

        ' Create terminal payments
        '--------------------------------------------------------------
        If bImportViaDB Then
            FileErrors = ""
            GoTo Processed
        End If

        If mProcessTerminalPayments Then
            If bTerminalRowError And Not mCallback Is Nothing Then mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.str_ErrTerminalRowFormat), SAFMsgBoxStyle.vbExclamation)
            ' Terminal rows are staged with RowMark K; the loop below lists their terminal numbers
            ' for the warning.
            L = mSAFConnect.Parent.InitObject("SELECT CD, VDocNo, TerminalNo, Sisu, DocDate, Valuuta, VDate, VAmount, TerminalAmount FROM " & _
                mPaymentTable & " WHERE IDGRCompany IS NULL AND RowMark='K'", , , , SAFRecordSetType.saRecordsetReadOnly)
            While Not L.EOF
                sErrText = If(Trim(sErrText) = "", "", sErrText & vbCrLf) & CStr(L("TerminalNo"))
                L.NextRec()
            End While
            If bImportViaDB Then
                L.FirstRec()
                While Not L.EOF
                    AddBankImportEntry(CType(L("DocDate"), Date), CType(L("VDocNo"), String), Trim(CStr(L("TerminalNo"))), "", CType(L("Sisu"), String), _
                        "", CType(L("VAmount"), Decimal), CType(L("Valuuta"), String), "", "K", CStr(L("CD")))
                    L.NextRec()
                End While
                L = Nothing
            Else
                ' Terminal rows without a company are listed by terminal number. An OK answer
                ' stops the import with FileErrors cleared, so no error file is written. Any other
                ' answer logs those rows and continues.
                If sErrText <> "" Then
                    FileErrors = UIStrings.SStr(UIStrings.safStrings.str_ErrTerminalMissing) & vbCrLf & vbCrLf & sErrText
                    If Not mCallback Is Nothing AndAlso mCallback.MsgBox(1, FileErrors, SAFMsgBoxStyle.vbOKCancel Or SAFMsgBoxStyle.vbExclamation) = SAFMsgBoxResult.vbOK Then
                        sErrText = ""
                        FileErrors = ""
                        L = Nothing
                        GoTo Done
                    Else
                        L.FirstRec()
                        While Not L.EOF
                            AddBankImportEntry(CType(L("DocDate"), Date), CType(L("VDocNo"), String), Trim(CStr(L("TerminalNo"))), "", CType(L("Sisu"), String), _
                                "", CType(L("VAmount"), Decimal), CType(L("Valuuta"), String), "", "K", CStr(L("CD")))
                            L.NextRec()
                        End While
                        L = Nothing
                    End If
                End If
                ' The terminal pass creates one voucher per company, currency and date group; its
                ' result string seeds the error text.
                sErrText = CreatePayments(True, False, sSourceDocNo, sExplanation)
            End If
        End If

        If Not mCallback Is Nothing Then mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel)
        If mProcessCashPayments Then
            ' Each later pass appends its result on a new line, so the combined text keeps one
            ' line per pass.
            sErrText = sErrText & If(sErrText = "", "", vbCrLf) & CreatePayments(False, True, sSourceDocNo, sExplanation)
        End If

        If mJoinPaymentsByReferenceNo AndAlso Not bImportViaDB Then
            ' The reference pass runs only when reference joining is on; it consumes rows by
            ' setting IDSDInvoice to -1 and RowError to OK!.
            sErrText = sErrText & If(sErrText = "", "", vbCrLf) & CreatePayments(False, False, sSourceDocNo, sExplanation)
        End If

        If Not mCallback Is Nothing Then mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel)

        ' Process other payments
        '--------------------------------------------------------------
        L = mSAFConnect.Parent.InitObject("SELECT RowID, RowMark, RowError, OpLiik, CD, VDocNo, Nimi, TerminalNo, Sisu, Valuuta, VDate" & _
            ", VAmount, IDSDInvoice, RowMark, OmaKontonumber, ReferenceNo FROM " & _
            mPaymentTable & " WHERE IDGRCompany IS NULL AND RowMark<>'K'", , , , SAFRecordSetType.saRecordsetReadOnly)
        With L
            While Not .EOF
                mVDate = CType(.Field("VDate"), Date)
                mVAmount = CType(.Field("VAmount"), Decimal)
                mOwnerBAcc = CType(.Field("OmaKontonumber"), String)
                mCurrency = CType(.Field("Valuuta"), String)
                mRefNo = CType(.Field("ReferenceNo"), String)
                mDocNo = CType(.Field("VDocNo"), String)
                mDescr = CType(.Field("Sisu"), String)

                If bImportViaDB Then
                    AddBankImportEntry(mVDate, mDocNo, CStr(.Field("Nimi")), "-", mDescr, mRefNo, mVAmount, mCurrency, _
                        CStr(.Field("RowError")), CStr(.Field("OpLiik")), CStr(.Field("CD")))
                Else
                    ' Only error-free rows with a matched document get their own voucher; RowMark
                    ' O makes the source an order and C a contract.
                    If Trim(CStr(.Field("RowError"))) = "" AndAlso CInt(.Field("IDSDInvoice")) <> 0 Then
                        RowErrors = CreateVoucher(CInt(.Field("IDSDInvoice")), mVDate, mVAmount, mOwnerBAcc, mCurrency, mRefNo, mDocNo, mDescr, CStr(.Field("RowMark")) = "O", CStr(.Field("RowMark")) = "C", sSourceDocNo, sExplanation)
                    Else
                        RowErrors = Trim(CStr(.Field("RowError")))
                    End If

                    ' When no log file exists, failing rows are still passed to
                    ' AddBankImportEntry, which then only adds them to m_LogText.
                    If m_LogName = "" AndAlso RowErrors <> "" AndAlso RowErrors <> "OK!" Then AddBankImportEntry(mVDate, mDocNo, _
                        CStr(.Field("Nimi")), "-", mDescr, mRefNo, mVAmount, mCurrency, RowErrors, CStr(.Field("OpLiik")), CStr(.Field("CD")))
                End If
                ' Each row adds its message padded to column 90, then " - " and the trimmed header
                ' line. A 20-character message gets 70 spaces; Left(..., 89) caps the length, so
                ' longer messages still get one space.
                sErrText = If(Trim(sErrText) = "", "", sErrText & vbCrLf) & RowErrors & Space(90 - Len(Left(RowErrors, 89))) & " - " & Trim(FileRows(CInt(.Field("RowID"))))
                .NextRec()
            End While
        End With
        L = Nothing
        If Not mCallback Is Nothing Then
            mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel)
            mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel)
        End If

        FileErrors = sErrText
        ' Empty text means no non-terminal rows were staged at all, which is reported as no
        ' correct rows.
        If Trim(sErrText) = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.SAFNotifyEnableCancel, " ")
                mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.str_ErrNoCorrectRows), SAFMsgBoxStyle.vbOKOnly)
            End If
        Else
            ' When lines reached the log file, the log text replaces sErrText; otherwise the
            ' collected text goes to the .err file.
            If m_LogCount > 0 Then
                sErrText = m_LogText
                If bImportViaDB Then
                    f = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err", True)
                    f.Write(sErrText)
                    f.Close()
                End If
            Else
                ' The last three characters of the input name are replaced, so stmt.txt becomes
                ' stmt.err; the file is opened in append mode.
                f = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err", True)
                f.Write(vbCrLf & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & FileErrors & vbCrLf & Err.Description)
                f.Close()
            End If
            ' The message dialog is shown only for an interactive import with a callback.
            If Not mCallback Is Nothing AndAlso Not bImportViaDB AndAlso Not bNoUI Then
                mCallback.Notify(124, enuSAFNotifies.SAFNotifyEnableCancel, " ")
                mCallback.Notify(124, enuSAFNotifies.SAFNotifynone)
                fErr = New frmImpMessagesBase
                fErr.Messages = FileErrors
                fErr.ShowDialog()
                fErr.Dispose()
                fErr = Nothing
            End If
        End If
        ' Cleared so that Done does not write the same text to the .err file a second time.
        FileErrors = ""
' Import-via-DB reports every non-terminal row. A normal import reports only rows with IDSDInvoice
' still NULL: consumed rows hold -1 and matched rows hold their document ID.
Processed:
        If m_LogName <> "" Then
            If bImportViaDB Then
                L = mSAFConnect.Parent.InitObject("select T.CD, T.VDate as BookingDate, T.VDocNo as InstructionID, rtrim(T.Nimi) as PartnerName, N'' as PartnerIdentity, rtrim(T.Sisu) as [Explanation], rtrim(T.ReferenceNo) as Reference" & Chr(13) & Chr(10) & _
                    vbTab & ", T.VAmount as TranAmount, T.TerminalAmount, T.Valuuta as TranCurrency, rtrim(T.RowError) as ErrDescription" & Chr(13) & Chr(10) & _
                    "from " & mPaymentTable & " T with (nolock)" & Chr(13) & Chr(10) & _
                    "where T.IDGRCompany is null and RowMark<>N'K'", , , , SAFRecordSetType.saRecordsetReadOnly)
            Else
                L = mSAFConnect.Parent.InitObject("select T.CD, T.VDate as BookingDate, T.VDocNo as InstructionID, rtrim(T.Nimi) as PartnerName, N'' as PartnerIdentity, rtrim(T.Sisu) as [Explanation], rtrim(T.ReferenceNo) as Reference" & Chr(13) & Chr(10) & _
                    vbTab & ", T.VAmount as TranAmount, T.TerminalAmount, T.Valuuta as TranCurrency, rtrim(T.RowError) as ErrDescription" & Chr(13) & Chr(10) & _
                    "from " & mPaymentTable & " T with (nolock)" & Chr(13) & Chr(10) & _
                    "where T.IDSDInvoice is null and RowMark<>N'K'", , , , SAFRecordSetType.saRecordsetReadOnly)
            End If
            With L
                While Not .EOF
                    ' Columns: D for a negative amount, C otherwise, then date, document number,
                    ' partner, empty identity, explanation cut to 80 characters, reference,
                    ' amount, currency and error. Partner, reference and explanation have
                    ' semicolons turned into commas.
                    pField = If(CDec(.Field("TranAmount")) < 0, "; D", "; C") _
                        & "; " & CStr(.Field("BookingDate")) _
                        & "; " & Trim(CStr(.Field("InstructionID"))) _
                        & "; " & Trim(Replace(CStr(.Field("PartnerName")), ";", ",")) _
                        & "; " & Trim(Replace(CStr(.Field("PartnerIdentity")), ";", ",")) _
                        & "; " & Replace(Left(CStr(.Field("Explanation")), 80), ";", ",") _
                        & "; " & Trim(Replace(CStr(.Field("Reference")), ";", ",")) _
                        & "; " & Format(If(CDec(.Field("TranAmount")) < 0, -1, 1) * If(CDec(.Field("TerminalAmount")) = 0, CDec(.Field("TranAmount")), CDec(.Field("TerminalAmount"))), "Fixed") _
                        & "; " & CStr(.Field("TranCurrency")) _
                        & If(Len(Trim(CStr(.Field("ErrDescription")))) > 0, "; " & Trim(CStr(.Field("ErrDescription"))), "")

                    AddLogEntry(pField)
                    .NextRec()
                End While
            End With
            L = Nothing
        End If

        ' Reached only after a full run, so callers can tell completion (True) from an early exit
        ' (Nothing).
        ImportData = True
Done:
        ' Done is the target of every early exit and of On Error; the error text must be read
        ' before On Error Resume Next clears it.
        mErrDescr = Err.Description
        On Error Resume Next
        ' Any pending FileErrors or runtime error is appended to the .err file and shown as an
        ' exclamation message box.
        If FileErrors <> "" OrElse mErrDescr <> "" Then
            f = New StreamWriter(Left(FileName, Len(FileName) - 3) & "err", True)
            f.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & FileErrors & vbCrLf & mErrDescr)
            f.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.SAFNotifyEnableCancel, " ")
                mCallback.MsgBox(124, FileErrors & vbCrLf & mErrDescr, SAFMsgBoxStyle.vbExclamation)
            End If
        End If

        Err.Clear()

    End Function

    ''' <summary>
    ''' Returns the first failing check in this order: empty reference, date before the locked BANK
    ''' date, zero amount, missing currency; an empty result means the row passed.
    ''' </summary>
    Private Function CheckRowData() As String
        CheckRowData = ""
        If mRefNo = "" Then
            CheckRowData = UIStrings.SStr(UIStrings.safStrings.str_ErrRefNoEmpty)
        ElseIf mVDate < DateTime.FromOADate(CDbl(mSAFConnect.GetOption(, "DateFixed", "BANK"))) Then
            CheckRowData = UIStrings.SStr(UIStrings.safStrings.str_ErrVoucherDate)
        ElseIf mVAmount = 0 Then
            CheckRowData = UIStrings.SStr(UIStrings.safStrings.str_ErrAmountIsEmpty)
        ElseIf mCurrency = "" Then
            CheckRowData = UIStrings.SStr(UIStrings.safStrings.str_ErrCurrencyMissing)
        End If
    End Function

    ''' <summary>
    ''' Slices one fixed-width field from mTBRow with the positions from LoadTHFileFormat; an error
    ''' from Mid, as with position 0 for thFirst, jumps to Skip and returns Nothing.
    ''' </summary>
    Private Function GetTHField(ByVal FieldIndex As thFields) As String
        On Error GoTo Skip
        GetTHField = Trim(Mid(mTBRow, THFPos(FieldIndex), THFLen(FieldIndex)))
Skip:
    End Function

    ''' <summary>
    ''' Creates one VDBank voucher for one matched invoice, order or contract and returns "OK!", a
    ''' validation text or an error description. It reads the source document, resolves currency,
    ''' rate and owner account, saves the header, inserts the voucher rows and runs AfterUpdate.
    ''' </summary>
    Function CreateVoucher(ByVal SourceID As Long, ByVal VDate As Date, ByVal VAmount As Decimal, ByVal OwnerBAcc As String, _
        ByVal CurrencyCode As String, ByVal RefNo As String, ByVal DocNo As String, ByVal Descr As String _
        , Optional ByVal SourceIsOrder As Boolean = False, Optional ByVal SourceIsContract As Boolean = False _
        , Optional ByVal SourceDocNo As String = "", Optional ByVal Explanation As String = "") As String
        Dim VRate As Double
        Dim ApproxProfitAccountID As String, ApproxLossAccountID As String
        Dim VCurrencyID As Integer, VID As Integer
        Dim sLine As String = ""
        Dim FromCur As ISAFObject, VBAcc As ISAFObject, BRAcc As ISAFObject
        Dim ParamsPosting As ISAFParams
        Dim L As ISAFObject
        Dim BAccount As Integer
        Dim UseRowsFromSourceDoc As Boolean, VRowsFromSourceDoc As Boolean
        Dim sPField2 As String = ""
        Dim sPField3 As String = ""
        Dim ShareTaxByRows As Boolean
        ApproxProfitAccountID = ""
        ApproxLossAccountID = ""

        On Error GoTo Message

        ' RegistersFromSourceDoc copies project, department, store, worker and register columns
        ' from the source into header and rows; RowsFromSourceDoc splits an invoice payment into
        ' tax and article rows.
        UseRowsFromSourceDoc = mSAFConnect.GetUserOption(, "VDVoucher", "RegistersFromSourceDoc")
        VRowsFromSourceDoc = mSAFConnect.GetUserOption(mSAFConnect.userID, "VDVoucher", "RowsFromSourceDoc")
        ShareTaxByRows = mSAFConnect.GetUserOption(, "VDVoucher", "ShareTaxByRows")

        ' Profit and loss articles become SQL literals, NULL when unset; they are used only for
        ' the rounding-difference row of the RowsFromSourceDoc branch.
        If CInt(mSAFConnect.GetUserOption(, "Default_GRArticle", "ApproximationProfit")) = 0 Then
            ApproxProfitAccountID = "NULL"
        Else
            ApproxProfitAccountID = CStr(mSAFConnect.GetUserOption(, "Default_GRArticle", "ApproximationProfit"))
        End If
        If CInt(mSAFConnect.GetUserOption(, "Default_GRArticle", "ApproximationLoss")) = 0 Then
            ApproxLossAccountID = "NULL"
        Else
            ApproxLossAccountID = CStr(mSAFConnect.GetUserOption(, "Default_GRArticle", "ApproximationLoss"))
        End If

        ' sLine lists the target columns; sPField2 reads them from the document header D, while
        ' sPField3 reads them from invoice rows R except IDWorker, which still comes from D.
        If UseRowsFromSourceDoc Then
            sLine = ", IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3" & _
                ", IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
            sPField2 = ", D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDWorker, D.IDGARegister1" & _
                ", D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1" & _
                ", D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5"
            sPField3 = ", R.IDGRProject, R.IDGRDepartment, R.IDDRStore, D.IDWorker, R.IDGARegister1" & _
                ", R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1" & _
                ", R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5"
        End If

        If SourceIsOrder Then
            ' With prepayments switched off for the account, an order or contract is refused by
            ' jumping to Message with no error, so the function returns an empty string.
            If mNoPrepaymentsInAccount Then GoTo Message
            L = mSAFConnect.Parent.InitObject("SELECT D.ID, D.IDGDContract, D.IDOwner, D.IDBRAccount, D.IDPartner, D.PartnerName" & _
                ", D.PartnerAddr" & sPField2 & _
                " FROM SDOrder D WHERE D.ID=" & SourceID & " ORDER BY D.DocDate", , , , SAFRecordSetType.ADODB)
        ElseIf SourceIsContract Then
            If mNoPrepaymentsInAccount Then GoTo Message
            L = mSAFConnect.Parent.InitObject("SELECT D.ID, D.ID as IDGDContract, D.IDOwner, D.IDBRAccount, D.IDPartner, D.PayerName as PartnerName" & _
                ", '' as PartnerAddr" & sPField2 & _
                " FROM GDContract D WHERE D.ID=" & SourceID & " ORDER BY D.DocDate", , , , SAFRecordSetType.saRecordsetReadOnly)
        Else
            L = mSAFConnect.Parent.InitObject("SELECT D.ID, D.IDGDContract AS IDGDContract, D.IDOwner AS IDOwner, D.IDBRAccount, D.IDPartner AS IDPartner, D.PartnerName AS PartnerName, D.PartnerAddr AS PartnerAddr" & _
                sPField2 & _
                " FROM SDInvoice D WHERE D.ID=" & SourceID & " ORDER BY D.DocDate", , , , SAFRecordSetType.saRecordsetReadOnly)
        End If
        ' Resume Next covers a currency code missing from gCurIDColl: Item then throws and
        ' VCurrencyID stays 0, which sends the code to the GRCurrency lookup and caches the
        ' result.
        On Error Resume Next
        BAccount = mOwnerBAccID
        VCurrencyID = gCurIDColl.Item(CurrencyCode)
        On Error GoTo Message
        If VCurrencyID = 0 Then
            FromCur = mSAFConnect.Parent.InitObject("SELECT ID FROM GRCurrency WHERE Code='" & _
                SQLReplace(CurrencyCode) & "'", , , , SAFRecordSetType.saRecordsetReadOnly)
            If FromCur.EOF Then
                CreateVoucher = UIStrings.SStr(UIStrings.safStrings.str_ErrInsertRecord)
                GoTo Message
            Else
                VCurrencyID = CInt(FromCur("ID"))
                gCurIDColl.Add(CurrencyCode, CInt(FromCur("id")))
            End If
        End If

        ' A foreign currency uses the GRCurValue rate of the payment date, else FixedRate when
        ' DivThreshold is 0, else returns the missing-rate error; VRate stays 0 if the currency
        ' row itself is not found.
        If VCurrencyID <> mBaseCurrencyID Then
            FromCur = mSAFConnect.Parent.InitObject("SELECT C.FixedRate, C.DivThreshold, V.ConversionRate" & _
                vbCrLf & "FROM GRCurrency C" & _
                    vbCrLf & "   LEFT JOIN (SELECT IDGRCurrency, ConversionRate FROM GRCurValue WHERE ChangeDate=" & SQLDate(VDate) & ") V ON C.ID=V.IDGRCurrency" & _
                vbCrLf & "WHERE C.ID=" & CStr(VCurrencyID), , , , SAFRecordSetType.saRecordsetReadOnly)
            If Not FromCur.EOF Then
                If CDec(FromCur("ConversionRate")) <> 0 Then
                    VRate = CType(FromCur("ConversionRate"), Decimal)
                ElseIf ((CDec(FromCur("FixedRate")) <> 0) And (CDec(FromCur("DivThresHold")) = 0)) Then
                    VRate = CType(FromCur("FixedRate"), Decimal)
                Else
                    CreateVoucher = UIStrings.SStr(UIStrings.safStrings.str_ErrRateMissing)
                    GoTo Message
                End If
            End If
            FromCur = Nothing
        End If

        ' Only when no owner account is known: the account number is searched for the currency or
        ' no currency. A single match owned by the source's IDOwner is used, none creates one
        ' through AddBankAccount, and anything else is an insert error.
        If BAccount = 0 Then
            BRAcc = mSAFConnect.Parent.InitObject("SELECT ID, IDGRCompany, IDBRAccount" & Chr(13) & Chr(10) & _
                "FROM GRBankAccount" & Chr(13) & Chr(10) & _
                "WHERE BankAccNo='" & SQLReplace(OwnerBAcc) & "' AND (IDGRCurrency=" & CStr(VCurrencyID) & " OR IDGRCurrency IS NULL)", , , , SAFRecordSetType.saRecordsetReadOnly)
            If BRAcc.EOF Then
                BAccount = AddBankAccount(OwnerBAcc, CInt(L("IDOwner")), gOwnerBank)
                If BAccount = 0 Then
                    CreateVoucher = UIStrings.SStr(UIStrings.safStrings.str_ErrInsertRecord)
                    GoTo Message
                End If
            Else
                If BRAcc.Count = 1 And CInt(BRAcc("IDGRCompany")) = CInt(L("IDOwner")) Then
                    BAccount = CInt(BRAcc("ID"))
                    mAccountID = CInt(BRAcc("IDBRAccount"))
                Else
                    CreateVoucher = UIStrings.SStr(UIStrings.safStrings.str_ErrInsertRecord)
                    GoTo Message
                End If
            End If
        End If

        ' The filter 0=1 opens an empty VDBank set for adding; logging is disabled while the
        ' header is saved and enabled again afterwards.
        VBAcc = mSAFConnect.Parent.InitObject("VDBank", , "0=1", , SAFRecordSetType.ADODB)
        With VBAcc
            .Execute("DisableLogging")
            .AddNew()
            .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
            .Field("IDSAFUser") = mSAFConnect.userID
            .Field("IDGRDocType") = mVTypeID
            .Field("IDGRDocSeries") = mVSeriesID
            .Field("DocDate") = VDate
            .Field("DealDate") = VDate
            .Field("IsOutGo") = False
            .Field("DocName") = "VDBank"
            .Field("ReferenceNo") = Trim(RefNo)
            .Field("SourceDocNo") = Trim(DocNo)
            ' The rate is written only for foreign currency; for the base currency the field stays
            ' as the new record gives it.
            If VCurrencyID <> mBaseCurrencyID Then .Field("ExchangeRate") = VRate
            .Field("IDOwnerBAcc") = BAccount
            .Field("IDGRCurrency") = VCurrencyID
            .Field("IDPartner") = L.Field("IDPartner")
            .Field("PartnerName") = L.Field("PartnerName")
            .Field("PartnerAddr") = L.Field("PartnerAddr")
            .Field("IDGDContract") = L.Field("IDGDContract")
            If CBool(mSAFConnect.GetUserOption(mSAFConnect.userID, "VDVoucher", "FillBRAccount")) And mAccountID <> 0 Then
                .Field("IDBRAccount") = mAccountID
            End If
            If UseRowsFromSourceDoc Then
                .Field("IDGRProject") = L.Field("IDGRProject")
                .Field("IDGRDepartment") = L.Field("IDGRDepartment")
                .Field("IDDRStore") = L.Field("IDDRStore")
                .Field("IDWorker") = L.Field("IDWorker")
                .Field("IDGARegister1") = L.Field("IDGARegister1")
                .Field("IDGARegister2") = L.Field("IDGARegister2")
                .Field("IDGARegister3") = L.Field("IDGARegister3")
                .Field("IDGARegister4") = L.Field("IDGARegister4")
                .Field("IDGARegister5") = L.Field("IDGARegister5")
                .Field("IDGBRegister1") = L.Field("IDGBRegister1")
                .Field("IDGBRegister2") = L.Field("IDGBRegister2")
                .Field("IDGBRegister3") = L.Field("IDGBRegister3")
                .Field("IDGBRegister4") = L.Field("IDGBRegister4")
                .Field("IDGBRegister5") = L.Field("IDGBRegister5")
            End If
            .Field("Explanation") = Trim(Descr)
            ' Non-empty SourceDocNo and Explanation override the values taken from the payment.
            If SourceDocNo <> "" Then .Field("SourceDocNo") = Trim(SourceDocNo)
            If Explanation <> "" Then .Field("Explanation") = Explanation
            .Update()
            ' The new ID is read after Update; an invalid record returns the text stored in
            ' Attributes(37) instead of "OK!".
            VID = .Field("ID")
            If Not .IsValid Then
                CreateVoucher = CStr(.Attributes(37))
                GoTo Message
            Else
                ' Only audit level 8 for VDBank documents writes a log entry for the new voucher.
                If mSAFConnect.GetAudit(, "Document", "VDBank") = 8 Then
                    mSAFConnect.WriteLog(1, "VDBank", VID, "VDBank Added ID:" & CStr(VID) & vbCrLf & "From: Telebank")
                End If
            End If
            .Execute("EnableLogging")
        End With

        ' Orders and contracts get one row for the full amount whose IDSourceDoc is the voucher
        ' itself, with partner and account taken from the source.
        If SourceIsOrder Then
            mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Amount, IDGRCurrency" & _
                ", IDGRCompany, IDBRAccount" & sLine & ") SELECT " & VID & ", " & VID & ", " & SQLDouble(VAmount) & ", " & _
                If(VCurrencyID = 0, "NULL", CStr(VCurrencyID)) & ", D.IDPartner, D.IDBRAccount" & sPField2 & _
                " FROM SDOrder D WHERE D.ID=" & CStr(L.Field("ID")))
        ElseIf SourceIsContract Then
            mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Amount, IDGRCurrency" & _
                ", IDGRCompany, IDBRAccount" & sLine & ") SELECT " & VID & ", " & VID & ", " & SQLDouble(VAmount) & ", " & _
                If(VCurrencyID = 0, "NULL", CStr(VCurrencyID)) & ", D.IDPartner, D.IDBRAccount" & sPField2 & _
                " FROM GDContract D WHERE D.ID=" & CStr(L.Field("ID")))
        ElseIf VRowsFromSourceDoc Then
            ' RowsFromSourceDoc writes the invoice's rounding difference first, only when nonzero,
            ' using the profit article for a positive difference and the loss article otherwise.
            mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IDGRCurrency, IDGRCompany, IDBRAccount, Amount" & Chr(13) & Chr(10) & _
                ", IDGRArticle" & Chr(13) & Chr(10) & _
                sLine & ")" & Chr(13) & Chr(10) & _
                "SELECT " & VID & ", D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount, D.ApproxDifference" & Chr(13) & Chr(10) & _
                If(ApproxProfitAccountID = "NULL" And ApproxLossAccountID = "NULL", ", NULL", ", case when D.ApproxDifference>0 then " & ApproxProfitAccountID & " else " & ApproxLossAccountID & " end") & Chr(13) & Chr(10) & _
                sPField2 & Chr(13) & Chr(10) & _
                "FROM SDInvoice D" & Chr(13) & Chr(10) & _
                "WHERE D.ID=" & CStr(L.Field("ID")) & " AND D.ApproxDifference<>0", 0)
            If ShareTaxByRows Then
                ' Each article group gets its net amount plus its share of the invoice tax: rows
                ' of 100 in an invoice of 400 with tax 80 give 100 + 100/400*80 = 120. Rows whose
                ' article has a master article are merged under the master with no invoice-row
                ' link.
                mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSDInvoiceRow, IDSourceDoc, IDGRCurrency, IDGRCompany, IDBRAccount, IDGRArticle, Amount" & Chr(13) & Chr(10) & _
                    sLine & ")" & Chr(13) & Chr(10) & _
                    "SELECT " & VID & ", case when A.IDMasterArticle is null then R.ID else NULL end, D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount" & Chr(13) & Chr(10) & _
                    "   , isnull(A.IDMasterArticle,A.ID)" & Chr(13) & Chr(10) & _
                    "   , SUM(R.Amount)+case when isnull(DR.Amount,0)=0 then 0 else SUM(R.Amount)/DR.Amount*DT.Amount end" & Chr(13) & Chr(10) & _
                    sPField3 & Chr(13) & Chr(10) & _
                    "FROM SDInvoice D INNER JOIN SDInvoiceRow R ON D.ID=R.IDSDInvoice" & Chr(13) & Chr(10) & _
                    "   INNER JOIN (SELECT RR.IDSDInvoice AS DocID, SUM(RR.Amount) AS Amount FROM SDInvoiceRow RR GROUP BY RR.IDSDInvoice) DR ON DR.DocID=D.ID" & Chr(13) & Chr(10) & _
                    "   INNER JOIN (SELECT RR.IDGDocument AS DocID, SUM(RR.TaxAmount) AS Amount FROM GDTax RR GROUP BY RR.IDGDocument) DT ON DT.DocID=D.ID" & Chr(13) & Chr(10) & _
                    "   INNER JOIN GRArticle A ON A.ID=R.IDGRArticle" & Chr(13) & Chr(10) & _
                    "WHERE D.ID=" & CStr(L.Field("ID")) & " AND R.Amount<>0" & Chr(13) & Chr(10) & _
                    "GROUP BY case when A.IDMasterArticle is null then R.ID else NULL end, D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount" & Chr(13) & Chr(10) & _
                    "   , isnull(A.IDMasterArticle,A.ID), DR.Amount, DT.Amount" & Chr(13) & Chr(10) & _
                    sPField3)
            Else
                ' Without tax sharing, tax goes in separate rows, one per nonzero GDTax line with
                ' the tax class as article, followed by the net article rows below.
                mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IDGRCurrency, IDGRCompany, IDBRAccount, IDGRArticle, Amount" & _
                    sLine & ") SELECT " & VID & ", D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount, T.IDTaxClass, B.TaxAmount" & _
                    sPField2 & " FROM (SDInvoice D INNER JOIN GDTax B ON D.ID=B.IDGDocument) INNER JOIN GRTax T ON T.ID=B.IDGRTax WHERE D.ID=" & _
                    CStr(L.Field("ID")) & " AND B.TaxAmount<>0", 0)
                mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSDInvoiceRow, IDSourceDoc, IDGRCurrency, IDGRCompany, IDBRAccount, IDGRArticle, Amount" & Chr(13) & Chr(10) & _
                    sLine & ")" & Chr(13) & Chr(10) & _
                    "SELECT " & VID & ", case when A.IDMasterArticle is null then R.ID else NULL end, D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount" & Chr(13) & Chr(10) & _
                    "   , isnull(A.IDMasterArticle,A.ID)" & Chr(13) & Chr(10) & _
                    "   , SUM(R.Amount)" & Chr(13) & Chr(10) & _
                    sPField3 & Chr(13) & Chr(10) & _
                    "FROM SDInvoice D INNER JOIN SDInvoiceRow R ON D.ID=R.IDSDInvoice" & Chr(13) & Chr(10) & _
                    "   INNER JOIN GRArticle A ON A.ID=R.IDGRArticle" & Chr(13) & Chr(10) & _
                    "WHERE D.ID=" & CStr(L.Field("ID")) & " AND R.Amount<>0" & Chr(13) & Chr(10) & _
                    "GROUP BY case when A.IDMasterArticle is null then R.ID else NULL end, D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount" & Chr(13) & Chr(10) & _
                    "   , isnull(A.IDMasterArticle,A.ID)" & Chr(13) & Chr(10) & _
                    sPField3)
            End If
        Else
            ' The plain case is a single row for the paid amount linked to the invoice, with the
            ' invoice's partner and account.
            mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Amount, IDGRCurrency" & _
                ", IDGRCompany, IDBRAccount" & sLine & ") SELECT " & VID & ", D.ID, " & _
                SQLDouble(VAmount) & ", " & If(VCurrencyID = 0, "NULL", CStr(VCurrencyID)) & ", D.IDPartner, D.IDBRAccount" & sPField2 & _
                " FROM SDInvoice D WHERE D.ID=" & CStr(L.Field("ID")))
        End If

        ParamsPosting = mSAFConnect.Parent.newISAFParams
        ParamsValue(ParamsPosting, "ID", "1") = VID
        ' AfterUpdate is run with the new voucher ID once all rows exist, so the voucher is
        ' processed together with its rows.
        VBAcc.Execute("AfterUpdate", ParamsPosting)
        CreateVoucher = "OK!"
Message:
        ' A runtime error replaces any earlier result with its description; a deliberate jump
        ' without an error keeps the result set before it.
        If Err.Number <> 0 Then CreateVoucher = Err.Description
        FromCur = Nothing
        L = Nothing
        VBAcc = Nothing
        ParamsPosting = Nothing
    End Function

    Function CreatePayments(Optional ByVal CreateTerminalPayments As Boolean = False, Optional ByVal CreateCashPayments As Boolean = False, Optional ByVal SourceDocNo As String = "", Optional ByVal Explanation As String = "") As String
        Dim InvoiceRest As Decimal
        Dim InvoiceDate As Date
        Dim CurrencyFactor As Double
        Dim InvoiceAmount As Decimal, RP As Decimal
        Dim VBaseCurrencyID As Integer
        Dim bDisablePrepayments As Boolean
        Dim ApproxDiff As Decimal
        Dim VRate As Double
        Dim VID As Integer
        Dim sByDate As String
        Dim iPass As Integer
        Dim sLine As String
        Dim bSameInvoice As Boolean
        Dim r As ISAFObject, L As ISAFObject
        Dim Inv As ISAFObject = Nothing
        sLine = ""
        Dim Chk As ISAFObject, VBAcc As ISAFObject
        Dim sTempTable As String
        Dim ParamsPosting As ISAFParams
        Dim sLongOrder As String, sOrder As String
        Dim RegularCur As Integer
        Dim UseRowsFromSourceDoc As Boolean
        Dim sPField1 As String = ""
        Dim TerminalAmount As Decimal
        Dim sSourceInvoices As String = ""
        Dim VPaymentAmount As Decimal
        iPass = 0
        sByDate = ""
        sOrder = ""
        sLongOrder = ""
        sTempTable = ""

        On Error GoTo Message
        ' RefCurrency is a second currency accepted for invoices next to the base currency; 0
        ' means none.
        VBaseCurrencyID = mSAFConnect.GetOption(, "GRCurrency", "BaseCurrency")
        RegularCur = mSAFConnect.GetOption(, "GRCurrency", "RefCurrency")
        UseRowsFromSourceDoc = mSAFConnect.GetUserOption(, "VDVoucher", "RegistersFromSourceDoc")
        bDisablePrepayments = mSAFConnect.GetUserOption(, "VDVoucher", "DisablePrepayments")
        sByDate = CStr(mSAFConnect.GetUserOption(mSAFConnect.userID, "VDVoucher", "ImportByDate", ""))
        sOrder = CStr(mSAFConnect.GetUserOption(mSAFConnect.userID, "VDVoucher", "OrderOnImport", ""))
        ' ImportByDate picks the sort date, PromptDate or DocDate; OrderOnImport can put overdue
        ' or penalty invoices in front of it.
        If sByDate = "PromptDate" Then
            sLongOrder = "PromptDate"
        Else
            sLongOrder = "DocDate"
        End If
        ' DebtInvPenalty lists overdue non-penalty invoices first, then non-penalty before penalty
        ' invoices, then by date. The zero-date comparison keeps invoices with no prompt date out
        ' of the overdue group.
        If sOrder = "DebtInvPenalty" Then
            sLongOrder = " ORDER BY case when (PaidAmount2>0 OR TotalAmount>PaidAmount2) and PenaltyInvoice=0 and PromptDate>cast('1899-12-30T00:00:00' as datetime) and PromptDate<VDate then 0 else 1 end, PenaltyInvoice, " & sLongOrder
        ElseIf sOrder = "DebtPenaltyInv" Then
            sLongOrder = " ORDER BY case when (PaidAmount2>0 OR TotalAmount>PaidAmount2) and PenaltyInvoice=0 and PromptDate>cast('1899-12-30T00:00:00' as datetime) and PromptDate<VDate then 0 else 1 end, PenaltyInvoice DESC, " & sLongOrder
        ElseIf sOrder = "PenaltyDebtInv" Then
            sLongOrder = " ORDER BY PenaltyInvoice DESC, case when (PaidAmount2>0 OR TotalAmount>PaidAmount2) and PromptDate>cast('1899-12-30T00:00:00' as datetime) and PromptDate<VDate then 0 else 1 end, " & sLongOrder
        Else
            sLongOrder = " ORDER BY " & sLongOrder
        End If
        ' The per-user temp table exists only when an order option is set; it holds the invoice
        ' figures the ORDER BY expressions need.
        If sOrder <> "" Then
            sTempTable = "tmpCreatePayments_" & CStr(mSAFConnect.userID)
            On Error Resume Next
            mSAFConnect.ExecuteSQL("DROP TABLE " & sTempTable)
            On Error GoTo Message
            mSAFConnect.ExecuteSQL("CREATE TABLE " & sTempTable & "(ID int, DocDate datetime, PromptDate datetime, VDate datetime, IDGRCurrency int" & vbCrLf & _
               "   , TotalAmount money, PaidAmount money, PaidAmount2 money, PenaltyInvoice int)")
        End If
        If UseRowsFromSourceDoc Then
            sLine = ", IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3" & _
                ", IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
            sPField1 = ", D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDWorker, D.IDGARegister1" & _
                ", D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1" & _
                ", D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5"
        End If

        ' One empty VDBank set is reused for every voucher this call creates.
        VBAcc = mSAFConnect.Parent.InitObject("VDBank", , "0=1", , SAFRecordSetType.ADODB)

        ' At most two passes. A second pass runs only when the first linked invoices through
        ' distribution, because that clears other rows pre-assigned to those invoices and makes
        ' them eligible.
        Do
            If iPass > 1 Then
                CreatePayments = "OK!"
                GoTo Message
            End If
            iPass = iPass + 1

            If CreateTerminalPayments Or CreateCashPayments Then
                ' Terminal and cash groups need a company ID; the inner join with GRCompany drops
                ' staged rows without one.
                r = mSAFConnect.Parent.InitObject("SELECT T.IDGRCompany, T.VDate, MAX(T.ReferenceNo) AS ReferenceNo, MAX(T.VDocNo) AS DocNo, " & _
                    "T.Valuuta, CUR.ID AS IDGRCurrency, SUM(T.VAmount) AS Amount, SUM(T.TerminalAmount) AS TerminalAmount FROM (" & mPaymentTable & " T INNER JOIN GRCompany C ON C.ID=T.IDGRCompany)" & _
                    " LEFT JOIN GRCurrency CUR ON CUR.Code=T.Valuuta WHERE T.RowMark=" & If(CreateCashPayments, "'M'", "'K'") & _
                    " GROUP BY T.IDGRCompany, T.Valuuta, CUR.ID, C.Name, C.LocationAddr, T.VDate", , , , SAFRecordSetType.saRecordsetReadOnly)
            Else
                ' A reference group takes the smallest partner ID among open invoices with that
                ' reference, and only references with at least one open invoice are selected. ISum
                ' and PSum are added only when prepayments are disabled.
                r = mSAFConnect.Parent.InitObject("SELECT T.ReferenceNo, T.VDate, MAX(T.VDocNo) AS DocNo, " & _
                    "T.Valuuta, CUR.ID AS IDGRCurrency, (SELECT MIN(X.IDPartner) FROM SDInvoice X WHERE X.ReferenceNo=T.ReferenceNo AND X.DocState<>'F') AS IDGRCompany, '' AS PartnerName, '' AS PartnerAddr, SUM(T.VAmount) AS Amount, SUM(T.VAmount) AS TerminalAmount" & _
                    If(bDisablePrepayments Or mNoPrepaymentsInAccount, ", (SELECT SUM(X.TotalAmount) FROM SDInvoice X WHERE X.ReferenceNo=T.ReferenceNo AND X.DocState<>'F') AS ISum, (SELECT SUM(Y.DocAmount) FROM SDInvoice X INNER JOIN VDVoucherRow Y ON X.ID=Y.IDSourceDoc WHERE X.ReferenceNo=T.ReferenceNo AND X.DocState<>'F') AS PSum", "") & _
                    " FROM " & mPaymentTable & " T LEFT JOIN GRCurrency CUR ON CUR.Code=T.Valuuta" & _
                    " WHERE T.RowMark='I' AND T.ReferenceNo<>'' AND T.IDSDInvoice IS NULL AND (SELECT COUNT(*) FROM SDInvoice X WHERE X.ReferenceNo=T.ReferenceNo AND X.DocState<>'F')>0 GROUP BY T.IDGRCompany, T.ReferenceNo, T.Valuuta, CUR.ID, T.VDate", , , , SAFRecordSetType.saRecordsetReadOnly)
            End If
            With VBAcc
                While Not r.EOF

                    If (bDisablePrepayments Or mNoPrepaymentsInAccount) AndAlso Not (CreateTerminalPayments Or CreateCashPayments) Then
                        ' With prepayments disabled, or switched off for this bank account, a
                        ' reference group is skipped when it exceeds what is still unpaid on the
                        ' reference; only reference groups select ISum and PSum.
                        ' Example: invoices 300, already paid 100, payment 250 is skipped because
                        ' 250 > 200. No voucher is created for it.
                        If CDec(r.Field("Amount")) > CDec(r.Field("ISum")) - CDec(r.Field("PSum")) Then GoTo NextRegister
                    End If

                    .Execute("DisableLogging")
                    .AddNew()
                    .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                    .Field("IDSAFUser") = mSAFConnect.userID
                    ' Terminal payments use their own document type; every voucher uses the same
                    ' series.
                    If CreateTerminalPayments Then
                        .Field("IDGRDocType") = mTerminalDocTypeID
                    Else
                        .Field("IDGRDocType") = mVTypeID
                    End If
                    .Field("IDGRDocSeries") = mVSeriesID
                    .Field("IsOutGo") = False
                    .Field("DocName") = "VDBank"
                    .Field("DocDate") = r.Field("VDate")
                    .Field("DealDate") = r.Field("VDate")
                    .Field("ReferenceNo") = Trim(CStr(r.Field("ReferenceNo")))
                    .Field("SourceDocNo") = Trim(CStr(r.Field("DocNo")))
                    If SourceDocNo <> "" Then .Field("SourceDocNo") = Trim(SourceDocNo)
                    If Explanation <> "" Then .Field("Explanation") = Explanation
                    .Field("IDOwnerBAcc") = mOwnerBAccID
                    .Field("IDGRCurrency") = r.Field("IDGRCurrency")
                    .Field("IDPartner") = r.Field("IDGRCompany")

                    .Update()
                    VID = .Field("ID")
                    ' The rate is read back after saving, so it is whatever the voucher record
                    ' holds; it converts rows in other currencies below.
                    VRate = CType(.Field("ExchangeRate"), Decimal)
                    If Not .IsValid Then
                        CreatePayments = CStr(.Attributes(37))
                        GoTo Message
                    Else
                        If mSAFConnect.GetAudit(, "Document", "VDBank") = 8 Then
                            mSAFConnect.WriteLog(1, "VDBank", VID, "VDBank Added ID:" & CStr(VID) & vbCrLf & "From: Telebank")
                        End If
                    End If
                    InvoiceAmount = 0
                    TerminalAmount = 0
                    bSameInvoice = False
                    If CreateTerminalPayments Or CreateCashPayments Then
                        ' Terminal rows with a pre-assigned invoice come first (IDSDInvoice DESC),
                        ' then by document date.
                        L = mSAFConnect.Parent.InitObject("SELECT T.RowID, T.IDSDInvoice, T.DocDate, T.ReferenceNo, T.VDocNo, T.VAmount AS Amount" & _
                            ", T.TerminalAmount, T.Sisu FROM " & mPaymentTable & " T WHERE T.IDGRCompany=" & CStr(r.Field("IDGRCompany")) & _
                            " AND T.Valuuta='" & SQLReplace(CStr(r.Field("Valuuta"))) & "' AND T.VDate=" & SQLDate(r.Field("VDate")) & _
                            " AND T.RowMark=" & If(CreateCashPayments, "'M'", "'K'") & " ORDER BY T.IDSDInvoice DESC, T.DocDate", , , , SAFRecordSetType.saRecordsetReadOnly)
                    Else
                        ' Reference rows already consumed (IDSDInvoice -1) are excluded; rows
                        ' still pre-assigned are included and linked directly below.
                        L = mSAFConnect.Parent.InitObject("SELECT T.RowID, T.IDSDInvoice, T.DocDate, T.ReferenceNo, T.VDocNo, T.VAmount AS Amount" & _
                            ", T.VAmount AS TerminalAmount, T.Sisu FROM " & _
                            mPaymentTable & " T WHERE T.ReferenceNo='" & SQLReplace(CStr(r.Field("ReferenceNo"))) & "' AND T.Valuuta='" & SQLReplace(CStr(r.Field("Valuuta"))) & "' AND T.VDate=" & SQLDate(r.Field("VDate")) & _
                            " AND isnull(T.IDSDInvoice,0)<>-1" & _
                            " ORDER BY T.DocDate", , , , SAFRecordSetType.saRecordsetReadOnly)
                    End If
                    While Not L.EOF

                        ' Rows with no positive invoice ID are distributed over open invoices;
                        ' rows with one are linked straight to it.
                        If CInt(L("IDSDInvoice")) <= 0 Then
                            InvoiceAmount = InvoiceAmount + CDec(L("Amount"))
                            TerminalAmount = TerminalAmount + CDec(L("TerminalAmount"))

                            ' When the previous row left an invoice partly paid and has the same
                            ' document date, Inv and InvoiceRest are kept so this row continues on
                            ' that invoice.
                            If Not (bSameInvoice And CDate(L("DocDate")) = InvoiceDate) Then
                                InvoiceRest = 0
                                If CreateTerminalPayments Then
                                    ' Terminal rows pay invoices of the group's company dated on
                                    ' the row's document date.
                                    Inv = mSAFConnect.Parent.InitObject("SELECT D.ID, D.TotalAmount, D.IDGRCurrency, (SELECT SUM(X.DocAmount) FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc) AS PaidAmount FROM SDInvoice D WHERE D.DocDate=" & SQLDate(L("DocDate")) & " AND D.IDPartner=" & CStr(r.Field("IDGRCompany")) & " AND D.DocState<>'F'", , , , SAFRecordSetType.saRecordsetReadOnly)
                                ElseIf CreateCashPayments Then
                                    ' Cash rows get an empty invoice set, so their whole amount
                                    ' becomes the self-referencing row.
                                    Inv = mSAFConnect.Parent.InitObject("SELECT * FROM SDInvoice WHERE 1=0", , , , SAFRecordSetType.saRecordsetReadOnly)
                                Else
                                    If mImportToRegularInvoices Then
                                        ' ImportToRegularInvoices takes every open invoice with
                                        ' the reference not yet claimed in staging, with no
                                        ' currency filter, ordered by APInvoice.
                                        Inv = mSAFConnect.Parent.InitObject("SELECT D.ID, D.TotalAmount, D.IDGRCurrency, (SELECT SUM(X.DocAmount) FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc) AS PaidAmount FROM SDInvoice D WHERE D.ReferenceNo='" & SQLReplace(Trim(CType(r.Field("ReferenceNo"), String))) & "' AND D.DocState<>'F'" & " AND NOT exists(SELECT * FROM " & mPaymentTable & " X WHERE D.ID=X.IDSDInvoice) ORDER BY D.APInvoice", , , , SAFRecordSetType.saRecordsetReadOnly)
                                    Else
                                        If sOrder <> "" Then
                                            ' The temp table is refilled for each row: PaidAmount
                                            ' is the total paid and PaidAmount2 the part paid on
                                            ' vouchers dated on or before the prompt date.
                                            ' PenaltyInvoice is 1 when any invoice row has a
                                            ' penalty record.
                                            mSAFConnect.ExecuteSQL("DELETE FROM " & sTempTable, 0)
                                            mSAFConnect.ExecuteSQL("INSERT INTO " & sTempTable & "(ID, DocDate, PromptDate, VDate, IDGRCurrency, TotalAmount" & Chr(13) & Chr(10) & _
                                                "   , PaidAmount" & Chr(13) & Chr(10) & _
                                                "   , PaidAmount2" & Chr(13) & Chr(10) & _
                                                "   , PenaltyInvoice)" & Chr(13) & Chr(10) & _
                                                "SELECT D.ID, D.DocDate, D.PromptDate, " & SQLDate(r.Field("VDate")) & ", D.IDGRCurrency, D.TotalAmount" & Chr(13) & Chr(10) & _
                                                "   , isnull((SELECT SUM(X.DocAmount) FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc),0)" & Chr(13) & Chr(10) & _
                                                "   , isnull((SELECT SUM(X.DocAmount) FROM VDVoucherRow X INNER JOIN GDocument Y ON Y.ID=X.IDVDVoucher WHERE D.ID=X.IDSourceDoc AND D.PromptDate>=Y.DocDate),0)" & Chr(13) & Chr(10) & _
                                                "   , case when EXISTS(SELECT * FROM SDInvoiceRow X INNER JOIN SDInvoiceRowPenalty Y ON X.ID=Y.IDSDInvoiceRow WHERE D.ID=X.IDDoc) then 1 else 0 end" & Chr(13) & Chr(10) & _
                                                "FROM SDInvoice D" & Chr(13) & Chr(10) & _
                                                "WHERE D.ReferenceNo='" & SQLReplace(Trim(CType(r.Field("ReferenceNo"), String))) & "' AND D.DocState<>'F'" & Chr(13) & Chr(10) & _
                                                "   AND NOT exists(SELECT * FROM " & mPaymentTable & " X WHERE D.ID=X.IDSDInvoice)" & Chr(13) & Chr(10) & _
                                                "   AND ((D.IDGRCurrency=" & CStr(VBaseCurrencyID) & If(RegularCur = 0, "", " OR D.IDGRCurrency=" & CStr(RegularCur)) & ") OR D.IDGRCurrency=" & CStr(r.Field("IDGRCurrency")) & ")")
                                            Inv = mSAFConnect.Parent.InitObject("SELECT ID, TotalAmount, PaidAmount, IDGRCurrency FROM " & sTempTable & sLongOrder, , , , SAFRecordSetType.saRecordsetReadOnly)
                                        Else
                                            Inv = mSAFConnect.Parent.InitObject("SELECT D.ID, D.TotalAmount, D.IDGRCurrency, (SELECT SUM(X.DocAmount) FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc) AS PaidAmount FROM SDInvoice D WHERE D.ReferenceNo='" & SQLReplace(Trim(CType(r.Field("ReferenceNo"), String))) & "' AND D.DocState<>'F'" & _
                                                " AND ((D.IDGRCurrency=" & CStr(VBaseCurrencyID) & If(RegularCur = 0, "", " OR D.IDGRCurrency=" & CStr(RegularCur)) & ") OR D.IDGRCurrency=" & CStr(r.Field("IDGRCurrency")) & ")" _
                                                & " AND NOT exists(SELECT * FROM " & mPaymentTable & " X WHERE D.ID=X.IDSDInvoice)" & sLongOrder, , , , SAFRecordSetType.saRecordsetReadOnly)
                                        End If
                                    End If
                                End If
                            End If
                            ' Outside terminal mode the gross and net amounts are equal; in
                            ' terminal mode TerminalAmount is the gross card amount and
                            ' InvoiceAmount the amount received.
                            If Not CreateTerminalPayments Then
                                TerminalAmount = InvoiceAmount
                            End If
                            bSameInvoice = False
                            ' Invoices are consumed in order until they run out or the gross
                            ' amount is spent.
                            While Not (Inv.EOF Or TerminalAmount = 0)
                                If InvoiceRest = 0 Then
                                    ' A new invoice starts with its open balance, TotalAmount
                                    ' minus PaidAmount; a partly paid invoice keeps the rest left
                                    ' by the previous row.
                                    InvoiceRest = CDec(Inv("TotalAmount")) - CDec(Inv("PaidAmount"))
                                End If
                                ' The constant factor applies only when the payment currency code
                                ' is EUR and the invoice is in the base or regular currency that
                                ' differs from the payment currency; otherwise the factor is 1.
                                If CStr(r.Field("Valuuta")) = "EUR" And Not (CInt(r.Field("IDGRCurrency")) = CInt(Inv("IDGRCurrency"))) And (CInt(Inv("IDGRCurrency")) = VBaseCurrencyID Or CInt(Inv("IDGRCurrency")) = RegularCur) Then
                                    CurrencyFactor = 15.6466
                                Else
                                    CurrencyFactor = 1
                                End If
                                ' With factor 1 and an invoice rest of 300, a payment of 100 is
                                ' taken whole: the rest drops to 200 and bSameInvoice keeps this
                                ' invoice for the next row.
                                If CDbl(SAFServFunctions.Round(InvoiceRest / CurrencyFactor, 2)) > TerminalAmount Then
                                    InvoiceRest = InvoiceRest - CDec(SAFServFunctions.Round(TerminalAmount * CurrencyFactor, 2))
                                    VPaymentAmount = InvoiceAmount
                                    ApproxDiff = CDec(SAFServFunctions.Round(TerminalAmount * CurrencyFactor, 2)) - CDec(SAFServFunctions.Round(InvoiceAmount * CurrencyFactor, 2))
                                    InvoiceAmount = 0
                                    TerminalAmount = 0
                                    bSameInvoice = True
                                Else
                                    ' An exact match pays the whole received amount, and the gap
                                    ' between gross and net becomes the difference.
                                    If CDbl(SAFServFunctions.Round(InvoiceRest / CurrencyFactor, 2)) = TerminalAmount Then
                                        VPaymentAmount = InvoiceAmount
                                        ApproxDiff = TerminalAmount - InvoiceAmount
                                        InvoiceAmount = 0
                                    Else
                                        ' A payment larger than the rest pays the rest scaled by
                                        ' net over gross. Gross 100, net 98 and rest 50 give a
                                        ' payment of 49 and a difference of 1, leaving 49 received
                                        ' and 50 gross for the next invoice.
                                        VPaymentAmount = CDec(SAFServFunctions.Round(CDec(SAFServFunctions.Round(InvoiceRest / CurrencyFactor, 2)) * (CDec(L("Amount")) / CDec(L("TerminalAmount"))), 2))
                                        ApproxDiff = CDec(SAFServFunctions.Round(InvoiceRest / CurrencyFactor, 2)) - VPaymentAmount
                                        InvoiceAmount = InvoiceAmount - VPaymentAmount
                                    End If
                                    TerminalAmount = TerminalAmount - CDec(SAFServFunctions.Round(InvoiceRest / CurrencyFactor, 2))
                                    InvoiceRest = 0
                                End If
                                ' Rows are written only when there is a payment or a difference;
                                ' only terminal rows carry ApproxDifference.
                                If VPaymentAmount <> 0 Or ApproxDiff <> 0 Then
                                    If CreateTerminalPayments Then
                                        mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount, ApproxDifference" & _
                                            ", IDGRCurrency, IDGRCompany, IDBRAccount" & sLine & ") SELECT " & CStr(VID) & ", D.ID, '" & Replace(Trim(CType(L("Sisu"), String)), "'", "''") & _
                                            "', " & SQLDouble(VPaymentAmount) & ", " & SQLDouble(ApproxDiff) & ", " & CStr(r.Field("IDGRCurrency")) & ", " & CStr(r.Field("IDGRCompany")) & ", D.IDBRAccount" & _
                                            sPField1 & " FROM SDInvoice D WHERE D.ID=" & CStr(Inv("ID")), 0)
                                    Else
                                        mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount" & _
                                            ", IDGRCurrency, IDGRCompany, IDBRAccount" & sLine & ") SELECT " & CStr(VID) & ", D.ID, '" & Replace(Trim(CType(L("Sisu"), String)), "'", "''") & _
                                            "', " & SQLDouble(VPaymentAmount) & ", " & CStr(r.Field("IDGRCurrency")) & ", " & CStr(r.Field("IDGRCompany")) & ", D.IDBRAccount" & _
                                            sPField1 & " FROM SDInvoice D WHERE D.ID=" & CStr(Inv("ID")), 0)
                                        ' Reference mode records the invoice in sSourceInvoices
                                        ' and clears the pre-assignment of every staged row
                                        ' pointing at it, so those rows can be distributed in the
                                        ' next pass.
                                        sSourceInvoices = sSourceInvoices & "," & CStr(Inv("ID"))
                                        mSAFConnect.ExecuteSQL("UPDATE " & mPaymentTable & _
                                            " SET IDSDInvoice=NULL WHERE IDSDInvoice=" & _
                                            CStr(Inv("ID")), 0)
                                    End If
                                End If
                                ' A partly paid invoice stays current; otherwise the set moves on
                                ' to the next invoice.
                                If Not bSameInvoice Then
                                    Inv.NextRec()
                                End If
                            End While
                            If Not bSameInvoice Then
                                Inv = Nothing
                            End If
                            ' Whatever is not absorbed by invoices becomes a row whose IDSourceDoc
                            ' is the voucher itself. For terminal payments the fee gap goes to
                            ' ApproxDifference. A cash deposit always gets this row; a reference
                            ' payment only when prepayments are not disabled.
                            If InvoiceAmount <> 0 Then
                                If CreateTerminalPayments Then
                                    ' Terminal leftovers carry the remaining gross-net gap as
                                    ' ApproxDifference.
                                    mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount, ApproxDifference, IDGRCurrency, IDGRCompany) VALUES (" & _
                                        CStr(VID) & ", " & CStr(VID) & ", '" & Replace(Trim(CType(L("Sisu"), String)), "'", "''") & "', " & SQLDouble(InvoiceAmount) & ", " & _
                                        SQLDouble(TerminalAmount - InvoiceAmount) & ", " & CStr(r.Field("IDGRCurrency")) & ", " & CStr(r.Field("IDGRCompany")) & ")", 0)
                                ElseIf Not bDisablePrepayments Or CreateCashPayments Then
                                    mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount, IDGRCurrency, IDGRCompany) VALUES (" & _
                                        CStr(VID) & ", " & CStr(VID) & ", '" & Replace(Trim(CType(L("Sisu"), String)), "'", "''") & "', " & SQLDouble(TerminalAmount) & ", " & _
                                        CStr(r.Field("IDGRCurrency")) & ", " & CStr(r.Field("IDGRCompany")) & ")", 0)
                                End If
                                InvoiceAmount = 0
                                TerminalAmount = 0
                            End If
                        Else
                            If CreateTerminalPayments Then
                                ' A pre-assigned terminal row pays its invoice directly and books
                                ' the gross-net gap as ApproxDifference.
                                mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount, ApproxDifference" & _
                                    ", IDGRCurrency, IDGRCompany, IDBRAccount" & sLine & ") SELECT " & CStr(VID) & ", D.ID, '" & Replace(Trim(CType(L("Sisu"), String)), "'", "''") & _
                                    "', " & SQLDouble(L("Amount")) & ", " & SQLDouble(CDec(L("TerminalAmount")) - CDec(L("Amount"))) & ", " & CStr(r.Field("IDGRCurrency")) & ", " & CStr(r.Field("IDGRCompany")) & ", D.IDBRAccount" & _
                                    sPField1 & " FROM SDInvoice D WHERE D.ID=" & CStr(L("IDSDInvoice")), 0)
                            Else
                                If Not (CreateTerminalPayments Or CreateCashPayments) And Not (sSourceInvoices = "") Then
                                    ' The commas on both sides make the search exact: for the list
                                    ' ",12,45" the ID 4 is searched as ",4," and not found. A
                                    ' match skips to NextRow without linking or posting, because
                                    ' that invoice was already paid by distribution in this call.
                                    If InStr(1, sSourceInvoices & ",", "," & CStr(L("IDSDInvoice")) & ",") > 0 Then
                                        GoTo NextRow
                                    End If
                                End If
                                mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount" & _
                                    ", IDGRCurrency, IDGRCompany, IDBRAccount" & sLine & ") SELECT " & CStr(VID) & ", D.ID, '" & Replace(Trim(CType(L("Sisu"), String)), "'", "''") & _
                                    "', " & SQLDouble(L("Amount")) & ", " & CStr(r.Field("IDGRCurrency")) & ", " & CStr(r.Field("IDGRCompany")) & ", D.IDBRAccount" & _
                                    sPField1 & " FROM SDInvoice D WHERE D.ID=" & CStr(L("IDSDInvoice")), 0)

                                ' After a direct link, every staged row pointing at the same
                                ' invoice is released; this row itself is then marked consumed
                                ' below.
                                mSAFConnect.ExecuteSQL("UPDATE " & mPaymentTable & _
                                    " SET IDSDInvoice=NULL WHERE IDSDInvoice=" & _
                                    CStr(L("IDSDInvoice")), 0)
                            End If
                        End If

                        ' A consumed row is excluded from later row queries by the -1 check and
                        ' from the final report by its non-NULL IDSDInvoice.
                        mSAFConnect.ExecuteSQL("UPDATE " & mPaymentTable & " SET RowError='OK!', IDSDInvoice=-1" & _
                            " WHERE RowID=" & CStr(L("RowID")), 0)

                        ' Only rows in a foreign document currency whose DocAmount is still 0 need
                        ' conversion.
                        Chk = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM VDVoucherRow R INNER JOIN GDocument D ON D.ID=R.IDSourceDoc WHERE R.IDVDVoucher=" & _
                            CStr(VID) & " AND D.IDGRCurrency<>" & CStr(r.Field("IDGRCurrency")) & " AND R.DocAmount=0", , , , SAFRecordSetType.saRecordsetReadOnly)
                        If CInt(Chk("C")) > 0 Then
                            Chk = Nothing
                            Chk = mSAFConnect.Parent.InitObject("SELECT R.ID, R.Amount, R.ApproxDifference, R.PAmount, D.ExchangeRate, D.DealDate, V.IsOutgo, D.TotalAmount FROM (VDVoucherRow R INNER JOIN GDocument D ON D.ID=R.IDSourceDoc) INNER JOIN VDVoucher V ON V.ID=R.IDVDVoucher WHERE R.IDVDVoucher=" & _
                                CStr(VID) & " AND D.IDGRCurrency<>" & CStr(r.Field("IDGRCurrency")) & " AND R.DocAmount=0", , , , SAFRecordSetType.saRecordsetReadOnly)
                            While Not Chk.EOF
                                ' DocAmount is (Amount + ApproxDifference - PAmount) times the
                                ' voucher rate over the document rate, rounded to 2 places. With
                                ' 100, 0, 0 and rates 1.2 and 1.0 that gives 120.00.
                                RP = CDec(SAFServFunctions.Round((CDec(Chk.Field("Amount")) + CDec(Chk.Field("ApproxDifference")) - CDec(Chk.Field("pAmount"))) * VRate / CDec(Chk.Field("ExchangeRate")), 2))
                                ' When the voucher rate is higher and the result is within 0.08 of
                                ' the document total, the total is used: 120.00 against a total of
                                ' 120.05 becomes 120.05.
                                If VRate > CDec(Chk.Field("ExchangeRate")) And Math.Abs(RP - CDec(Chk.Field("TotalAmount"))) < 0.08 Then
                                    RP = CDec(Chk.Field("TotalAmount"))
                                End If
                                mSAFConnect.ExecuteSQL("UPDATE VDVoucherRow SET DocAmount=" & SQLDouble(RP) & " WHERE ID=" & CStr(Chk.Field("ID")), 0)
                                Chk.NextRec()
                            End While
                        End If
                        Chk = Nothing
                        ' AfterUpdate runs after every staged row, so a voucher built from several
                        ' rows is processed once per row with the rows added so far.
                        ParamsPosting = mSAFConnect.Parent.newISAFParams
                        ParamsValue(ParamsPosting, "ID", "1") = VID
                        .Execute("AfterUpdate", ParamsPosting)
                        ParamsPosting = Nothing

NextRow:
                        ' The document date of the row just handled becomes InvoiceDate, which the
                        ' next row compares against to decide whether to continue on the same
                        ' invoice.
                        InvoiceDate = CDate(L("DocDate"))
                        L.NextRec()
                    End While
                    L = Nothing

                    ' After all rows, the voucher's L_VDVoucher record gets the partner name and
                    ' address from GRCompany, matched through the voucher's IDPartner.
                    mSAFConnect.ExecuteSQL("update L" & Chr(13) & Chr(10) & _
                    "set PartnerName=C.Name, PartnerAddr=C.LocationAddr" & Chr(13) & Chr(10) & _
                    "from L_VDVoucher L, GDocument D, GRCompany C" & Chr(13) & Chr(10) & _
                    "where D.ID=L.IDRef AND C.ID=D.IDPartner AND D.ID=" & CStr(VID))

                    .Execute("EnableLogging")
' Skipped groups jump here before DisableLogging has run, so no logging switch is left open for
' them.
NextRegister:
                    r.NextRec()
                End While
            End With
            ' A non-empty list means invoices were consumed in this pass, so the list is reset and
            ' another pass runs; otherwise the loop ends.
            If sSourceInvoices <> "" Then
                sSourceInvoices = ""
            Else
                Exit Do
            End If
        Loop
        ' Drop temp table
        If sOrder <> "" Then mSAFConnect.ExecuteSQL("DROP TABLE " & sTempTable)
        ' "OK!" is overridden at Message by any runtime error description.
        CreatePayments = "OK!"
Message:
        If Err.Number <> 0 Then CreatePayments = Err.Description
        r = Nothing
    End Function

    ''' <summary>
    ''' Returns the ID of a new GRBankAccount for the account number and company, or 0 when saving
    ''' fails or an error occurs. The bank with the given code is created first when missing, using
    ''' the code as its name.
    ''' </summary>
    Private Function AddBankAccount(ByVal BankAccNo As String, ByVal IDGRCompany As Integer, ByVal BankCode As String) As Integer
        On Error GoTo Message
        Dim L As ISAFObject
        Dim VBAcc As ISAFObject
        L = mSAFConnect.Parent.InitObject("GRBank", , "Code='" & BankCode & "'", , SAFRecordSetType.ADODB)
        If L.EOF Then
            L = mSAFConnect.Parent.InitObject("GRBank", , "0=1", , SAFRecordSetType.ADODB)
            With L
                .AddNew()
                .Field("Code") = BankCode
                .Field("Name") = BankCode
                .Update()
                If Not .IsValid Then
                    GoTo Message
                End If
            End With
        End If

        ' The account number is used as code, name and BankAccNo of the new account.
        VBAcc = mSAFConnect.Parent.InitObject("GRBankAccount", , , , SAFRecordSetType.ADODB)
        With VBAcc
            .AddNew()
            .Field("Code") = BankAccNo
            .Field("Name") = BankAccNo
            .Field("BankAccNo") = BankAccNo
            .Field("IDGRCompany") = IDGRCompany
            .Update()
            If Not .IsValid Then
            Else
                AddBankAccount = .Field("ID")
            End If
        End With
Message:
        L = Nothing
        VBAcc = Nothing
    End Function

    ''' <summary>
    ''' Builds one payment block in the layout ImportData reads: the "#7" header, a fixed "13" line,
    ''' then one value per line. Amount is an integer in minor units, since the import divides it by
    ''' 100.
    ''' </summary>
    Function GenerateFileString(ByRef OpID As String, ByRef DocDate As String, ByRef DocNo As String, ByRef RefNo As String, ByRef Amount As Integer, ByRef Partner As String, ByRef PartnerAccount As String, ByRef Description As String, ByRef OpCode As String, ByRef mCurrency As String, ByRef PartnerBank As String, ByRef PartnerID As String, ByRef PayDate As String) As String
        On Error Resume Next
        GenerateFileString = "#7" & vbCrLf & _
                                "13" & vbCrLf & _
                                OpID & vbCrLf & _
                                DocDate & vbCrLf & _
                                DocNo & vbCrLf & _
                                RefNo & vbCrLf & _
                                CStr(Amount) & vbCrLf & _
                                Partner & vbCrLf & _
                                PartnerAccount & vbCrLf & _
                                Description & vbCrLf & _
                                OpCode & vbCrLf & _
                                mCurrency & vbCrLf & _
                                PartnerBank & vbCrLf & _
                                PartnerID & vbCrLf & _
                                PayDate
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a SQL string literal: it's becomes it''s.
    ''' </summary>
    Private Function SQLReplace(ByRef Value As String) As String
        On Error Resume Next
        SQLReplace = Replace(Value, "'", "''")
    End Function

    ''' <summary>
    ''' Formats one row as a semicolon line and passes it to AddLogEntry, returning whether it
    ''' reached the file. Ainetunnus and C_D are cut to 2 characters, the date is written dd.mm.yyyy
    ''' and the explanation is cut to 80 characters. A value of "-" for document number, company or
    ''' registration number leaves that column empty.
    ''' </summary>
    Function AddBankImportEntry(ByVal DocDate As Date, ByVal SourceDocNo As String, ByVal CompanyCode As String, _
        ByVal RegNo As String, ByVal Explanation As String, ByVal ReferenceNo As String, ByVal Amount As Decimal, _
        ByVal CurrencyCode As String, Optional ByVal ErrText As String = "", _
        Optional ByVal Ainetunnus As String = "", Optional ByVal C_D As String = "") As Boolean
        Dim sLine As String
        sLine = (If(Ainetunnus = "", "", Left(Ainetunnus, 2)) & "; " _
               & If(C_D = "", "", Left(C_D, 2)) & "; " _
               & VB6Helper.VB6Helper.Vb6Format(DocDate, "dd.mm.yyyy") & "; " _
               & If(SourceDocNo = "-", "; ", SourceDocNo & "; ") _
               & If(CompanyCode = "-", "; ", Replace(CompanyCode, ";", ",") & "; ") _
               & If(RegNo = "-", "; ", RegNo & "; ") _
               & Replace(Left(Explanation, 80), ";", ",") & "; " _
               & ReferenceNo & "; " _
               & VB6Helper.VB6Helper.Vb6Format(Amount, "Fixed") & ";" _
               & CurrencyCode _
               & If(Len(Trim(ErrText)) > 0, "; " & Trim(ErrText), ""))
        AddBankImportEntry = AddLogEntry(sLine)
    End Function

    ''' <summary>
    ''' Resets the log state and derives m_LogName from SourceName and Extension; any error leaves
    ''' m_LogName empty, so logging falls back to memory only.
    ''' </summary>
    Private Function CreateLogFile(ByRef SourceName As String, Optional ByVal Extension As String = ".errors.txt", Optional ByRef ReCreate As Boolean = True) As String
        On Error GoTo Message
        m_LogCount = 0
        m_LogText = ""
        m_LogName = ""
        ' A leading dot is added when missing, so "err" and ".err" give the same result.
        Extension = If(Left(Extension, 1) = ".", "", ".") & Extension
        Dim a As Short
        ' a is the length of the last dotted part including the dot: for ".errors.txt" the last
        ' dot is at position 8 of 11, so a = 4, the length of ".txt".
        a = Len(Extension) - InStrRev(Extension, ".") + 1
        If SourceName = "" Then
            ' With no source name, the log goes to the user's Documents folder, named by today's
            ' date as yyyymmdd plus the extension.
            m_LogName = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\" & VB6Helper.VB6Helper.Vb6Format(Today, "yyyymmdd") & Extension
        ElseIf Right(Extension, a) = Right(SourceName, a) Then
            m_LogName = Left(SourceName, Len(SourceName) - a) & Extension
            If m_LogName = SourceName Then m_LogName = SourceName & Extension
        Else
            m_LogName = SourceName & Extension
        End If
        ' ReCreate deletes an existing file, so each import starts its log empty.
        If ReCreate Then If System.IO.File.Exists(m_LogName) Then System.IO.File.Delete(m_LogName)
        CreateLogFile = m_LogName
        Exit Function
Message:
        m_LogName = ""
    End Function

    ''' <summary>
    ''' Always adds the entry to m_LogText, then appends it to the log file when one is set. It
    ''' returns True and increments m_LogCount only when the line was written.
    ''' </summary>
    Private Function AddLogEntry(ByRef LogEntry As String) As Boolean
        Dim oLogFile As System.IO.StreamWriter = Nothing
        Dim ex As Exception
        Dim ErrorLocation As Integer = 1
        m_LogText = m_LogText & LogEntry & vbCrLf
        ErrorLocation = 2
        If m_LogName <> "" Then
            ErrorLocation = 3
            Err.Clear()
            ErrorLocation = 4
            Try
                ErrorLocation = 5
                ' The file is opened in append mode for each entry and closed right after the
                ' write.
                oLogFile = New System.IO.StreamWriter(m_LogName, True)
                ErrorLocation = 6
            Catch ex
                ErrorLocation = 7
                ' Security and access errors get one retry after 100 ms; any other open failure,
                ' or a failed retry, leaves the entry in memory only.
                If TypeOf (ex) Is System.Security.SecurityException _
                    OrElse TypeOf (ex) Is System.UnauthorizedAccessException Then
                    ErrorLocation = 8
                    System.Threading.Thread.Sleep(100)
                    ErrorLocation = 9
                    Try
                        ErrorLocation = 10
                        oLogFile = New System.IO.StreamWriter(m_LogName, True)
                        ErrorLocation = 11
                    Catch
                        ErrorLocation = 12
                        GoTo Message
                    End Try
                    ErrorLocation = 14
                End If
                ErrorLocation = 15
            End Try
            If oLogFile Is Nothing Then GoTo Message
            ErrorLocation = 16
            oLogFile.WriteLine(LogEntry)
            ErrorLocation = 17
            oLogFile.Close()
            ErrorLocation = 18
            m_LogCount = m_LogCount + 1
            ErrorLocation = 19
            AddLogEntry = True
Message:
            ErrorLocation = 20
        End If
    End Function

    Public Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        ' Export is not supported; the call returns Nothing.
        Return Nothing
    End Function

    Public Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions

    End Function

    ''' <summary>
    ''' Fixed-width layout: each start is the previous start plus the previous width (6 + 16 = 22),
    ''' and the trailing numbers repeat the widths. The last field ends at column 281 + 35 - 1 =
    ''' 315.
    ''' </summary>
    Private Sub LoadTHFileFormat()
        THFPos(thFields.thAinetunnus) = 1         '4
        THFPos(thFields.thKirjetunnus) = 5         '1
        THFPos(thFields.thPangaViide) = 6       '16
        THFPos(thFields.thOpLiik) = 22        '4
        THFPos(thFields.thOmaKontonumber) = 26       '20
        THFPos(thFields.thValuuta) = 46        '3
        THFPos(thFields.thPank) = 49       '35
        THFPos(thFields.thNimi) = 84       '35
        THFPos(thFields.thDokNr) = 119        '8
        THFPos(thFields.thSisu) = 127        '140
        THFPos(thFields.thCD) = 267        '2
        THFPos(thFields.thSumma) = 269        '12
        THFPos(thFields.thKliendiViide) = 281        '35

        THFLen(thFields.thAinetunnus) = 4         '4
        THFLen(thFields.thKirjetunnus) = 1         '1
        THFLen(thFields.thPangaViide) = 16       '16
        THFLen(thFields.thOpLiik) = 4        '4
        THFLen(thFields.thOmaKontonumber) = 20       '20
        THFLen(thFields.thValuuta) = 3        '3
        THFLen(thFields.thPank) = 35       '35
        THFLen(thFields.thNimi) = 35       '35
        THFLen(thFields.thDokNr) = 8        '8
        THFLen(thFields.thSisu) = 140        '140
        THFLen(thFields.thCD) = 2        '2
        THFLen(thFields.thSumma) = 12        '12
        THFLen(thFields.thKliendiViide) = 35        '35
    End Sub

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Private _Mode As String
    ''' <summary>
    ''' Stored and returned as given; nothing in this class reads it.
    ''' </summary>
    Property Mode() As String Implements ISAFImportExportNET.Mode
        Get
            Return _Mode
        End Get
        Set(ByVal value As String)
            _Mode = value
        End Set
    End Property

End Class
