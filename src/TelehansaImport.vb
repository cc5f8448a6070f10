' Reads a fixed-width bank statement file and books its incoming payments as VDBank vouchers,
' logging every row it cannot place. ImportData runs the whole job. It reads settings and the
' chosen own bank account, then cuts each line into columns through LoadTHFileFormat, GetTHField
' and CheckRowData. It classifies and matches each line and stores it in a per-user staging table.
' CreatePayments then turns grouped terminal, cash-card and reference rows into vouchers spread
' over open invoices, while CreateVoucher books each row already tied to one invoice, order or
' contract. The staging table, the m-prefixed fields holding the current row and the log state
' shared by CreateLogFile and AddLogEntry link these steps, so LoadTHFileFormat must run before
' any column is read. Option Compare Text makes every =, <>, InStr default and Like in the file
' case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Import plugin for the host. Only the import side does work: ExportData returns Nothing and
''' SetOptions returns False.
''' </summary>
Public Class TelehansaImport
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Column indexes into THFPos and THFLen. thFirst (0) and thLast (14) only bound the range, and
    ''' LoadTHFileFormat fills slots 1 to 13, so the order here must match the order of the
    ''' assignments there.
    ''' </summary>
    Private Enum thFields
        thFirst
        thAinetunnus
        thKirjetunnus
        thPangaViide
        thOpLiik
        thOmaKontonumber
        thValuuta
        thPank
        thNimi
        thDokNr
        thSisu
        thCD
        thSumma
        thKliendiViide
        thLast
    End Enum

    ''' <summary>
    ''' Host callback for progress notices, message boxes and input dialogs. It may stay Nothing and
    ''' every use checks for that, so the import also runs without any dialog; the own bank account
    ''' then comes from the user option alone.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Host parameter set. ImportData reads "FileName", "DisableSAFImport", "General/SourceDocNo"
    ''' and "General/Explanation" from it.
    ''' </summary>
    Private mProperties As ISAFParams
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The current trimmed text line. GetTHField cuts every column from it, so it must be set
    ''' before CheckRowData runs.
    ''' </summary>
    Private mTBRow As String
    ''' <summary>
    ''' mVDate through mCurrencyID hold what CheckRowData parsed from the current line, and
    ''' ImportData's matching queries read them right after. mVDate, mVAmount, mOwnerBAcc, mCurrency
    ''' and mCurrencyID are only assigned when their column is usable, so a blank column keeps the
    ''' previous row's value; mRefNo is reassigned for every row. The final voucher loop reuses
    ''' these fields for values read back from the staging table.
    ''' </summary>
    Private mVDate As Date
    Private mVAmount As Decimal
    Private mOwnerBAcc As String
    ''' <summary>
    ''' Base currency ID from the options. CreateVoucher compares it with the payment currency to
    ''' decide whether an exchange rate must be found and stored.
    ''' </summary>
    Private mBaseCurrencyID As Integer
    Private mCurrency As String
    Private mCurrencyID As Integer
    Private mRefNo As String
    Private mDocNo As String
    Private mDescr As String
    ''' <summary>
    ''' Err.Description captured at ImportData's handler before error handling is switched to Resume
    ''' Next.
    ''' </summary>
    Private mErrDescr As String
    ''' <summary>
    ''' Voucher document type and series from the user options. ImportData stops with a message when
    ''' either is 0, so CreateVoucher and CreatePayments can rely on both.
    ''' </summary>
    Private mVTypeID As Integer
    Private mVSeriesID As Integer
    ''' <summary>
    ''' ID of the own bank account picked in ImportData. Every voucher is booked on it, and
    ''' CreateVoucher only searches for an account by number when this is 0.
    ''' </summary>
    Private mOwnerBAccID As Integer
    ''' <summary>
    ''' Ledger account of a bank account that CreateVoucher found by number. It persists between
    ''' calls and is written to the voucher only when the FillBRAccount option is on and it is
    ''' non-zero.
    ''' </summary>
    Private mAccountID As Integer
    ''' <summary>
    ''' Name of the staging table, "tmp_TFRow_" plus the user ID, so each user gets a separate
    ''' table. ImportData drops and recreates it at the start of each run and leaves it in place
    ''' afterwards.
    ''' </summary>
    Private mPaymentTable As String
    Private mTerminalPaymentTable As String
    Private mTerminalAccountID As Integer
    Private mTerminalDocTypeID As Integer
    ''' <summary>
    ''' CheckOnImportOnlyRefNo. When set, order lookups match on the reference alone, and
    ''' CreatePayments distributes reference rows that were not tied to one invoice.
    ''' </summary>
    Private mJoinPaymentsByReferenceNo As Boolean
    ''' <summary>
    ''' Set only when a comment type with code 'Makseterminal' exists. It enables the terminal
    ''' branch and requires a terminal document type.
    ''' </summary>
    Private mProcessTerminalPayments As Boolean
    Private mImportPrepayments As Boolean
    ''' <summary>
    ''' True when a global option "EttemImp_" plus the chosen account's name is '0'. It blocks order
    ''' and contract vouchers in CreateVoucher and limits reference groups in CreatePayments to what
    ''' is still open.
    ''' </summary>
    Private mNoPrepaymentsInAccount As Boolean
    ''' <summary>
    ''' Global (user 0) option that switches the invoice lookups to the variant that also handles
    ''' APInvoice documents.
    ''' </summary>
    Private mImportToRegularInvoices As Boolean
    ''' <summary>
    ''' Set only when a comment type with code 'Sissemaksekaart' exists. It enables the cash-card
    ''' branch (OpLiik "M").
    ''' </summary>
    Private mProcessCashPayments As Boolean

    ''' <summary>
    ''' 1-based start column and width of each thFields column, filled by LoadTHFileFormat. Until it
    ''' runs, every entry is 0.
    ''' </summary>
    Private THFPos(14) As Integer
    Private THFLen(14) As Integer

    ''' <summary>
    ''' Log state. m_LogName is the file AddLogEntry appends to (empty means in memory only),
    ''' m_LogText collects every entry, and m_LogCount counts entries that reached the file.
    ''' CreateLogFile resets all three.
    ''' </summary>
    Private m_LogName As String
    Private m_LogCount As Integer
    Private m_LogText As String

    ''' <summary>
    ''' Set by the host before ImportData runs; leaving it unset disables every dialog.
    ''' </summary>
    Private WriteOnly Property ISAFImportExportNET_Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal RHS As ISAFCallback)
            mCallback = RHS
        End Set
    End Property

    ''' <summary>
    ''' File dialog mask, taken from the localized UI strings.
    ''' </summary>
    Private ReadOnly Property ISAFImportExportNET_ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return UIStrings.SStr(UIStrings.safStrings.strFileMask, "", "")
        End Get
    End Property

    ''' <summary>
    ''' The host replaces the whole parameter set here before calling ImportData.
    ''' </summary>
    Private Property ISAFImportExportNET_Properties() _
        As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
        Set(ByVal RHS As ISAFParams)
            mProperties = RHS
        End Set
    End Property

    ''' <summary>
    ''' Starts with an empty parameter set. It also replaces gCurIDColl with a new case-insensitive
    ''' dictionary, so each new instance starts with an empty currency-code cache. gOwnerBank is the
    ''' bank code AddBankAccount uses.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = VB6Helper.VB6Helper.CreateParams()

        gCurIDColl = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        gOwnerBank = "767"
    End Sub

    ''' <summary>
    ''' Runs the same setup as Class_Initialize.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Returns True only after a full run; it returns Nothing when the connection is missing, setup
    ''' fails, the user cancels or an error is raised. It stages every file line in mPaymentTable,
    ''' calls CreatePayments for terminal, cash and reference rows and CreateVoucher for rows tied
    ''' to one source, then shows or logs the per-row results. With DisableSAFImport set it stops
    ''' after staging and only writes the log of unplaced rows.
    ''' </summary>
    Private Function ISAFImportExportNET_ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Dim strMessage As String = ""
        Dim strErrText As String
        Dim l_strFileText As String
        Dim varIOData() As String
        Dim l_intCount As Integer
        Dim l_i As Integer
        Dim l_varReturn As Object
        Dim l_objReader As System.IO.StreamReader
        Dim l_objFile As System.IO.StreamWriter
        Dim l_arrFileText() As String
        Dim l_strRowMark As String
        Dim l_strExplanation As String
        Dim l_strReferenceNo As String
        Dim l_strErrorText As String
        Dim l_strDocNo As String
        Dim l_strTerminalDate As String
        Dim l_lngFileLine As Integer
        Dim l_bolInclude As Boolean
        Dim l_bolNoClassImport As Boolean
        Dim l_bolTerminalError As Boolean
        Dim l_dteDocDate As Date
        Dim l_cdbData As ISAFObject
        Dim l_cdbInsert As ISAFObject
        Dim l_cdbOrder As ISAFObject
        Dim l_objBankParams As ISAFParams
        Dim l_objMessages As SAFCompNET.frmImpMessagesBase
        Dim l_intInvoiceCount As Integer
        Dim l_intArray() As Integer
        Dim l_intPos As Integer
        Dim l_intDefaultID As Integer
        Dim l_strDefault As String
        Dim l_strIncludeArchive As String
        Dim l_strTerminalNo As String
        Dim l_strSourceID As String
        Dim l_strInvoiceID As String
        Dim l_strLogLine As String
        Dim l_strSourceDocNo As String
        Dim l_strExplanation1 As String

        strErrText = ""
        l_intCount = 0
        l_strErrorText = ""
        l_strSourceDocNo = ""
        l_strExplanation1 = ""

        'DECLARING ERRORHANDLER
        l_varReturn = Nothing
        On Error GoTo catch_err

        ' A FileName parameter points the log at that name with ".err" (see CreateLogFile). A
        ' normal import later re-points the log at the import file, so this log survives only in
        ' the DisableSAFImport run.
        If CStr(SAFServFunctions.ParamsValue(mProperties, "FileName")) <> "" Then
            Me.CreateLogFile(SAFServFunctions.ParamsValue(mProperties, "FileName"), ".err")
        End If
        ' Dry-run switch. Rows are still parsed and staged, but no voucher is made and the program
        ' jumps straight to writing the log.
        If SAFServFunctions.ParamsValue(mProperties, "DisableSAFImport") Then
            l_bolNoClassImport = True
        End If
        ' Optional values that replace SourceDocNo and Explanation on every voucher created in
        ' this run; they are passed to both CreateVoucher and CreatePayments.
        If CStr(SAFServFunctions.ParamsValue(mProperties, "General", "SourceDocNo")) <> "" Then l_strSourceDocNo = SAFServFunctions.ParamsValue(mProperties, "General", "SourceDocNo")
        If CStr(SAFServFunctions.ParamsValue(mProperties, "General", "Explanation")) <> "" Then l_strExplanation1 = SAFServFunctions.ParamsValue(mProperties, "General", "Explanation")
        If Not mCallback Is Nothing Then
            Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyCancelByUser, "", 10)
            Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel, "", Nothing)
        End If

        mSAFConnect = SAFConnect
        ' Without a connection nothing can be read. The method returns Nothing at once, and no
        ' error file or message is produced.
        If mSAFConnect Is Nothing Then
            ISAFImportExportNET_ImportData = l_varReturn
            Exit Function
        End If

        ' The handler is reached with no message and no error, so nothing is written or shown and
        ' the result stays Nothing.
        If FileName = "" Then
            GoTo catch_err
        End If

        ' The document type and series come from the current user's VDBankIn options. Either one
        ' missing ends the import with a translated message, which the handler writes to the .err
        ' file and shows.
        mBaseCurrencyID = mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)   'Read base currency ID from options
        mVTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDBankIn", "GRDocType", 0, False)
        mVSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDBankIn", "GRDocSeries", 0, False)
        If mVTypeID = 0 Then
            strMessage = mSAFConnect.Parent.Translate("VDBankIn", SAFLanguageEnum.SAFLanguageID, 1) & " - " &
                mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.SAFLanguageID, 1)
            GoTo catch_err
        ElseIf mVSeriesID = 0 Then
            strMessage = mSAFConnect.Parent.Translate("VDBankIn", SAFLanguageEnum.SAFLanguageID, 1) & " - " &
                mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.SAFLanguageID, 1)
            GoTo catch_err
        End If

        l_strDefault = ""
        l_strIncludeArchive = ""
        ' Archived accounts are hidden unless the user may see archive registers.
        If Not CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Reports", "ShowArchiveRegisters", 0, False)) Then
            l_strIncludeArchive = " AND RECORD_STATE<>'A'"
        End If
        l_objBankParams = mSAFConnect.Parent.newISAFParams()
        ' The owner company's accounts are listed with defaults first; ABS(IsDefault) sorts both
        ' -1 and 1 ahead of 0.
        l_cdbData = mSAFConnect.Parent.InitObject("SELECT ID, Name AS Code, ReferenceNo, IsDefault FROM GRBankAccount WHERE IDGRCompany=" &
            CLng(mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False)) & l_strIncludeArchive & " ORDER BY ABS(IsDefault) DESC", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
        ' The company has no bank account at all, so nothing can be booked.
        If l_cdbData.EOF Then
            If Not mCallback Is Nothing Then Call mCallback.MsgBox(1001, mSAFConnect.Parent.Translate("Err_BankMissing", SAFLanguageEnum.SAFLanguageID, 1), SAFMsgBoxStyle.vbOKOnly, "", "", 0)
            GoTo catch_err
        End If
        ' Parallel arrays keep names (shown in the dialog) and IDs (used afterwards) at the same
        ' index.
        ReDim varIOData(l_cdbData.Count - 1)
        ReDim l_intArray(l_cdbData.Count - 1)
        ' The user's preferred account ID is preselected by finding its name in the list. If it is
        ' not in the list, the dialog default is empty.
        l_intDefaultID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDBankIn", "GRBankAccount", 0, False)
        While Not l_cdbData.EOF
            If l_intDefaultID = CInt(l_cdbData.Field("ID")) Then l_strDefault = l_cdbData.Field("code")
            varIOData(l_intCount) = l_cdbData.Field("code")
            l_intArray(l_intCount) = l_cdbData.Field("ID")
            l_intCount = l_intCount + 1
            Call l_cdbData.NextRec()
        End While
        If Not mCallback Is Nothing Then
            SAFServFunctions.ParamsValue(l_objBankParams, "GRBankAccount") = varIOData
            SAFServFunctions.ParamsValue(l_objBankParams, "GRBankAccount", "DefaultValue") = l_strDefault
            SAFServFunctions.ParamsValue(l_objBankParams, "GRBankAccount", "MinValue") = l_strDefault

            ' The chosen name is mapped back to an ID by position. The first entry with that name
            ' wins, and if none matches, the user-option ID stays in l_intDefaultID.
            If mCallback.InputBox(1001, l_objBankParams, SAFMsgBoxStyle.vbOKCancel, "") Then
                l_strDefault = SAFServFunctions.ParamsValue(l_objBankParams, "GRBankAccount")
                For l_intCount = 0 To UBound(varIOData)
                    If varIOData(l_intCount) = l_strDefault Then
                        l_intDefaultID = l_intArray(l_intCount)
                        Exit For
                    End If
                Next
            Else
                ' Cancel returns Nothing without any message.
                GoTo catch_err
            End If
        End If

        l_cdbData = Nothing
        ' Neither the dialog nor the user option gave an account, so there is nothing to book on.
        If l_intDefaultID = 0 Then
            If Not mCallback Is Nothing Then Call mCallback.MsgBox(1001,
                mSAFConnect.Parent.Translate("GRBankAccount", SAFLanguageEnum.SAFLanguageID, 1) &
                mSAFConnect.Parent.Translate("Err_MustBeAssign", SAFLanguageEnum.SAFLanguageID, 1), SAFMsgBoxStyle.vbOKOnly, "", "", 0)
            GoTo catch_err
        Else
            mOwnerBAccID = l_intDefaultID
        End If

        l_strFileText = ""
        l_lngFileLine = 0
        ' Preset so that a failure to open or read the file is reported with this text. The text
        ' stays in strMessage until it is reassigned further down, so other errors raised in
        ' between are reported under it as well.
        strMessage = UIStrings.SStr(UIStrings.safStrings.str_ErrOpenFile)
        ' The third argument lets a byte order mark override the system default encoding.
        l_objReader = New System.IO.StreamReader(FileName, System.Text.Encoding.Default, True)
        l_strFileText = l_objReader.ReadToEnd
        l_objReader.Close()
        ' Split on CR LF. UBound gives the last index, and a trailing line break yields an empty
        ' last element, which CheckRowData rejects.
        l_arrFileText = Split(l_strFileText, vbNewLine)
        l_lngFileLine = UBound(l_arrFileText)
        ' Re-points the log at the import file with ".errors.txt" (for example "bank.txt" becomes
        ' "bank.errors.txt") and deletes any old copy. This replaces the log opened from the
        ' FileName parameter.
        If Not l_bolNoClassImport Then
            Call Me.CreateLogFile(FileName, ".errors.txt")
        End If
        ' Must run before the first GetTHField call; otherwise every column comes back empty.
        Me.LoadTHFileFormat()
        If Not mCallback Is Nothing Then Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel, "", Nothing)
        ' Terminal processing is enabled by the existence of the 'Makseterminal' comment type. It
        ' then needs its own document type, used for the terminal vouchers in CreatePayments.
        l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GRCommentType WHERE Code='Makseterminal'", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
        If CInt(l_cdbInsert.Field("C")) > 0 Then
            mProcessTerminalPayments = True
            mTerminalAccountID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Default_BRAccount", "TerminalPaymentExpenses", 0, False)
            mTerminalDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDBankIn", "TerminalPaymentDocType", 0, False)
            If mTerminalDocTypeID = 0 Then
                strMessage = mSAFConnect.Parent.Translate("TerminalPaymentDocType", SAFLanguageEnum.SAFLanguageID, 1) &
                    " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.SAFLanguageID, 1)
                GoTo catch_err
            End If
        End If
        l_cdbInsert = Nothing
        ' The cash-card branch is enabled the same way, by the 'Sissemaksekaart' comment type.
        l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GRCommentType WHERE Code='Sissemaksekaart'", "", "", "", SAFRecordSetType.ADODB)
        If CInt(l_cdbInsert.Field("C")) > 0 Then mProcessCashPayments = True
        l_cdbInsert = Nothing
        ' Reference joining and prepayment import are per-user options. ImportToRegularInvoices is
        ' read for user 0, so it acts as one global setting.
        mJoinPaymentsByReferenceNo = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "CheckOnImportOnlyRefNo", 0, False)
        mImportPrepayments = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "ImportPrepayments", 0, False)
        mImportToRegularInvoices = mSAFConnect.GetUserOption(0, "VDVoucher", "ImportToRegularInvoices", 0, False)
        ' Looks for a global (IDSAFUser NULL) VDVoucher option named 'EttemImp_' plus the chosen
        ' account's name with value '0'.
        l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM SAFUserOption" &
            vbNewLine & "WHERE Category=N'VDVoucher'" &
            vbNewLine & vbTab & "AND Name='EttemImp_'+(SELECT Name FROM GRBankAccount WHERE ID=" & mOwnerBAccID & ") AND IDSAFUser IS NULL AND OptValue='0'", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
        If CInt(l_cdbInsert.Field("C")) > 0 Then mNoPrepaymentsInAccount = True
        l_cdbInsert = Nothing
        If Not mCallback Is Nothing Then Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel, "", Nothing)
        l_strExplanation = ""
        l_strTerminalDate = ""
        l_strReferenceNo = ""
        l_strDocNo = ""
        l_strTerminalNo = ""
        l_strRowMark = ""
        l_strSourceID = ""
        l_strInvoiceID = ""
        l_cdbOrder = Nothing
        ' Per-user staging table. The DROP may fail when the table does not exist yet, which is
        ' why errors are ignored around it only.
        mPaymentTable = "tmp_TFRow_" & mSAFConnect.UserID
        On Error Resume Next
        Call mSAFConnect.ExecuteSQL("DROP TABLE " & mPaymentTable, SQLExecuteEnum.seExecuteNoRecords)
        On Error GoTo catch_err
        Call mSAFConnect.ExecuteSQL("CREATE TABLE " & mPaymentTable &
            vbNewLine & " (RowID int, RowMark nvarCHAR(1), RowError nvarCHAR(127), Ainetunnus nvarCHAR(4), Kirjetunnus nvarCHAR(1), OpLiik nvarCHAR(4), CD nvarCHAR(2)" &
            vbNewLine & ", OmaKontonumber nvarCHAR(20), Valuuta nvarCHAR(3), Nimi nvarCHAR(35), Sisu nvarCHAR(240)" &
            vbNewLine & ", VDate datetime, VDocNo nvarCHAR(8), VAmount money, ReferenceNo nvarCHAR(35)" &
            vbNewLine & ", DocDate datetime, TerminalNo nvarCHAR(50), TerminalAmount money, IDGRCompany int, IDSDInvoice int, ICount int)", SQLExecuteEnum.seExecuteNoRecords)
        ' RowID is the array index, so the final report and log can reprint the original line next
        ' to its result.
        For l_i = 0 To l_lngFileLine
            mTBRow = Trim(l_arrFileText(l_i))
            ' Only "IncorrectVoucher" drops a line. Other error texts are staged in RowError and
            ' reported later.
            l_strErrorText = CheckRowData()
            If l_strErrorText = "IncorrectVoucher" Then
                GoTo label_0
            End If
            ' Per-row reset. Despite its name, l_strReferenceNo carries the terminal amount parsed
            ' from the text; it defaults to "0" so that CDbl in the INSERT succeeds for other
            ' rows.
            l_strRowMark = ""
            l_strDocNo = ""
            l_strTerminalDate = ""
            l_strReferenceNo = "0"
            l_strTerminalNo = ""
            l_strSourceID = "NULL"
            l_intInvoiceCount = 0
            l_strInvoiceID = "NULL"
            ' Terminal payment. The amount, date, document number and terminal number are parsed
            ' from the thSisu text in one of two layouts.
            If mProcessTerminalPayments And GetTHField(thFields.thOpLiik) = "K" Then
                l_strRowMark = "K"
                l_strExplanation = GetTHField(thFields.thSisu)
                ' Layout with "; TT:". The date is the 8 characters starting two places after the
                ' first ";" (for example "X; 15.05.24 ..." gives "15.05.24"), and the amount runs
                ' from after "SUMMA:" to the next ";".
                If InStr(1, l_strExplanation, "; TT:", vbTextCompare) > 0 Then
                    l_strTerminalDate = Mid(l_strExplanation, InStr(1, l_strExplanation, ";", vbTextCompare) + 2, 8)
                    l_intPos = InStr(1, l_strExplanation, "SUMMA:", vbTextCompare)
                    If l_intPos > 0 AndAlso InStr(l_intPos, l_strExplanation, ";", vbTextCompare) > 0 Then
                        ' The amount runs from after "SUMMA:" to the next ";". With no ";"
                        ' after it the amount can't be read, and the row is skipped below.
                        l_strReferenceNo = Trim(Mid(l_strExplanation, l_intPos + 6, InStr(l_intPos, l_strExplanation, ";", vbTextCompare) - l_intPos - 6))
                        ' The "." in the amount is replaced by what Vb6Format(0, ".") yields, so
                        ' that IsNumeric and CDbl below read it under the current number format.
                        l_strReferenceNo = Replace(l_strReferenceNo, ".", VB6Helper.VB6Helper.Vb6Format(0, "."), 1, -1, vbTextCompare)
                    ElseIf l_intPos > 0 Then
                        l_strReferenceNo = ""
                    End If
                    ' A document number from " NR:" to the next ";" is used only when the thDokNr
                    ' column is empty.
                    l_intPos = InStr(1, l_strExplanation, " NR:", vbTextCompare)
                    If l_intPos > 0 And GetTHField(thFields.thDokNr) = "" AndAlso InStr(l_intPos, l_strExplanation, ";", vbTextCompare) > 0 Then l_strDocNo = Trim(Mid(l_strExplanation, l_intPos + 4, InStr(l_intPos, l_strExplanation, ";", vbTextCompare) - (l_intPos + 4)))
                    ' Takes 9 characters from " TERM:" itself and trims them, so the value keeps
                    ' the label, for example " TERM:123" gives "TERM:123". A matching comment
                    ' below replaces it.
                    If InStr(l_strExplanation, " TERM:", vbTextCompare) > 0 Then l_strTerminalNo = Trim(Mid(l_strExplanation, InStr(l_strExplanation, " TERM:", vbTextCompare), 9))
                Else
                    ' Other layout. The date is the 8 characters after the first ":", the amount
                    ' runs from "SUMMA:" up to " KOM", the document number is the 8 characters
                    ' after " NR:", and the terminal label is " TERM.".
                    l_strTerminalDate = Mid(l_strExplanation, InStr(1, l_strExplanation, ":", vbTextCompare) + 1, 8)
                    l_intPos = InStr(1, l_strExplanation, "SUMMA:", vbTextCompare)
                    If l_intPos > 0 AndAlso InStr(l_intPos, l_strExplanation, " KOM", vbTextCompare) > 0 Then
                        l_strReferenceNo = Trim(Mid(l_strExplanation, l_intPos + 6, InStr(l_intPos, l_strExplanation, " KOM", vbTextCompare) - l_intPos - 6))
                        l_strReferenceNo = Replace(l_strReferenceNo, ".", VB6Helper.VB6Helper.Vb6Format(0, "."), 1, -1, vbTextCompare)
                    ElseIf l_intPos > 0 Then
                        l_strReferenceNo = ""
                    End If
                    l_intPos = InStr(1, l_strExplanation, " NR:", vbTextCompare)
                    If l_intPos > 0 And GetTHField(thFields.thDokNr) = "" Then l_strDocNo = Trim(Mid(l_strExplanation, l_intPos + 4, 8))
                    If InStr(l_strExplanation, " TERM.", vbTextCompare) > 0 Then l_strTerminalNo = Trim(Mid(l_strExplanation, InStr(l_strExplanation, " TERM.", vbTextCompare), 9))
                End If
                ' A bad date or amount sets the warning flag and skips the line, so it is never
                ' staged. The user is warned once after the loop.
                If IsDate(l_strTerminalDate) And IsNumeric(l_strReferenceNo) Then
                    ' Finds the 'Makseterminal' comment whose Description appears inside the text;
                    ' its IDGRCompany is the partner. It also fetches the lowest invoice ID of
                    ' that partner on the terminal date with the same total that is not in state
                    ' 'F', and the number of invoices on that date.
                    l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT C.IDGRCompany, C.Description" &
                    vbNewLine & vbTab & ", (SELECT MIN(X.ID) FROM SDInvoice X WHERE X.DocDate=" & SQLDate(l_strTerminalDate, False, True) &
                    " AND X.IDPartner=C.IDGRCompany AND X.TotalAmount=" & SQLDouble(CDbl(l_strReferenceNo)) &
                    " AND X.DocState<>'F') AS InvoiceID" &
                    vbNewLine & vbTab & ", (SELECT COUNT(*) FROM SDInvoice X WHERE X.DocDate=" & SQLDate(l_strTerminalDate, False, True) &
                    ") AS InvoiceCount" &
                    vbNewLine & "FROM GRComment C INNER JOIN GRCommentType CT ON CT.ID=C.IDGRCommentType" &
                    vbNewLine & "WHERE CT.Code='Makseterminal' AND '" & SQLReplace(l_strExplanation) & "' LIKE ('%' + cast(C.Description as nvarchar(2000)) + '%')", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                    ' The comment's Description replaces the parsed terminal number. A found
                    ' partner and invoice replace the "NULL" literals used in the INSERT.
                    If Not l_cdbInsert.EOF Then
                        If Trim(l_cdbInsert.Field("Description")) <> "" Then l_strTerminalNo = Trim(l_cdbInsert.Field("Description"))
                        If CStr(l_cdbInsert.Field("IDGRCompany")) <> "" Then l_strSourceID = l_cdbInsert.Field("IDGRCompany")
                        If CStr(l_cdbInsert.Field("InvoiceID")) <> "" Then l_strInvoiceID = l_cdbInsert.Field("InvoiceID")
                        l_intInvoiceCount = l_cdbInsert.Field("InvoiceCount")
                    Else
                        ' No comment matched, so IDGRCompany stays NULL and the row is later
                        ' listed as a terminal without a partner.
                        l_strTerminalNo = ""
                    End If
                    l_cdbInsert = Nothing
                Else
                    l_bolTerminalError = True
                    GoTo label_0
                End If
            ElseIf mProcessCashPayments And GetTHField(thFields.thOpLiik) = "M" And GetTHField(thFields.thCD) = "C" Then
                l_strRowMark = "M"
                l_strExplanation = GetTHField(thFields.thSisu)
                If Left(l_strExplanation, 1) = "K" And InStr(l_strExplanation, " ", vbTextCompare) > 1 Then
                    l_strDocNo = Trim(Left(l_strExplanation, InStr(1, l_strExplanation, " ", vbTextCompare) - 1))
                End If
                ' Finds the partner by a 'Sissemaksekaart' comment whose Description equals the
                ' card number. With no card number this compares against '', and with no match
                ' IDGRCompany stays NULL.
                l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT C.IDGRCompany" &
                    vbNewLine & "FROM GRComment C INNER JOIN GRCommentType CT ON CT.ID=C.IDGRCommentType" &
                    vbNewLine & "WHERE CT.Code='Sissemaksekaart' AND cast(C.Description as nvarchar(2000))='" & SQLReplace(l_strDocNo) & "'", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                If Not l_cdbInsert.EOF Then
                    l_strSourceID = l_cdbInsert.Field("IDGRCompany")
                End If
                l_cdbInsert = Nothing
                ' The card number was only needed for the lookup, so it is not staged as the
                ' document number.
                l_strDocNo = ""
            ElseIf l_strErrorText = "" And GetTHField(thFields.thCD) = "C" Then
                l_strRowMark = "I"
                l_strDocNo = GetTHField(thFields.thDokNr)
                If mImportToRegularInvoices Then
                    ' Same match as the other variant, plus an APInvoice rule. An APInvoice
                    ' document qualifies only when no open non-APInvoice document with that
                    ' reference and currency remains unclaimed in the staging table. Candidates
                    ' already claimed by an earlier line or already paid by a voucher row are
                    ' excluded.
                    l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT D.ID" &
                    vbNewLine & vbTab & ", (SELECT COUNT(*) FROM VDBank" &
                    vbNewLine & vbTab & vbTab & "WHERE ReferenceNo='" & SQLReplace(mRefNo) & "' AND TotalAmount=" & SQLDouble(mVAmount) &
                    vbNewLine & vbTab & vbTab & vbTab & "AND IDGRCurrency=" & mCurrencyID & " AND DocDate=" & SQLDate(mVDate, False, True) & ") AS VCount" &
                    vbNewLine & "FROM SDInvoice D" &
                    vbNewLine & "WHERE D.RefType='SDInvoice' AND D.ReferenceNo='" & SQLReplace(mRefNo) & "' AND D.DocState<>'F'" &
                    vbNewLine & vbTab & "AND D.TotalAmount=" & SQLDouble(mVAmount) & " AND D.IDGRCurrency=" & mCurrencyID &
                    vbNewLine & vbTab & "AND NOT EXISTS(SELECT * FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc)" &
                    vbNewLine & vbTab & "AND NOT EXISTS(SELECT * FROM " & mPaymentTable & " X WHERE D.ID=X.IDSDInvoice)" &
                    vbNewLine & vbTab & "AND (D.APInvoice=0 OR (D.APInvoice<>0 AND " &
                    vbNewLine & vbTab & vbTab & "(SELECT COUNT(*) FROM SDInvoice X" &
                    vbNewLine & vbTab & vbTab & "WHERE X.ReferenceNo='" & SQLReplace(mRefNo) & "' AND X.DocState<>'F' AND X.APInvoice=0 AND X.IDGRCurrency=" & mCurrencyID &
                    vbNewLine & vbTab & vbTab & vbTab & "AND NOT EXISTS(SELECT * FROM " & mPaymentTable & " Y WHERE X.ID=Y.IDSDInvoice))=0))" &
                    vbNewLine & "ORDER BY D.DocDate", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                Else
                    ' Candidates are ordered by date and then APInvoice, and the first one is used
                    ' when only one partner is involved.
                    l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT D.ID, (SELECT COUNT(*) FROM VDBank WHERE ReferenceNo='" & SQLReplace(mRefNo) &
                    "' AND TotalAmount=" & SQLDouble(mVAmount) & " AND IDGRCurrency=" & mCurrencyID & " AND DocDate=" & SQLDate(mVDate, False, True) &
                    ") AS VCount FROM SDInvoice D WHERE D.RefType='SDInvoice' AND D.ReferenceNo='" & SQLReplace(mRefNo) &
                    "' AND D.DocState<>'F' AND D.TotalAmount=" & SQLDouble(mVAmount) & " AND D.IDGRCurrency=" & mCurrencyID &
                    " AND NOT EXISTS(SELECT * FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc) AND NOT EXISTS(SELECT * FROM " & mPaymentTable &
                    " X WHERE D.ID=X.IDSDInvoice) ORDER BY D.DocDate, D.APInvoice", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                End If
                ' No invoice matched and prepayments are allowed, so an order is tried (mark "O").
                If l_cdbInsert.EOF And mImportPrepayments = True Then
                    l_strRowMark = "O"
                    If mJoinPaymentsByReferenceNo Then
                        ' In join mode the order is matched on the reference alone. It is skipped
                        ' when a VDBank document with the same reference and amount exists, when
                        ' any open invoice uses the reference, or when the order already has an
                        ' invoice. If nothing is found, the mark returns to "I".
                        l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT D.ID, 0 AS VCount FROM SDOrder D WHERE D.RefType='SDOrder' AND D.ReferenceNo='" & SQLReplace(mRefNo) &
                        "' " & " AND NOT EXISTS(SELECT * FROM VDBank WHERE ReferenceNo='" & SQLReplace(mRefNo) & "' AND TotalAmount=" & SQLDouble(mVAmount) &
                        " AND D.IDGRCurrency=" & mCurrencyID & ") AND NOT EXISTS(SELECT * FROM SDInvoice X WHERE X.ReferenceNo='" & SQLReplace(mRefNo) &
                        "' AND X.DocState<>'F' AND X.IDGRCurrency=" & mCurrencyID &
                        ") AND NOT EXISTS(SELECT * FROM SDInvoice X WHERE D.ID=X.IDSDOrder) ORDER BY D.DocDate", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                        If l_cdbInsert.EOF = True Then l_strRowMark = "I"
                    Else
                        ' Outside join mode the order must also match amount and currency.
                        l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT D.ID, 0 AS VCount FROM SDOrder D WHERE D.RefType='SDOrder' AND D.ReferenceNo='" & SQLReplace(mRefNo) &
                        "' AND D.TotalAmount=" & SQLDouble(mVAmount) & " AND D.IDGRCurrency=" & mCurrencyID & " AND NOT EXISTS(SELECT * FROM VDBank WHERE ReferenceNo='" & SQLReplace(mRefNo) &
                        "' AND TotalAmount=" & SQLDouble(mVAmount) & " AND D.IDGRCurrency=" & mCurrencyID & ") AND NOT EXISTS(SELECT * FROM SDInvoice X WHERE D.ID=X.IDSDOrder) ORDER BY D.DocDate", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                    End If
                End If
                ' Contracts are tried last, only in join mode with prepayments allowed; newest
                ' first. A hit marks the row "C".
                If l_cdbInsert.EOF And mImportPrepayments = True And mJoinPaymentsByReferenceNo Then
                    l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT D.ID, 0 AS VCount FROM GDContract D WHERE D.ReferenceNo='" & SQLReplace(mRefNo) &
                    "' " & " AND NOT EXISTS(SELECT * FROM VDBank WHERE ReferenceNo='" & SQLReplace(mRefNo) & "' AND TotalAmount=" & SQLDouble(mVAmount) &
                    " AND D.IDGRCurrency=" & mCurrencyID & ") AND NOT EXISTS(SELECT * FROM SDInvoice X WHERE X.ReferenceNo='" & SQLReplace(mRefNo) &
                    "' AND X.DocState<>'F' AND X.IDGRCurrency=" & mCurrencyID &
                    ") ORDER BY D.DocDate DESC", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                    If Not l_cdbInsert.EOF Then l_strRowMark = "C"
                End If
                ' Outcomes, in order: nothing found; a bank document already exists (VCount counts
                ' per candidate, so the first row is enough); several candidates; a single
                ' candidate.
                If l_cdbInsert.EOF Then
                    l_strErrorText = UIStrings.SStr(UIStrings.safStrings.str_ErrNoInvoice) & mVAmount & "; " & mRefNo
                ElseIf CInt(l_cdbInsert.Field("VCount")) > 0 Then
                    l_strErrorText = UIStrings.SStr(UIStrings.safStrings.str_ErrBankDocExists) & mVAmount & "; " & mRefNo
                ElseIf l_cdbInsert.Count > 1 Then
                    If l_strRowMark = "C" Then
                    ElseIf l_strRowMark = "O" Then
                        l_cdbOrder = mSAFConnect.Parent.InitObject("SELECT D.IDPartner FROM SDOrder D WHERE D.RefType='SDOrder' AND D.ReferenceNo='" & SQLReplace(mRefNo) & "' AND D.DocState<>'F' AND D.TotalAmount=" & SQLDouble(mVAmount) & " GROUP BY D.IDPartner", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                    Else
                        l_cdbOrder = mSAFConnect.Parent.InitObject("SELECT D.IDPartner FROM SDInvoice D WHERE D.RefType='SDInvoice' AND D.ReferenceNo='" & SQLReplace(mRefNo) & "' AND D.DocState<>'F' AND D.TotalAmount=" & SQLDouble(mVAmount) & " Group BY D.IDPartner", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                    End If
                    ' AndAlso matters: for contracts l_cdbOrder is Nothing here, and Count must
                    ' not be read.
                    If l_strRowMark <> "C" AndAlso l_cdbOrder.Count > 1 Then
                        l_strErrorText = UIStrings.SStr(UIStrings.safStrings.str_ErrManyInvoices)
                    Else
                        l_cdbOrder = Nothing
                        l_cdbInsert.FirstRec()
                        ' Takes the first candidate that no voucher row uses yet. If every
                        ' candidate is already used, the error is set and the cursor ends on EOF.
                        While Not l_cdbInsert.EOF
                            l_cdbOrder = mSAFConnect.Parent.InitObject("SELECT ID FROM VDVoucherRow WHERE IDSourceDoc=" & l_cdbInsert.Field("ID"), "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                            If Not l_cdbOrder.EOF Then
                                l_bolInclude = True
                            Else
                                l_bolInclude = False
                                Exit While
                            End If
                            l_cdbInsert.NextRec()
                        End While
                        If l_bolInclude Then
                            l_strErrorText = UIStrings.SStr(UIStrings.safStrings.str_ErrBankDocExists) & mVAmount & "; " & mRefNo
                        End If
                        l_strInvoiceID = l_cdbInsert.Field("ID")
                    End If
                    l_cdbOrder = Nothing
                ElseIf mJoinPaymentsByReferenceNo And CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "OrderOnImport", "", False)) <> "" Then
                Else
                    l_strInvoiceID = l_cdbInsert.Field("ID")
                End If
                l_cdbInsert = Nothing
            Else
                ' Debits and rows with errors keep only their document number and stay unmatched.
                l_strDocNo = GetTHField(thFields.thDokNr)
            End If
            If IsDate(l_strTerminalDate) Then
                l_dteDocDate = CDate(l_strTerminalDate)
            Else
                ' The zero date marks "no terminal date".
                l_dteDocDate = #12/30/1899#
            End If
            ' Stages the line. Text values go through SQLReplace or the same quote doubling;
            ' l_strSourceID and l_strInvoiceID are inserted unquoted, so they hold either digits
            ' or the literal NULL.
            Call mSAFConnect.ExecuteSQL("INSERT INTO " & mPaymentTable &
            "(RowID, RowMark, RowError, Ainetunnus, Kirjetunnus, OpLiik, CD, OmaKontonumber, Valuuta, Nimi, Sisu, VDate, VDocNo, VAmount, ReferenceNo, DocDate, TerminalNo, TerminalAmount, IDGRCompany, IDSDInvoice, ICount) VALUES (" &
            l_i & ", '" & l_strRowMark & "', '" & SQLReplace(l_strErrorText) & "', '" & SQLReplace(GetTHField(thFields.thAinetunnus)) & "', '" & SQLReplace(GetTHField(thFields.thKirjetunnus)) & "', '" & SQLReplace(GetTHField(thFields.thOpLiik)) &
            "', '" & SQLReplace(GetTHField(thFields.thCD)) & "', '" & SQLReplace(mOwnerBAcc) & "', '" & SQLReplace(mCurrency) &
            "', '" & Replace(GetTHField(thFields.thNimi), "'", "''", 1, -1, vbTextCompare) & "', '" & Replace(GetTHField(thFields.thSisu), "'", "''", 1, -1, vbTextCompare) & "', " &
            SQLDate(mVDate, False, True) & ", '" & Replace(l_strDocNo, "'", "''", 1, -1, vbTextCompare) & "', " & SQLDouble(mVAmount) & ", '" & SQLReplace(mRefNo) & "', " & SQLDate(l_dteDocDate, False, True) & ", '" & SQLReplace(l_strTerminalNo) & "', " & SQLDouble(CDbl(l_strReferenceNo)) &
            ", " & l_strSourceID & ", " & l_strInvoiceID & ", " & l_intInvoiceCount & ")", SQLExecuteEnum.seExecuteNoRecords)
label_0:
        Next
        If Not mCallback Is Nothing Then Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel, "", Nothing)
        ' Dry run: the staged rows go straight to the log, and no voucher is made.
        If l_bolNoClassImport Then
            strMessage = ""
            GoTo label_1
        End If
        If mProcessTerminalPayments Then
            ' Reports once that some terminal lines had an unreadable date or amount and were left
            ' out.
            If l_bolTerminalError And Not mCallback Is Nothing Then
                Call mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.str_ErrTerminalRowFormat), SAFMsgBoxStyle.vbExclamation, "", "", 0)
            End If
            ' Terminal rows whose partner was not found; their terminal numbers are listed for the
            ' user.
            l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT CD, VDocNo, TerminalNo, Sisu, DocDate, Valuuta, VDate, VAmount, TerminalAmount FROM " & mPaymentTable & " WHERE IDGRCompany IS NULL AND RowMark='K'", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
            While Not l_cdbInsert.EOF
                strErrText = If(Trim(strErrText) = "", "", strErrText & vbNewLine) & CStr(l_cdbInsert.Field("TerminalNo"))
                Call l_cdbInsert.NextRec()
            End While
            If l_bolNoClassImport Then
                Call l_cdbInsert.FirstRec()
                While Not l_cdbInsert.EOF
                    Call AddBankImportEntry(l_cdbInsert.Field("DocDate"), l_cdbInsert.Field("VDocNo"),
                        Trim(l_cdbInsert.Field("TerminalNo")), "", l_cdbInsert.Field("Sisu"), "", l_cdbInsert.Field("VAmount"), l_cdbInsert.Field("Valuuta"), "", "K", l_cdbInsert.Field("CD"))
                    Call l_cdbInsert.NextRec()
                End While
                l_cdbInsert = Nothing
            Else
                ' OK aborts the import before any voucher is created. The messages are cleared, so
                ' the handler writes and shows nothing, and the result is Nothing.
                If Not strErrText = "" Then
                    strMessage = UIStrings.SStr(UIStrings.safStrings.str_ErrTerminalMissing) & vbNewLine & vbNewLine & strErrText
                    If Not mCallback Is Nothing AndAlso mCallback.MsgBox(1, strMessage, SAFMsgBoxStyle.vbOKCancel Or SAFMsgBoxStyle.vbExclamation, "", "", 0) = SAFMsgBoxResult.vbOK Then
                        strErrText = ""
                        strMessage = ""
                        l_cdbInsert = Nothing
                        GoTo catch_err
                    Else
                        ' Cancel, or no callback, logs those rows through AddBankImportEntry and
                        ' carries on with the rest.
                        l_cdbInsert.FirstRec()
                        While Not l_cdbInsert.EOF
                            Call AddBankImportEntry(l_cdbInsert.Field("DocDate"), l_cdbInsert.Field("VDocNo"),
                                Trim(l_cdbInsert.Field("TerminalNo")), "", l_cdbInsert.Field("Sisu"), "", l_cdbInsert.Field("VAmount"), l_cdbInsert.Field("Valuuta"), "", "K", l_cdbInsert.Field("CD"))
                            Call l_cdbInsert.NextRec()
                        End While
                        l_cdbInsert = Nothing
                    End If
                End If
                ' Books the terminal rows that have a partner. Its "OK!" or error text replaces
                ' the terminal list in strErrText.
                strErrText = CreatePayments(True, False, l_strSourceDocNo, l_strExplanation1)
            End If
        End If
        If Not mCallback Is Nothing Then Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel, "", Nothing)
        ' Cash-card and reference-join results are appended on their own lines. Reference joining
        ' is skipped in a dry run.
        If mProcessCashPayments Then strErrText = strErrText & If(strErrText = "", "", vbNewLine) & CreatePayments(False, True, l_strSourceDocNo, l_strExplanation1)
        If mJoinPaymentsByReferenceNo And Not l_bolNoClassImport Then strErrText = strErrText & If(strErrText = "", "", vbNewLine) & CreatePayments(False, False, l_strSourceDocNo, l_strExplanation1)
        If Not mCallback Is Nothing Then Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel, "", Nothing)
        ' Every non-terminal row without a partner, including rows CreatePayments already marked
        ' 'OK!'.
        l_cdbInsert = mSAFConnect.Parent.InitObject("SELECT RowID, RowMark, RowError, OpLiik, CD, VDocNo, Nimi, TerminalNo, Sisu, Valuuta, VDate, VAmount, IDSDInvoice, RowMark, OmaKontonumber, ReferenceNo FROM " & mPaymentTable & " WHERE IDGRCompany IS NULL AND RowMark<>'K'", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
        With l_cdbInsert
            While Not .EOF
                mVDate = .Field("VDate")
                mVAmount = .Field("VAmount")
                mOwnerBAcc = .Field("OmaKontonumber")
                mCurrency = .Field("Valuuta")
                mRefNo = .Field("ReferenceNo")
                mDocNo = .Field("VDocNo")
                mDescr = .Field("Sisu")
                If l_bolNoClassImport Then
                    Call AddBankImportEntry(mVDate, mDocNo,
                        .Field("Nimi"), "-", mDescr, mRefNo, mVAmount, mCurrency, .Field("RowError"), .Field("OpLiik"), .Field("CD"))
                Else
                    ' A clean row with a source ID gets its own voucher. RowMark "O" or "C" tells
                    ' CreateVoucher to read an order or a contract instead of an invoice.
                    If Trim(.Field("RowError")) = "" And Not CInt(.Field("IDSDInvoice")) = 0 Then
                        l_strErrorText = CreateVoucher(CInt(.Field("IDSDInvoice")), mVDate, mVAmount, mOwnerBAcc, mCurrency, mRefNo, mDocNo, mDescr, CStr(.Field("RowMark")) = "O", CStr(.Field("RowMark")) = "C", l_strSourceDocNo, l_strExplanation1)
                    Else
                        l_strErrorText = Trim(.Field("RowError"))
                    End If
                End If
                ' Pads the result text to column 90 before the original line, e.g. a 20-character
                ' text gets 70 spaces; texts of 89 characters or more get one space.
                strErrText = If(Trim(strErrText) = "", "", strErrText & vbNewLine) &
                    l_strErrorText & Space(90 - Len(Left(l_strErrorText, 89))) & " - " & Trim(l_arrFileText(.Field("RowID")))
                Call .NextRec()
            End While
        End With
        l_cdbInsert = Nothing
        If Not mCallback Is Nothing Then
            Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel, "", Nothing)
            Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyDisableCancel, "", Nothing)
        End If
        strMessage = strErrText
        ' An empty report means no row produced any result text.
        If Trim(strErrText) = "" Then
            If Not mCallback Is Nothing Then
                Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyEnableCancel, " ", Nothing)
                Call mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.str_ErrNoCorrectRows), SAFMsgBoxStyle.vbOKOnly, "", "", 0)
            End If
        Else
            ' When log entries reached a file, the dialog shows the log text instead of the
            ' per-row list.
            If m_LogCount > 0 Then
                strErrText = m_LogText
                If l_bolNoClassImport Then
                    l_objFile = New System.IO.StreamWriter(Left(FileName, Len(FileName) - 3) & "err", True)
                    Call l_objFile.Write(strErrText)
                    Call l_objFile.Close()
                End If
            Else
                ' Otherwise the list is appended to the file name with its last three characters
                ' replaced by "err", e.g. "bank.txt" becomes "bank.err".
                l_objFile = New System.IO.StreamWriter(Left(FileName, Len(FileName) - 3) & "err", True)
                Call l_objFile.Write(vbNewLine & "****** Errors " & Today & " " &
                  TimeOfDay & " ******" & vbNewLine & strMessage & vbNewLine & Err.Description)
                Call l_objFile.Close()
            End If
            ' The per-row results are shown in the host's message form, except in a dry run.
            If Not mCallback Is Nothing And Not l_bolNoClassImport Then
                Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyEnableCancel, " ", Nothing)
                Call mCallback.Notify(124, enuSAFNotifies.SAFNotifynone, "", Nothing)
                l_objMessages = New SAFCompNET.frmImpMessagesBase
                l_objMessages.Messages = strErrText
                Call l_objMessages.ShowDialog()
                l_objMessages.Dispose()
                l_objMessages = Nothing
            End If
        End If
        ' Cleared so that the handler does not write the same report a second time.
        strMessage = ""
label_1:
        ' Logs staged rows whose IDSDInvoice is still NULL: rows tied to a source keep their ID,
        ' and rows CreatePayments handled carry -1.
        If Me.m_LogName <> "" Then
            l_cdbInsert = mSAFConnect.Parent.InitObject("select T.CD, T.VDate as BookingDate, 0 as InstructionID, rtrim(T.Nimi) as PartnerName, N'' as PartnerIdentity, rtrim(T.Sisu) as [Explanation], rtrim(T.ReferenceNo) as Reference" &
                vbNewLine & vbTab & ", T.VAmount as TranAmount, T.TerminalAmount, T.Valuuta as TranCurrency, rtrim(T.RowError) as ErrDescription" &
                vbNewLine & "from " & mPaymentTable & " T with (nolock)" &
                vbNewLine & "where T.IDSDInvoice is null", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
            With l_cdbInsert
                While Not .EOF
                    ' Semicolon-separated line: an empty first field, C or D, booking date, a
                    ' constant 0, partner name, an empty identity, the first 80 characters of the
                    ' text, the reference, the amount and the currency, plus the error when there
                    ' is one. Semicolons inside values become commas. The terminal amount is used
                    ' when non-zero; Format "Fixed" gives two decimals, e.g. 12.5 becomes "12.50".
                    l_strLogLine = "; " & If(Left(.Field("CD"), 1) = "C", "C", "D") & "; " & .Field("BookingDate") & "; " & Trim(.Field("InstructionID")) &
                       "; " & Trim(Replace(.Field("PartnerName"), ";", ",", , , vbTextCompare)) &
                       "; " & Trim(Replace(.Field("PartnerIdentity"), ";", ",", , , vbTextCompare)) &
                       "; " & Replace(Left(.Field("Explanation"), 80), ";", ",", , , vbTextCompare) & "; " & Trim(Replace(.Field("Reference"), ";", ",", , , vbTextCompare)) &
                       "; " & Format(If(CDec(.Field("TerminalAmount")) = 0, CDec(.Field("TranAmount")), CDec(.Field("TerminalAmount"))), "Fixed") & "; " & .Field("TranCurrency") &
                       If(Len(Trim(.Field("ErrDescription"))) > 0, "; " & Trim(.Field("ErrDescription")), "")
                    Call Me.AddLogEntry(l_strLogLine)
                    Call .NextRec()
                End While
            End With
            l_cdbInsert = Nothing
        End If
        ' True only when the end is reached. Any jump to catch_err leaves the result Nothing.
        l_varReturn = True
' The normal path passes through here as well, with empty messages and no error, so nothing is
' written.
catch_err:
        mErrDescr = Err.Description
        On Error Resume Next
        If strMessage <> "" Or mErrDescr <> "" Then
            ' Appends a dated block with the message and error to the ".err" file next to the
            ' import file and shows the same text.
            l_objFile = New System.IO.StreamWriter(Left(FileName, Len(FileName) - 3) & "err", True)
            Call l_objFile.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & strMessage & vbNewLine & mErrDescr)
            Call l_objFile.Close()
            If Not mCallback Is Nothing Then
                Call mCallback.Notify(124, enuSAFNotifies.SAFNotifyEnableCancel, " ", Nothing)
                Call mCallback.MsgBox(124, strMessage & vbNewLine & mErrDescr, SAFMsgBoxStyle.vbExclamation, "", "", 0)
            End If
        End If
        Err.Clear()
        ISAFImportExportNET_ImportData = l_varReturn
    End Function

    ''' <summary>
    ''' Returns "" for a usable line, "IncorrectVoucher" for a line to drop, or a localized error to
    ''' stage with the row. As a side effect it parses the date, amount, own account, currency and
    ''' reference into the m-prefixed fields.
    ''' </summary>
    Private Function CheckRowData() As String
        CheckRowData = ""

        ' Empty lines, including the one a trailing line break leaves, are dropped.
        If mTBRow = "" Then
            CheckRowData = "IncorrectVoucher"
            Exit Function
        End If
        ' Lines marked "VV" are dropped unless they are record type "1" or a credit. A terminal
        ' ("K") line must be a credit.
        If GetTHField(thFields.thAinetunnus) = "VV" And GetTHField(thFields.thKirjetunnus) <> "1" And GetTHField(thFields.thCD) <> "C" Then
            CheckRowData = "IncorrectVoucher"
            Exit Function
        End If
        If GetTHField(thFields.thOpLiik) = "K" And GetTHField(thFields.thCD) <> "C" Then
            CheckRowData = "IncorrectVoucher"
            Exit Function
        End If
        ' The date comes from thPangaViide. For record types 1 to 3, a prefix matching "2?2" or
        ' "2?1[3-9]" is skipped, e.g. "20240515…" gives DateSerial(24, 5, 15), while "12052300…"
        ' gives DateSerial(12, 5, 23).
        If Len(GetTHField(thFields.thPangaViide)) >= 6 Then
            If GetTHField(thFields.thKirjetunnus) = "1" Or GetTHField(thFields.thKirjetunnus) = "2" Or GetTHField(thFields.thKirjetunnus) = "3" Then
                If Left(GetTHField(thFields.thPangaViide), 3) Like "2?2" Or Left(GetTHField(thFields.thPangaViide), 4) Like "2?1[3-9]" Then
                    mVDate = DateSerial(CInt(Mid(GetTHField(thFields.thPangaViide), 3, 2)), CInt(Mid(GetTHField(thFields.thPangaViide), 5, 2)), CInt(Mid(GetTHField(thFields.thPangaViide), 7, 2)))
                Else
                    mVDate = DateSerial(CInt(Mid(GetTHField(thFields.thPangaViide), 1, 2)), CInt(Mid(GetTHField(thFields.thPangaViide), 3, 2)), CInt(Mid(GetTHField(thFields.thPangaViide), 5, 2)))
                End If
            Else
                ' For other record types the year is taken from characters 1–2, and month and day
                ' from characters 5–8.
                mVDate = DateSerial(CInt(Mid(Left(GetTHField(thFields.thPangaViide), 6), 1, 2)), CInt(Mid(GetTHField(thFields.thPangaViide), 5, 2)), CInt(Mid(GetTHField(thFields.thPangaViide), 7, 2)))
            End If
        End If
        ' The amount is in cents: "000000012345" gives 123.45.
        If GetTHField(thFields.thSumma) <> "" Then mVAmount = CDec(GetTHField(thFields.thSumma)) / 100
        If Len(GetTHField(thFields.thOmaKontonumber)) > 0 Then mOwnerBAcc = GetTHField(thFields.thOmaKontonumber)
        ' Only a 3-letter code is taken. Its ID is looked up for the matching queries; an unknown
        ' code keeps the previous ID.
        If Len(GetTHField(thFields.thValuuta)) = 3 Then
            mCurrency = GetTHField(thFields.thValuuta)
            With mSAFConnect.Parent.InitObject("SELECT ID FROM GRCurrency WHERE Code='" & SQLReplace(mCurrency) & "'", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                If Not .EOF Then mCurrencyID = .Field("ID")
            End With
        End If
        ' The checks run in order and only the first failure is returned: empty reference, a date
        ' before the BANK lock date (stored as an OLE date number), a zero amount, a missing own
        ' account, a missing currency.
        mRefNo = GetTHField(thFields.thKliendiViide)
        If mRefNo = "" Then
            CheckRowData = UIStrings.SStr(UIStrings.safStrings.str_ErrRefNoEmpty)
        ElseIf mVDate < DateTime.FromOADate(mSAFConnect.GetOption(0, "DateFixed", "BANK", 0, False)) Then
            'VDate sama kuupäev või hiljem kui lukustuskuupäev
            CheckRowData = UIStrings.SStr(UIStrings.safStrings.str_ErrVoucherDate)
        ElseIf mVAmount = 0 Then
            CheckRowData = UIStrings.SStr(UIStrings.safStrings.str_ErrAmountIsEmpty)
        ElseIf mOwnerBAcc = "" Then
            CheckRowData = UIStrings.SStr(UIStrings.safStrings.str_ErrOwnerBAccMissing)
        ElseIf mCurrency = "" Then
            CheckRowData = UIStrings.SStr(UIStrings.safStrings.str_ErrCurrencyMissing)
        End If
    End Function

    ''' <summary>
    ''' Cuts a column by its start and width and trims it, e.g. thValuuta is Mid(row, 46, 3). A line
    ''' shorter than the start gives "". Before LoadTHFileFormat the start is 0, Mid raises, and the
    ''' handler returns Nothing, which VB compares equal to "".
    ''' </summary>
    Private Function GetTHField(ByVal FieldIndex As thFields) As String
        On Error GoTo GetTFieldError
        GetTHField = Trim(Mid(mTBRow, THFPos(FieldIndex), THFLen(FieldIndex)))
        Exit Function
GetTFieldError:
        Exit Function
    End Function

    ''' <summary>
    ''' Creates one VDBank voucher for one invoice, order or contract and returns "OK!" or an error
    ''' text. The header takes partner, contract and optional registers from the source; the rows
    ''' either repeat the paid amount or, with RowsFromSourceDoc, copy the invoice's articles and
    ''' taxes. It relies on mSAFConnect, mVTypeID, mVSeriesID and mOwnerBAccID having been set by
    ''' ImportData.
    ''' </summary>
    Public Function CreateVoucher(ByVal SourceID As Long, ByVal VDate As Date, ByVal VAmount As Decimal,
        ByVal OwnerBAcc As String, ByVal CurrencyCode As String, ByVal RefNo As String, ByVal DocNo As String, ByVal Descr As String,
        Optional ByVal SourceIsOrder As Boolean = False, Optional ByVal SourceIsContract As Boolean = False,
        Optional ByVal SourceDocNo As String = "", Optional ByVal Explanation As String = "") As String
        Dim l_dblExchangeRate As Double
        Dim l_intCurrID As Integer
        Dim l_intVoucherID As Integer
        Dim l_strInsertSQL As String = ""
        Dim l_cdbData As ISAFObject
        Dim l_cdbInsert As ISAFObject
        Dim l_cdbBankAccount As ISAFObject
        Dim l_objParams As ISAFParams
        Dim l_cdbSource As ISAFObject
        Dim l_intBAccID As Integer
        Dim l_bolUseRegFromSource As Boolean
        Dim l_bolUseRowsFromSource As Boolean
        Dim l_strSelectSQL As String = ""
        Dim l_strSelectSQL2 As String = ""
        Dim l_bolSeparateTax As Boolean
        Dim l_strApproxProfit As String
        Dim l_strApproxLoss As String

        l_strApproxProfit = ""
        l_strApproxLoss = ""

        On Error GoTo catch_err

        ' RegistersFromSourceDoc and ShareTaxByRows are global options; RowsFromSourceDoc is per
        ' user.
        l_bolUseRegFromSource = mSAFConnect.GetUserOption(0, "VDVoucher", "RegistersFromSourceDoc", 0, False)
        l_bolUseRowsFromSource = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "RowsFromSourceDoc", 0, False)
        l_bolSeparateTax = mSAFConnect.GetUserOption(0, "VDVoucher", "ShareTaxByRows", 0, False)
        ' Articles for rounding profit and loss. A value of 0 becomes the SQL literal NULL.
        If CInt(mSAFConnect.GetUserOption(0, "Default_GRArticle", "ApproximationProfit", 0, False)) = 0 Then
            l_strApproxProfit = "NULL"
        Else
            l_strApproxProfit = mSAFConnect.GetUserOption(0, "Default_GRArticle", "ApproximationProfit", 0, False)
        End If
        If CInt(mSAFConnect.GetUserOption(0, "Default_GRArticle", "ApproximationLoss", 0, False)) = 0 Then
            l_strApproxLoss = "NULL"
        Else
            l_strApproxLoss = mSAFConnect.GetUserOption(0, "Default_GRArticle", "ApproximationLoss", 0, False)
        End If
        ' Register columns to copy. The second select list takes the registers from invoice rows
        ' (R) but the worker from the header (D).
        If l_bolUseRegFromSource Then
            l_strInsertSQL = ", IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5" &
            ", IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
            l_strSelectSQL = ", D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDWorker" &
            ", D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5" &
            ", D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5"
            l_strSelectSQL2 = ", R.IDGRProject, R.IDGRDepartment, R.IDDRStore, D.IDWorker" &
            ", R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5" &
            ", R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5"
        End If

        ' With prepayments blocked for the account, orders and contracts get no voucher, and the
        ' result stays unset because no error was raised.
        If SourceIsOrder Then
            If mNoPrepaymentsInAccount Then
                GoTo catch_err
            Else
                l_cdbSource = mSAFConnect.Parent.InitObject("SELECT D.ID, D.IDGDContract, D.IDOwner, D.IDBRAccount, D.IDPartner, D.PartnerName, D.PartnerAddr" & l_strSelectSQL & " FROM SDOrder D WHERE D.ID=" & SourceID & " ORDER BY D.DocDate", "", "", "", SAFRecordSetType.ADODB)
            End If
        ElseIf SourceIsContract Then
            If mNoPrepaymentsInAccount Then
                GoTo catch_err
            Else
                l_cdbSource = mSAFConnect.Parent.InitObject("SELECT D.ID, D.ID as IDGDContract, D.IDOwner, D.IDBRAccount, D.IDPartner, D.PayerName as PartnerName, '' as PartnerAddr" & l_strSelectSQL & " FROM GDContract D WHERE D.ID=" & SourceID & " ORDER BY D.DocDate", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
            End If
        Else
            l_cdbSource = mSAFConnect.Parent.InitObject("SELECT D.ID, D.IDGDContract AS IDGDContract, D.IDOwner AS IDOwner, D.IDBRAccount, D.IDPartner AS IDPartner, D.PartnerName AS PartnerName, D.PartnerAddr AS PartnerAddr" & l_strSelectSQL & " FROM SDInvoice D WHERE D.ID=" & SourceID & " ORDER BY D.DocDate", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
        End If

        ' A missing key raises KeyNotFoundException, which is ignored, so l_intCurrID stays 0 and
        ' falls through to the database lookup.
        On Error Resume Next
        l_intBAccID = mOwnerBAccID
        l_intCurrID = gCurIDColl(CurrencyCode)
        On Error GoTo catch_err
        ' An unknown currency code fails the voucher. A found one is cached for the later rows.
        If l_intCurrID = 0 Then
            l_cdbData = mSAFConnect.Parent.InitObject("SELECT ID FROM GRCurrency WHERE Code='" & SQLReplace(CurrencyCode) & "'", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
            If l_cdbData.EOF Then
                CreateVoucher = UIStrings.SStr(UIStrings.safStrings.str_ErrInsertRecord)
                GoTo catch_err
            Else
                l_intCurrID = l_cdbData.Field("ID")
                gCurIDColl.Add(CurrencyCode, l_cdbData.Field("id"))
            End If
        End If
        ' Foreign currency uses the day's GRCurValue rate for the voucher date. Without one it
        ' uses FixedRate, but only when DivThreshold is 0; otherwise the voucher fails with a
        ' missing-rate text.
        If l_intCurrID <> mBaseCurrencyID Then
            l_cdbData = mSAFConnect.Parent.InitObject("SELECT C.FixedRate, C.DivThreshold, V.ConversionRate" &
            vbNewLine & "FROM GRCurrency C" & vbNewLine &
            "   LEFT JOIN (SELECT IDGRCurrency, ConversionRate FROM GRCurValue WHERE ChangeDate=" & SQLDate(VDate, False, True) & ") V ON C.ID=V.IDGRCurrency" &
            vbNewLine & "WHERE C.ID=" & l_intCurrID, "", "", "", SAFRecordSetType.saRecordsetReadOnly)
            If Not l_cdbData.EOF Then
                If Not CDec(l_cdbData.Field("ConversionRate")) = 0 Then
                    l_dblExchangeRate = CDec(l_cdbData.Field("ConversionRate"))
                ElseIf Not CDec(l_cdbData.Field("FixedRate")) = 0 And CDec(l_cdbData.Field("DivThresHold")) = 0 Then
                    l_dblExchangeRate = CDec(l_cdbData.Field("FixedRate"))
                Else
                    CreateVoucher = UIStrings.SStr(UIStrings.safStrings.str_ErrRateMissing)
                    GoTo catch_err
                End If
            End If
            l_cdbData = Nothing
        End If

        'GRBankAccount check
        If l_intBAccID = 0 Then
            ' Only when no own account was chosen: find an account with this number in the payment
            ' currency or with no currency.
            l_cdbBankAccount = mSAFConnect.Parent.InitObject("SELECT ID, IDGRCompany, IDBRAccount" &
            vbNewLine & "FROM GRBankAccount" &
            vbNewLine & "WHERE BankAccNo='" & SQLReplace(OwnerBAcc) & "' AND (IDGRCurrency=" & l_intCurrID & " OR IDGRCurrency IS NULL)", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
            If l_cdbBankAccount.EOF Then
                ' No account yet: one is created under the source's owner company in bank
                ' gOwnerBank; a 0 ID fails the voucher.
                l_intBAccID = AddBankAccount(OwnerBAcc, l_cdbSource.Field("IDOwner"), gOwnerBank)
                If l_intBAccID = 0 Then
                    CreateVoucher = UIStrings.SStr(UIStrings.safStrings.str_ErrInsertRecord)
                    GoTo catch_err
                End If
            ElseIf l_cdbBankAccount.Count = 1 And CInt(l_cdbBankAccount.Field("IDGRCompany")) = CInt(l_cdbSource.Field("IDOwner")) Then
                l_intBAccID = l_cdbBankAccount.Field("ID")
                mAccountID = l_cdbBankAccount.Field("IDBRAccount")
            Else
                CreateVoucher = UIStrings.SStr(UIStrings.safStrings.str_ErrInsertRecord)
                GoTo catch_err
            End If
        End If
        'VDBank insert

        l_cdbInsert = mSAFConnect.Parent.InitObject("VDBank", "", "0=1", "", SAFRecordSetType.ADODB)
        ' The '0=1' filter opens VDBank with no rows, giving an empty set to add to. Logging is
        ' disabled around the insert.
        With l_cdbInsert
            'disable logging
            Call .Execute("DisableLogging", Nothing, 0)

            Call .AddNew()
            .Field("IDEREmployee") = SAFServFunctions.GetEmployeeID(mSAFConnect)
            .Field("IDSAFUser") = mSAFConnect.UserID
            .Field("IDGRDocType") = mVTypeID
            .Field("IDGRDocSeries") = mVSeriesID
            .Field("DocDate") = VDate
            .Field("DealDate") = VDate
            .Field("IsOutGo") = False
            .Field("DocName") = "VDBank"
            .Field("ReferenceNo") = Trim(RefNo)
            ' May be replaced below by the SourceDocNo passed in.
            .Field("SourceDocNo") = Trim(DocNo)
            If l_intCurrID <> mBaseCurrencyID Then .Field("ExchangeRate") = l_dblExchangeRate
            .Field("IDOwnerBAcc") = l_intBAccID
            .Field("IDGRCurrency") = l_intCurrID
            .Field("IDPartner") = l_cdbSource.Field("IDPartner")
            .Field("PartnerName") = l_cdbSource.Field("PartnerName")
            .Field("PartnerAddr") = l_cdbSource.Field("PartnerAddr")
            .Field("IDGDContract") = l_cdbSource.Field("IDGDContract")
            ' The ledger account is set only when the FillBRAccount option is on and an account
            ' was found by number.
            If CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "FillBRAccount", 0, False)) And Not mAccountID = 0 Then
                .Field("IDBRAccount") = mAccountID
            End If
            If l_bolUseRegFromSource Then
                .Field("IDGRProject") = l_cdbSource.Field("IDGRProject")
                .Field("IDGRDepartment") = l_cdbSource.Field("IDGRDepartment")
                .Field("IDDRStore") = l_cdbSource.Field("IDDRStore")
                .Field("IDWorker") = l_cdbSource.Field("IDWorker")
                .Field("IDGARegister1") = l_cdbSource.Field("IDGARegister1")
                .Field("IDGARegister2") = l_cdbSource.Field("IDGARegister2")
                .Field("IDGARegister3") = l_cdbSource.Field("IDGARegister3")
                .Field("IDGARegister4") = l_cdbSource.Field("IDGARegister4")
                .Field("IDGARegister5") = l_cdbSource.Field("IDGARegister5")
                .Field("IDGBRegister1") = l_cdbSource.Field("IDGBRegister1")
                .Field("IDGBRegister2") = l_cdbSource.Field("IDGBRegister2")
                .Field("IDGBRegister3") = l_cdbSource.Field("IDGBRegister3")
                .Field("IDGBRegister4") = l_cdbSource.Field("IDGBRegister4")
                .Field("IDGBRegister5") = l_cdbSource.Field("IDGBRegister5")
            End If
            ' An Explanation passed in replaces the statement text.
            .Field("Explanation") = Trim(Descr)
            If SourceDocNo <> "" Then .Field("SourceDocNo") = Trim(SourceDocNo)
            If Explanation <> "" Then .Field("Explanation") = Explanation

            ' Update stores the record, after which its new ID can be read. When the record is
            ' invalid, the text from Attributes(37) becomes the result and no rows are written.
            Call .Update()
            l_intVoucherID = .Field("ID")
            If .IsValid Then
                ' The audit log entry is written only when GetAudit returns the value it was asked
                ' for, 8.
                If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                    Call mSAFConnect.WriteLog(LogActionEnum.LOGACTION_ADD, "VDBank", l_intVoucherID,
                        "VDBank Added ID:" & l_intVoucherID & vbNewLine & "From: Telebank", "", 0)
                End If
            Else
                CreateVoucher = .Attributes(37)
                GoTo catch_err
            End If

            'enable logging
            Call .Execute("EnableLogging", Nothing, 0)
        End With

        'VDVoucherRow insert
        If SourceIsOrder Then
            ' Order and contract prepayments point IDSourceDoc at the voucher itself and book the
            ' full amount against the source's partner and account.
            Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Amount, IDGRCurrency, IDGRCompany, IDBRAccount" & l_strInsertSQL & ") SELECT " & l_intVoucherID & ", " & l_intVoucherID & ", " & SQLDouble(VAmount) & ", " & If(l_intCurrID = 0, "NULL", CStr(l_intCurrID)) & ", D.IDPartner, D.IDBRAccount" & l_strSelectSQL & " FROM SDOrder D WHERE D.ID=" & l_cdbSource.Field("ID"), SQLExecuteEnum.seExecuteNoRecords)
        ElseIf SourceIsContract Then
            Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Amount, IDGRCurrency, IDGRCompany, IDBRAccount" & l_strInsertSQL & ") SELECT " & l_intVoucherID & ", " & l_intVoucherID & ", " & SQLDouble(VAmount) & ", " & If(l_intCurrID = 0, "NULL", CStr(l_intCurrID)) & ", D.IDPartner, D.IDBRAccount" & l_strSelectSQL & " FROM GDContract D WHERE D.ID=" & l_cdbSource.Field("ID"), SQLExecuteEnum.seExecuteNoRecords)
        ElseIf l_bolUseRowsFromSource Then
            ' Copies the invoice's rounding difference as its own row, when it is non-zero. The
            ' article is chosen by sign: the profit article when it is positive, the loss article
            ' otherwise.
            Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IDGRCurrency, IDGRCompany, IDBRAccount, Amount" & vbNewLine & ", IDGRArticle" & vbNewLine & l_strInsertSQL & ")" &
                vbNewLine & "SELECT " & l_intVoucherID & ", D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount, D.ApproxDifference" &
                vbNewLine & If(l_strApproxProfit = "NULL" And l_strApproxLoss = "NULL", ", NULL", ", case when D.ApproxDifference>0 then " & l_strApproxProfit & " else " & l_strApproxLoss & " end") & vbNewLine &
                l_strSelectSQL & vbNewLine & "FROM SDInvoice D" & vbNewLine & "WHERE D.ID=" & l_cdbSource.Field("ID") & " AND D.ApproxDifference<>0", 0)
            If l_bolSeparateTax Then
                ' Tax is spread over the article rows in proportion to amount: a row of 100 on an
                ' invoice of 200 with 40 tax gets 100 + 100/200 × 40 = 120. Rows whose article has
                ' a master article are merged under that master.
                Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSDInvoiceRow, IDSourceDoc, IDGRCurrency, IDGRCompany, IDBRAccount, IDGRArticle, Amount" & vbNewLine & l_strInsertSQL & ")" &
                    vbNewLine & "SELECT " & l_intVoucherID & ", case when A.IDMasterArticle is null then R.ID else NULL end, D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount" &
                    vbNewLine & "   , isnull(A.IDMasterArticle,A.ID)" &
                    vbNewLine & "   , SUM(R.Amount)+case when isnull(DR.Amount,0)=0 then 0 else SUM(R.Amount)/DR.Amount*DT.Amount end" &
                    vbNewLine & l_strSelectSQL2 & vbNewLine & "FROM SDInvoice D INNER JOIN SDInvoiceRow R ON D.ID=R.IDSDInvoice" &
                    vbNewLine & "   INNER JOIN (SELECT RR.IDSDInvoice AS DocID, SUM(RR.Amount) AS Amount FROM SDInvoiceRow RR GROUP BY RR.IDSDInvoice) DR ON DR.DocID=D.ID" &
                    vbNewLine & "   INNER JOIN (SELECT RR.IDGDocument AS DocID, SUM(RR.TaxAmount) AS Amount FROM GDTax RR GROUP BY RR.IDGDocument) DT ON DT.DocID=D.ID" &
                    vbNewLine & "   INNER JOIN GRArticle A ON A.ID=R.IDGRArticle" &
                    vbNewLine & "WHERE D.ID=" & l_cdbSource.Field("ID") & " AND R.Amount<>0" &
                    vbNewLine & "GROUP BY case when A.IDMasterArticle is null then R.ID else NULL end, D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount" &
                    vbNewLine & "   , isnull(A.IDMasterArticle,A.ID), DR.Amount, DT.Amount" & vbNewLine & l_strSelectSQL2, SQLExecuteEnum.seExecuteNoRecords)
            Else
                ' Without spreading, each tax class gets a row with its tax amount, and then each
                ' article or master article gets a row with its net amount.
                Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IDGRCurrency, IDGRCompany, IDBRAccount, IDGRArticle, Amount" & l_strInsertSQL & ") SELECT " & l_intVoucherID & ", D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount, T.IDTaxClass, B.TaxAmount" & l_strSelectSQL & " FROM (SDInvoice D INNER JOIN GDTax B ON D.ID=B.IDGDocument) INNER JOIN GRTax T ON T.ID=B.IDGRTax WHERE D.ID=" & l_cdbSource.Field("ID") & " AND B.TaxAmount<>0", 0)
                Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSDInvoiceRow, IDSourceDoc, IDGRCurrency, IDGRCompany, IDBRAccount, IDGRArticle, Amount" & vbNewLine & l_strInsertSQL & ")" &
                    vbNewLine & "SELECT " & l_intVoucherID & ", case when A.IDMasterArticle is null then R.ID else NULL end, D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount" &
                    vbNewLine & "   , isnull(A.IDMasterArticle,A.ID)" &
                    vbNewLine & "   , SUM(R.Amount)" &
                    vbNewLine & l_strSelectSQL2 & vbNewLine & "FROM SDInvoice D INNER JOIN SDInvoiceRow R ON D.ID=R.IDSDInvoice" &
                    vbNewLine & "   INNER JOIN GRArticle A ON A.ID=R.IDGRArticle" &
                    vbNewLine & "WHERE D.ID=" & l_cdbSource.Field("ID") & " AND R.Amount<>0" &
                    vbNewLine & "GROUP BY case when A.IDMasterArticle is null then R.ID else NULL end, D.ID, D.IDGRCurrency, D.IDPartner, D.IDBRAccount" &
                    vbNewLine & "   , isnull(A.IDMasterArticle,A.ID)" & vbNewLine & l_strSelectSQL2, SQLExecuteEnum.seExecuteNoRecords)
            End If
        Else
            ' Default: one row with the paid amount against the invoice.
            Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Amount, IDGRCurrency, IDGRCompany, IDBRAccount" & l_strInsertSQL & ") SELECT " & l_intVoucherID & ", D.ID, " & SQLDouble(VAmount) & ", " & If(l_intCurrID = 0, "NULL", CStr(l_intCurrID)) & ", D.IDPartner, D.IDBRAccount" & l_strSelectSQL & " FROM SDInvoice D WHERE D.ID=" & l_cdbSource.Field("ID"), SQLExecuteEnum.seExecuteNoRecords)
        End If
        ' AfterUpdate with the voucher ID lets the VDBank object process the finished voucher with
        ' its rows.
        l_objParams = mSAFConnect.Parent.newISAFParams()
        SAFServFunctions.ParamsValue(l_objParams, "ID", "1") = l_intVoucherID
        Call l_cdbInsert.Execute("AfterUpdate", l_objParams, 0)
        CreateVoucher = "OK!"
catch_err:
        ' Any raised error replaces the result with its description.
        If Err.Number <> 0 Then CreateVoucher = Err.Description
        l_cdbData = Nothing
        l_cdbSource = Nothing
        l_cdbInsert = Nothing
        l_objParams = Nothing
    End Function

    ''' <summary>
    ''' Turns staged rows into vouchers, one per group: per partner, currency and date for terminal
    ''' (K) or cash (M) rows, otherwise per reference, currency and date for reference rows. Each
    ''' group's amount is spread over the partner's or reference's open invoices, and anything left
    ''' becomes a row against the voucher itself. Processed staging rows get RowError 'OK!' and
    ''' IDSDInvoice -1. Returns "OK!" or an error text.
    ''' </summary>
    Public Function CreatePayments(Optional ByVal CreateTerminalPayments As Boolean = False, Optional ByVal CreateCashPayments As Boolean = False,
        Optional ByVal SourceDocNo As String = "", Optional ByVal Explanation As String = "") As String
        Dim l_decRowAmount As Decimal
        Dim l_datLastDate As Date
        Dim l_dblCurRate As Double
        Dim l_decPaymentAmount As Decimal
        Dim l_decDocAmount As Decimal
        Dim l_intBaseCurrencyID As Integer
        Dim l_bolDisablePrepayments As Boolean
        Dim l_decUseInvoice As Decimal
        Dim l_dblExchangeRate As Double
        Dim l_intVoucherID As Integer
        Dim l_strImportByDate As String
        Dim l_intCount As Integer
        Dim l_strInsertSQL As String
        Dim l_bolWriteInvoice As Boolean
        Dim l_cdbData As ISAFObject
        Dim l_cdbData2 As ISAFObject
        Dim l_cdbInvoices As ISAFObject = Nothing
        Dim l_cdbError As ISAFObject
        Dim l_cdbVoucher As ISAFObject
        Dim l_strTempTable As String
        Dim l_objParams As ISAFParams
        Dim l_strDocOrder As String
        Dim l_strOrderOnImport As String
        Dim l_intReferenceCurrencyID As Integer
        Dim l_bolUseRegFromSource As Boolean
        Dim l_strAdditionalSQL As String = ""
        Dim l_decAmount As Decimal
        Dim l_strCheckInvoices2 As String = ""
        Dim l_decRowAmountFull As Decimal

        l_strInsertSQL = ""
        l_intCount = 0
        l_strImportByDate = ""
        l_strOrderOnImport = ""
        l_strDocOrder = ""
        l_strTempTable = ""
        'DECLARING ERRORHANDLER
        On Error GoTo catch_err

        l_intBaseCurrencyID = mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)   'Read base currency ID from options
        l_intReferenceCurrencyID = mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)   'Read reference currency ID from options
        l_bolUseRegFromSource = mSAFConnect.GetUserOption(0, "VDVoucher", "RegistersFromSourceDoc", 0, False)
        l_bolDisablePrepayments = mSAFConnect.GetUserOption(0, "VDVoucher", "DisablePrepayments", 0, False)
        l_strImportByDate = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "ImportByDate", "", False)
        l_strOrderOnImport = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "OrderOnImport", "", False)
        ' The due date (PromptDate) or the document date decides which invoice is paid first.
        If l_strImportByDate = "PromptDate" Then
            l_strDocOrder = "PromptDate"
        Else
            l_strDocOrder = "DocDate"
        End If
        ' Ordering rules. An invoice counts as overdue when its due date is set and before the
        ' payment date and it is either unpaid by that date or already partly paid on time.
        ' DebtInvPenalty puts overdue non-penalty invoices first and penalty invoices last;
        ' DebtPenaltyInv puts overdue first, then penalty invoices; PenaltyDebtInv puts penalty
        ' invoices first, then overdue ones.
        If l_strOrderOnImport = "DebtInvPenalty" Then
            l_strDocOrder = " ORDER BY case when (PaidAmount2>0 OR TotalAmount>PaidAmount2) and PenaltyInvoice=0 and PromptDate>cast('1899-12-30T00:00:00' as datetime) and PromptDate<VDate then 0 else 1 end, PenaltyInvoice, " & l_strDocOrder
        ElseIf l_strOrderOnImport = "DebtPenaltyInv" Then
            l_strDocOrder = " ORDER BY case when (PaidAmount2>0 OR TotalAmount>PaidAmount2) and PenaltyInvoice=0 and PromptDate>cast('1899-12-30T00:00:00' as datetime) and PromptDate<VDate then 0 else 1 end, PenaltyInvoice DESC, " & l_strDocOrder
        ElseIf l_strOrderOnImport = "PenaltyDebtInv" Then
            l_strDocOrder = " ORDER BY PenaltyInvoice DESC, case when (PaidAmount2>0 OR TotalAmount>PaidAmount2) and PromptDate>cast('1899-12-30T00:00:00' as datetime) and PromptDate<VDate then 0 else 1 end, " & l_strDocOrder
        Else
            l_strDocOrder = " ORDER BY " & l_strDocOrder
        End If
        ' Those rules sort on computed columns, so candidates are copied into a per-user temp
        ' table for each group.
        If l_strOrderOnImport <> "" Then
            l_strTempTable = "tmpCreatePayments_" & mSAFConnect.UserID
            On Error Resume Next
            Call mSAFConnect.ExecuteSQL("DROP TABLE " & l_strTempTable, SQLExecuteEnum.seExecuteNoRecords)
            On Error GoTo catch_err
            Call mSAFConnect.ExecuteSQL("CREATE TABLE " & l_strTempTable & "(ID int, DocDate datetime, PromptDate datetime, VDate datetime, IDGRCurrency int" &
                   vbNewLine & "   , TotalAmount money, PaidAmount money, PaidAmount2 money, PenaltyInvoice int)", SQLExecuteEnum.seExecuteNoRecords)
        End If
        If l_bolUseRegFromSource Then
            l_strInsertSQL = ", IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5" &
            ", IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
            l_strAdditionalSQL = ", D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDWorker" &
            ", D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5" &
            ", D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5"
        End If
        ' The '0=1' filter opens VDBank with no rows; all vouchers of this call are added through
        ' it.
        l_cdbVoucher = mSAFConnect.Parent.InitObject("VDBank", "", "0=1", "", SAFRecordSetType.ADODB)
        ' At most two passes. A second pass runs only when the first paid invoices that staged
        ' rows had claimed; those claims were released, so the second pass distributes them by
        ' reference.
        While True
            If l_intCount > 1 Then
                CreatePayments = "OK!"
                GoTo catch_err
            Else
                l_intCount = l_intCount + 1
            End If

            If CreateTerminalPayments Or CreateCashPayments Then
                ' An inner join with GRCompany leaves out rows with no partner. The sums give the
                ' net (VAmount) and gross (TerminalAmount) totals of each group.
                l_cdbData = mSAFConnect.Parent.InitObject("SELECT T.IDGRCompany, T.VDate, MAX(T.ReferenceNo) AS ReferenceNo" &
                ", MAX(T.VDocNo) AS DocNo, T.Valuuta, CUR.ID AS IDGRCurrency, SUM(T.VAmount) AS Amount" &
                ", SUM(T.TerminalAmount) AS TerminalAmount FROM (" & mPaymentTable & " T INNER JOIN GRCompany C ON C.ID=T.IDGRCompany)" &
                " LEFT JOIN GRCurrency CUR ON CUR.Code=T.Valuuta" &
                " WHERE T.RowMark=" & If(CreateCashPayments, "'M'", "'K'") &
                " GROUP BY T.IDGRCompany, T.Valuuta, CUR.ID, C.Name, C.LocationAddr, T.VDate", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
            Else
                ' Reference groups take rows marked "I" that are not tied to one invoice and have
                ' at least one open invoice, with the lowest partner ID of those invoices. ISum
                ' and PSum are added only when prepayments are limited.
                l_cdbData = mSAFConnect.Parent.InitObject("SELECT T.ReferenceNo, T.VDate, MAX(T.VDocNo) AS DocNo, T.Valuuta" &
                ", CUR.ID AS IDGRCurrency, (SELECT MIN(X.IDPartner) FROM SDInvoice X WHERE X.ReferenceNo=T.ReferenceNo AND X.DocState<>'F') AS IDGRCompany" &
                ", '' AS PartnerName, '' AS PartnerAddr, SUM(T.VAmount) AS Amount, SUM(T.VAmount) AS TerminalAmount" &
                If(l_bolDisablePrepayments Or mNoPrepaymentsInAccount, ", (SELECT SUM(X.TotalAmount) FROM SDInvoice X WHERE X.ReferenceNo=T.ReferenceNo AND X.DocState<>'F') AS ISum" &
                 ", (SELECT SUM(Y.DocAmount) FROM SDInvoice X INNER JOIN VDVoucherRow Y ON X.ID=Y.IDSourceDoc" &
                 " WHERE X.ReferenceNo=T.ReferenceNo AND X.DocState<>'F') AS PSum", "") &
                " FROM " & mPaymentTable & " T LEFT JOIN GRCurrency CUR ON CUR.Code=T.Valuuta" &
                " WHERE T.RowMark='I' AND T.ReferenceNo<>'' AND T.IDSDInvoice IS NULL" &
                " AND (SELECT COUNT(*) FROM SDInvoice X WHERE X.ReferenceNo=T.ReferenceNo AND X.DocState<>'F')>0" &
                " GROUP BY T.IDGRCompany, T.ReferenceNo, T.Valuuta, CUR.ID, T.VDate", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
            End If
            With l_cdbVoucher
                While Not l_cdbData.EOF
                    ' With DisablePrepayments set, or prepayments blocked for this account, a
                    ' group that exceeds what is still open on its reference is skipped whole,
                    ' and no voucher is made. Example: invoices of 100 with 30 paid leave 70,
                    ' so a group of 80 is skipped. AndAlso matters here: ISum and PSum are
                    ' selected only when one of those flags is set, and only for reference
                    ' groups, so terminal and cash groups are never skipped.
                    If (l_bolDisablePrepayments Or mNoPrepaymentsInAccount) AndAlso Not (CreateTerminalPayments Or CreateCashPayments) AndAlso CDec(l_cdbData.Field("Amount")) > CDec(l_cdbData.Field("ISum")) - CDec(l_cdbData.Field("PSum")) Then
                        GoTo label_0
                    End If
                    Call .Execute("DisableLogging", Nothing, 0)
                    Call .AddNew()
                    .Field("IDEREmployee") = SAFServFunctions.GetEmployeeID(mSAFConnect)
                    .Field("IDSAFUser") = mSAFConnect.UserID
                    ' Terminal vouchers use the terminal document type; the series is shared.
                    If CreateTerminalPayments Then
                        .Field("IDGRDocType") = mTerminalDocTypeID
                    Else
                        .Field("IDGRDocType") = mVTypeID
                    End If
                    .Field("IDGRDocSeries") = mVSeriesID
                    .Field("IsOutGo") = False

                    .Field("DocName") = "VDBank"
                    .Field("DocDate") = l_cdbData.Field("VDate")
                    .Field("DealDate") = l_cdbData.Field("VDate")
                    .Field("ReferenceNo") = Trim(l_cdbData.Field("ReferenceNo"))
                    .Field("SourceDocNo") = Trim(l_cdbData.Field("DocNo"))
                    If Not SourceDocNo = "" Then .Field("SourceDocNo") = Trim(SourceDocNo)
                    If Not Explanation = "" Then .Field("Explanation") = Explanation
                    .Field("IDOwnerBAcc") = mOwnerBAccID
                    .Field("IDGRCurrency") = l_cdbData.Field("IDGRCurrency")
                    .Field("IDPartner") = l_cdbData.Field("IDGRCompany")
                    ' After Update the voucher's own exchange rate is read back; it is used below
                    ' to convert rows in other currencies.
                    Call .Update()
                    l_intVoucherID = .Field("ID")
                    l_dblExchangeRate = CDec(.Field("ExchangeRate"))
                    If .IsValid Then
                        If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                            Call mSAFConnect.WriteLog(LogActionEnum.LOGACTION_ADD, "VDBank", l_intVoucherID,
                                "VDBank Added ID:" & l_intVoucherID & vbNewLine & "From: Telebank", "", 0)
                        End If
                    Else
                        CreatePayments = .Attributes(37)
                        GoTo catch_err
                    End If
                    l_decPaymentAmount = 0
                    l_decAmount = 0
                    l_bolWriteInvoice = False
                    If CreateTerminalPayments Or CreateCashPayments Then
                        ' Detail rows of a terminal or cash group, rows already tied to an invoice
                        ' first (DESC puts NULLs last in SQL Server), then by document date.
                        l_cdbData2 = mSAFConnect.Parent.InitObject("SELECT T.RowID, T.IDSDInvoice, T.DocDate, T.ReferenceNo, T.VDocNo" &
                        ", T.VAmount AS Amount, T.TerminalAmount, T.Sisu FROM " & mPaymentTable & " T" &
                        " WHERE T.IDGRCompany=" & l_cdbData.Field("IDGRCompany") &
                        " AND T.Valuuta='" & SQLReplace(CStr(l_cdbData.Field("Valuuta"))) & "' AND T.VDate=" & SQLDate(l_cdbData.Field("VDate"), False, True) &
                        " AND T.RowMark=" & If(CreateCashPayments, "'M'", "'K'") & " ORDER BY T.IDSDInvoice DESC, T.DocDate", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                    Else
                        ' Detail rows of a reference group, leaving out rows already processed
                        ' (-1).
                        l_cdbData2 = mSAFConnect.Parent.InitObject("SELECT T.RowID, T.IDSDInvoice, T.DocDate, T.ReferenceNo, T.VDocNo" &
                        ", T.VAmount AS Amount, T.VAmount AS TerminalAmount, T.Sisu FROM " & mPaymentTable & " T" &
                        " WHERE T.ReferenceNo='" & SQLReplace(CStr(l_cdbData.Field("ReferenceNo"))) & "' AND T.Valuuta='" & SQLReplace(CStr(l_cdbData.Field("Valuuta"))) & "' AND T.VDate=" & SQLDate(l_cdbData.Field("VDate"), False, True) &
                        " AND isnull(T.IDSDInvoice,0)<>-1" &
                        " ORDER BY T.DocDate", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                    End If
                    While Not l_cdbData2.EOF
                        ' A row already tied to one invoice is booked directly against it at
                        ' label_row.
                        If CInt(l_cdbData2.Field("IDSDInvoice")) > 0 Then GoTo label_row
                        ' Net and gross amounts are added up, so anything not yet placed from
                        ' earlier rows is carried into this row.
                        l_decPaymentAmount = l_decPaymentAmount + CDec(l_cdbData2.Field("Amount"))
                        l_decAmount = l_decAmount + CDec(l_cdbData2.Field("TerminalAmount"))
                        ' When the previous row left an invoice partly paid and this row has the
                        ' same date, that invoice cursor is kept rather than reloaded.
                        If l_bolWriteInvoice = True And CDate(l_cdbData2.Field("DocDate")) = l_datLastDate Then
                            'Skip
                        Else
                            l_decRowAmount = 0
                            If CreateTerminalPayments Then
                                ' Terminal rows pay the partner's open invoices of the terminal
                                ' date.
                                l_cdbInvoices = mSAFConnect.Parent.InitObject("SELECT D.ID, D.TotalAmount, D.IDGRCurrency" &
                                ", (SELECT SUM(X.DocAmount) FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc) AS PaidAmount" &
                                " FROM SDInvoice D WHERE D.DocDate=" & SQLDate(l_cdbData2.Field("DocDate"), False, True) & " AND D.IDPartner=" & l_cdbData.Field("IDGRCompany") & " AND D.DocState<>'F'", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                            ElseIf CreateCashPayments Then
                                ' An empty set, so a cash deposit always goes whole to the
                                ' prepayment row.
                                l_cdbInvoices = mSAFConnect.Parent.InitObject("SELECT * FROM SDInvoice WHERE 1=0", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                            Else
                                If mImportToRegularInvoices Then
                                    l_cdbInvoices = mSAFConnect.Parent.InitObject("SELECT D.ID, D.TotalAmount, D.IDGRCurrency" &
                                    ", (SELECT SUM(X.DocAmount) FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc) AS PaidAmount" &
                                    " FROM SDInvoice D WHERE D.ReferenceNo='" & SQLReplace(Trim(l_cdbData.Field("ReferenceNo"))) & "' AND D.DocState<>'F'" &
                                    " AND NOT exists(SELECT * FROM " & mPaymentTable & " X WHERE D.ID=X.IDSDInvoice) ORDER BY D.APInvoice", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                                Else
                                    If l_strOrderOnImport <> "" Then
                                        Call mSAFConnect.ExecuteSQL("DELETE FROM " & l_strTempTable, 0)
                                        ' Refills the temp table with this reference's open
                                        ' invoices. It adds the amount paid so far (PaidAmount),
                                        ' the amount paid on or before the due date (PaidAmount2)
                                        ' and whether any invoice row has a penalty, then sorts by
                                        ' l_strDocOrder.
                                        Call mSAFConnect.ExecuteSQL("INSERT INTO " & l_strTempTable & "(ID, DocDate, PromptDate, VDate, IDGRCurrency, TotalAmount" &
                                    vbNewLine & "   , PaidAmount" & vbNewLine &
                                    "   , PaidAmount2" & vbNewLine &
                                    "   , PenaltyInvoice)" & vbNewLine &
                                    "SELECT D.ID, D.DocDate, D.PromptDate, " & SQLDate(l_cdbData.Field("VDate"), False, True) & ", D.IDGRCurrency, D.TotalAmount" &
                                    vbNewLine & "   , isnull((SELECT SUM(X.DocAmount) FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc),0)" &
                                    vbNewLine & "   , isnull((SELECT SUM(X.DocAmount) FROM VDVoucherRow X INNER JOIN GDocument Y ON Y.ID=X.IDVDVoucher WHERE D.ID=X.IDSourceDoc AND D.PromptDate>=Y.DocDate),0)" &
                                    vbNewLine & "   , case when EXISTS(SELECT * FROM SDInvoiceRow X INNER JOIN SDInvoiceRowPenalty Y ON X.ID=Y.IDSDInvoiceRow WHERE D.ID=X.IDDoc) then 1 else 0 end" &
                                    vbNewLine & "FROM SDInvoice D" &
                                    vbNewLine & "WHERE D.ReferenceNo='" & SQLReplace(Trim(l_cdbData.Field("ReferenceNo"))) & "' AND D.DocState<>'F'" &
                                    vbNewLine & "   AND NOT exists(SELECT * FROM " & mPaymentTable & " X WHERE D.ID=X.IDSDInvoice)" &
                                    vbNewLine & "   AND ((D.IDGRCurrency=" & l_intBaseCurrencyID & If(l_intReferenceCurrencyID = 0, "", " OR D.IDGRCurrency=" & l_intReferenceCurrencyID) & ") OR D.IDGRCurrency=" & l_cdbData.Field("IDGRCurrency") & ")", SQLExecuteEnum.seExecuteNoRecords)
                                        l_cdbInvoices = mSAFConnect.Parent.InitObject("SELECT ID, TotalAmount, PaidAmount, IDGRCurrency FROM " & l_strTempTable & l_strDocOrder, "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                                    Else
                                        l_cdbInvoices = mSAFConnect.Parent.InitObject("SELECT D.ID, D.TotalAmount, D.IDGRCurrency" &
                                            ", (SELECT SUM(X.DocAmount) FROM VDVoucherRow X WHERE D.ID=X.IDSourceDoc) AS PaidAmount" &
                                            " FROM SDInvoice D WHERE D.ReferenceNo='" & SQLReplace(Trim(l_cdbData.Field("ReferenceNo"))) & "' AND D.DocState<>'F'" &
                                            " AND ((D.IDGRCurrency=" & l_intBaseCurrencyID & If(l_intReferenceCurrencyID = 0, "", " OR D.IDGRCurrency=" & l_intReferenceCurrencyID) & ") OR D.IDGRCurrency=" & l_cdbData.Field("IDGRCurrency") & ")" &
                                            " AND NOT exists(SELECT * FROM " & mPaymentTable & " X WHERE D.ID=X.IDSDInvoice)" & l_strDocOrder, "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                                    End If
                                End If
                            End If
                        End If
                        ' Only terminal rows keep a separate gross amount; the others distribute
                        ' the net sum.
                        If Not CreateTerminalPayments Then
                            l_decAmount = l_decPaymentAmount
                        End If
                        l_bolWriteInvoice = False
                        ' Runs until the invoices run out or the gross amount is used up.
                        While Not (l_cdbInvoices.EOF Or l_decAmount = 0)
                            ' The open balance is read only for a fresh invoice; a partly paid one
                            ' keeps the balance carried over.
                            If l_decRowAmount = 0 Then l_decRowAmount = CDec(l_cdbInvoices.Field("TotalAmount")) - CDec(l_cdbInvoices.Field("PaidAmount"))
                            ' An EUR payment against an invoice in another currency that is the
                            ' base or reference currency divides the balance by the fixed 15.6466;
                            ' every other case uses 1.
                            If CStr(l_cdbData.Field("Valuuta")) = "EUR" And Not CInt(l_cdbData.Field("IDGRCurrency")) = CInt(l_cdbInvoices.Field("IDGRCurrency")) _
                                And (CInt(l_cdbInvoices.Field("IDGRCurrency")) = l_intBaseCurrencyID Or CInt(l_cdbInvoices.Field("IDGRCurrency")) = l_intReferenceCurrencyID) Then
                                l_dblCurRate = 15.6466
                            Else
                                l_dblCurRate = 1
                            End If
                            ' The invoice is bigger than what is left, so the whole rest is booked
                            ' on it. Rate 1, balance 150, gross 100, net 98: the row gets 98 with
                            ' difference 2, and 50 stays open. The invoice cursor stays in place
                            ' for the next row.
                            If CDbl(SAFServFunctions.Round(l_decRowAmount / l_dblCurRate, 2)) > l_decAmount Then
                                l_decRowAmount = l_decRowAmount - CDec(SAFServFunctions.Round(l_decAmount * l_dblCurRate, 2))
                                l_decRowAmountFull = l_decPaymentAmount
                                l_decUseInvoice = CDec(SAFServFunctions.Round(l_decAmount * l_dblCurRate, 2)) - CDec(SAFServFunctions.Round(l_decPaymentAmount * l_dblCurRate, 2))
                                l_decPaymentAmount = 0
                                l_decAmount = 0
                                l_bolWriteInvoice = True
                            Else
                                ' Exact match: the row gets the net payment and gross minus net as
                                ' difference, and both amounts end at zero.
                                If CDbl(SAFServFunctions.Round(l_decRowAmount / l_dblCurRate, 2)) = l_decAmount Then
                                    l_decRowAmountFull = l_decPaymentAmount
                                    l_decUseInvoice = l_decAmount - l_decPaymentAmount
                                    l_decPaymentAmount = 0
                                Else
                                    ' The invoice is paid in full and the fee is split by the
                                    ' row's net/gross ratio. With balance 40, net 98 and gross
                                    ' 100, the row gets 39.20 with difference 0.80, leaving 58.80
                                    ' net and 60 gross for the next invoice.
                                    l_decRowAmountFull = CDec(SAFServFunctions.Round(CDec(SAFServFunctions.Round(l_decRowAmount / l_dblCurRate, 2)) * (CDec(l_cdbData2.Field("Amount")) / CDec(l_cdbData2.Field("TerminalAmount"))), 2))
                                    l_decUseInvoice = CDec(SAFServFunctions.Round(l_decRowAmount / l_dblCurRate, 2)) - l_decRowAmountFull
                                    l_decPaymentAmount = l_decPaymentAmount - l_decRowAmountFull
                                End If
                                l_decAmount = l_decAmount - CDec(SAFServFunctions.Round(l_decRowAmount / l_dblCurRate, 2))
                                l_decRowAmount = 0
                            End If
                            ' Terminal rows store the fee as ApproxDifference.
                            If l_decRowAmountFull <> 0 Or l_decUseInvoice <> 0 Then
                                If CreateTerminalPayments Then
                                    Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount, ApproxDifference, IDGRCurrency, IDGRCompany, IDBRAccount" & l_strInsertSQL & ") SELECT " & l_intVoucherID & ", D.ID, '" & Replace(Trim(l_cdbData2.Field("Sisu")), "'", "''", , , vbTextCompare) & "', " & SQLDouble(l_decRowAmountFull) & ", " & SQLDouble(l_decUseInvoice) & ", " & l_cdbData.Field("IDGRCurrency") & ", " & l_cdbData.Field("IDGRCompany") & ", D.IDBRAccount" & l_strAdditionalSQL & " FROM SDInvoice D WHERE D.ID=" & l_cdbInvoices.Field("ID"), 0)
                                Else
                                    Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount, IDGRCurrency, IDGRCompany, IDBRAccount" & l_strInsertSQL & ") SELECT " & l_intVoucherID & ", D.ID, '" & Replace(Trim(l_cdbData2.Field("Sisu")), "'", "''", , , vbTextCompare) & "', " & SQLDouble(l_decRowAmountFull) & ", " & l_cdbData.Field("IDGRCurrency") & ", " & l_cdbData.Field("IDGRCompany") & ", D.IDBRAccount" & l_strAdditionalSQL & " FROM SDInvoice D WHERE D.ID=" & l_cdbInvoices.Field("ID"), 0)
                                    ' The paid invoice is recorded, and any staged claim on it is
                                    ' released, so a second pass distributes those rows by
                                    ' reference instead.
                                    l_strCheckInvoices2 = l_strCheckInvoices2 & "," & l_cdbInvoices.Field("ID")
                                    Call mSAFConnect.ExecuteSQL("UPDATE " & mPaymentTable & " SET IDSDInvoice=NULL WHERE IDSDInvoice=" & l_cdbInvoices.Field("ID"), 0)
                                End If
                            End If
                            ' A partly paid invoice stays current; otherwise the cursor moves on.
                            If Not l_bolWriteInvoice Then
                                Call l_cdbInvoices.NextRec()
                            End If
                        End While
                        If Not l_bolWriteInvoice Then l_cdbInvoices = Nothing
                        ' Whatever is left after every invoice becomes a row against the
                        ' voucher itself (IDSourceDoc = voucher ID), which keeps an
                        ' overpayment as a prepayment. A terminal row puts gross minus net in
                        ' ApproxDifference, e.g. 58.80 net with 1.20. With DisablePrepayments
                        ' set, the rest of a reference payment gets no row; a cash deposit
                        ' still gets its row.
                        If Not l_decPaymentAmount = 0 Then
                            If CreateTerminalPayments Then
                                Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount" &
                            ", ApproxDifference, IDGRCurrency, IDGRCompany) VALUES (" & l_intVoucherID & ", " & l_intVoucherID &
                            ", '" & Replace(Trim(l_cdbData2.Field("Sisu")), "'", "''", , , vbTextCompare) & "', " & SQLDouble(l_decPaymentAmount) & ", " & SQLDouble(l_decAmount - l_decPaymentAmount) &
                            ", " & l_cdbData.Field("IDGRCurrency") & ", " & l_cdbData.Field("IDGRCompany") & ")", 0)
                            ElseIf Not l_bolDisablePrepayments Or CreateCashPayments Then
                                Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount" &
                                ", IDGRCurrency, IDGRCompany) VALUES (" & l_intVoucherID & ", " & l_intVoucherID & ", '" & Replace(Trim(l_cdbData2.Field("Sisu")), "'", "''", , , vbTextCompare) & "', " & SQLDouble(l_decAmount) &
                                ", " & l_cdbData.Field("IDGRCurrency") & ", " & l_cdbData.Field("IDGRCompany") & ")", 0)
                            End If
                            l_decPaymentAmount = 0
                            l_decAmount = 0
                        End If
                        GoTo label_1
label_row:
                        If CreateTerminalPayments Then
                            Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount" &
                            ", ApproxDifference, IDGRCurrency, IDGRCompany, IDBRAccount" & l_strInsertSQL & ") SELECT " & l_intVoucherID & ", D.ID, '" & Replace(Trim(l_cdbData2.Field("Sisu")), "'", "''", , , vbTextCompare) &
                            "', " & SQLDouble(l_cdbData2.Field("Amount")) & ", " & SQLDouble(CDec(l_cdbData2.Field("TerminalAmount")) - CDec(l_cdbData2.Field("Amount"))) &
                            ", " & l_cdbData.Field("IDGRCurrency") & ", " & l_cdbData.Field("IDGRCompany") & ", D.IDBRAccount" & l_strAdditionalSQL &
                            " FROM SDInvoice D WHERE D.ID=" & l_cdbData2.Field("IDSDInvoice"), 0)
                        Else
                            ' A detail row read earlier may still name an invoice this pass has
                            ' already paid, and such a row gets no second row.
                            If Not (CreateTerminalPayments Or CreateCashPayments) And Not l_strCheckInvoices2 = "" Then
                                If InStr(1, l_strCheckInvoices2 & ",", "," & l_cdbData2.Field("IDSDInvoice") & ",", vbTextCompare) > 0 Then GoTo label_row_no_insert
                            End If
                            Call mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Explanation, Amount" &
                            ", IDGRCurrency, IDGRCompany, IDBRAccount" & l_strInsertSQL & ") SELECT " & l_intVoucherID & ", D.ID, '" & Replace(Trim(l_cdbData2.Field("Sisu")), "'", "''", , , vbTextCompare) & "', " & SQLDouble(l_cdbData2.Field("Amount")) &
                            ", " & l_cdbData.Field("IDGRCurrency") & ", " & l_cdbData.Field("IDGRCompany") & ", D.IDBRAccount" & l_strAdditionalSQL & " FROM SDInvoice D WHERE D.ID=" & l_cdbData2.Field("IDSDInvoice"), 0)
                            ' Releases every other staged claim on the same invoice.
                            Call mSAFConnect.ExecuteSQL("UPDATE " & mPaymentTable & " SET IDSDInvoice=NULL WHERE IDSDInvoice=" & l_cdbData2.Field("IDSDInvoice"), 0)
                        End If
label_1:
                        ' The staging row is marked processed, so later queries and passes skip
                        ' it.
                        Call mSAFConnect.ExecuteSQL("UPDATE " & mPaymentTable & " SET RowError='OK!', IDSDInvoice=-1 WHERE RowID=" & l_cdbData2.Field("RowID"), 0)
                        ' Rows against documents in another currency whose DocAmount is still 0
                        ' get one computed. Example: (Amount 100 + difference 0 − PAmount 0) ×
                        ' voucher rate 1.1 / document rate 1.0 = 110.00. If the voucher rate is
                        ' higher and the result is within 0.08 of the document total, e.g. 110.05,
                        ' the total is used.
                        l_cdbError = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM VDVoucherRow R INNER JOIN GDocument D ON D.ID=R.IDSourceDoc WHERE R.IDVDVoucher=" & l_intVoucherID & " AND D.IDGRCurrency<>" & l_cdbData.Field("IDGRCurrency") & " AND R.DocAmount=0", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                        If CInt(l_cdbError.Field("C")) > 0 Then
                            l_cdbError = Nothing
                            l_cdbError = mSAFConnect.Parent.InitObject("SELECT R.ID, R.Amount, R.ApproxDifference, R.PAmount, D.ExchangeRate, D.DealDate, V.IsOutgo, D.TotalAmount FROM (VDVoucherRow R INNER JOIN GDocument D ON D.ID=R.IDSourceDoc) INNER JOIN VDVoucher V ON V.ID=R.IDVDVoucher WHERE R.IDVDVoucher=" & l_intVoucherID & " AND D.IDGRCurrency<>" & l_cdbData.Field("IDGRCurrency") & " AND R.DocAmount=0", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                            While Not l_cdbError.EOF
                                l_decDocAmount = CDec(SAFServFunctions.Round((CDec(l_cdbError.Field("Amount")) + CDec(l_cdbError.Field("ApproxDifference")) - CDec(l_cdbError.Field("pAmount"))) * l_dblExchangeRate / CDec(l_cdbError.Field("ExchangeRate")), 2))
                                If l_dblExchangeRate > CDec(l_cdbError.Field("ExchangeRate")) And Math.Abs(l_decDocAmount - CDec(l_cdbError.Field("TotalAmount"))) < 0.08 Then
                                    l_decDocAmount = CDec(l_cdbError.Field("TotalAmount"))
                                End If
                                Call mSAFConnect.ExecuteSQL("UPDATE VDVoucherRow SET DocAmount=" & SQLDouble(l_decDocAmount) &
                                        " WHERE ID=" & l_cdbError.Field("ID"), 0)
                                Call l_cdbError.NextRec()
                            End While
                        End If
                        l_cdbError = Nothing
                        l_objParams = mSAFConnect.Parent.newISAFParams()
                        SAFServFunctions.ParamsValue(l_objParams, "ID", "1") = l_intVoucherID
                        ' Runs after every detail row, so each later step sees the voucher as it
                        ' stands.
                        Call l_cdbVoucher.Execute("AfterUpdate", l_objParams, 0)
                        l_objParams = Nothing
label_row_no_insert:
                        ' Remembered for the same-date check that decides whether a partly paid
                        ' invoice is reused.
                        l_datLastDate = l_cdbData2.Field("DocDate")
                        Call l_cdbData2.NextRec()
                    End While
                    l_cdbData2 = Nothing
                    ' Copies the partner's name and address from GRCompany into L_VDVoucher for
                    ' this voucher.
                    Call mSAFConnect.ExecuteSQL("update L" & vbNewLine &
                            "set PartnerName=C.Name, PartnerAddr=C.LocationAddr" & vbNewLine &
                            "from L_VDVoucher L, GDocument D, GRCompany C" & vbNewLine &
                            "where D.ID=L.IDRef AND C.ID=D.IDPartner AND D.ID=" & l_intVoucherID, SQLExecuteEnum.seExecuteNoRecords)

                    'enable logging
                    Call .Execute("EnableLogging", Nothing, 0)
label_0:
                    Call l_cdbData.NextRec()
                End While
            End With
            ' Invoices paid in this pass mean released claims, so the loop runs again; otherwise
            ' it ends.
            If Not l_strCheckInvoices2 = "" Then
                l_strCheckInvoices2 = ""
            Else
                Exit While
            End If
        End While
        ' The temp table is dropped only on this path.
        If Not l_strOrderOnImport = "" Then Call mSAFConnect.ExecuteSQL("DROP TABLE " & l_strTempTable, SQLExecuteEnum.seExecuteNoRecords)
        CreatePayments = "OK!"
catch_err:
        If Err.Number <> 0 Then CreatePayments = Err.Description
        l_cdbData = Nothing
    End Function

    ''' <summary>
    ''' Returns the ID of a new bank account for the company, or 0 when either insert fails. A bank
    ''' with the given code is created first when none exists, with the code also used as its name.
    ''' </summary>
    Private Function AddBankAccount(ByVal BankAccNo As String, ByVal IDGRCompany As Integer, ByVal BankCode As String) As Integer
        On Error GoTo catch_err
        Dim l_cdbBankAccount As ISAFObject
        Dim l_cdbBank As ISAFObject

        l_cdbBank = mSAFConnect.Parent.InitObject("GRBank", "", "Code='" & SQLReplace(BankCode) & "'", "", SAFRecordSetType.ADODB)
        If l_cdbBank.EOF Then
            l_cdbBank = mSAFConnect.Parent.InitObject("GRBank", "", "0=1", "", SAFRecordSetType.ADODB)
            With l_cdbBank
                Call .AddNew()
                .Field("Code") = BankCode
                .Field("Name") = BankCode
                Call .Update()
                If Not .IsValid Then
                    GoTo catch_err
                End If
            End With
        End If

        ' The account number serves as code, name and number.
        l_cdbBankAccount = mSAFConnect.Parent.InitObject("GRBankAccount", "", "", "", SAFRecordSetType.ADODB)
        With l_cdbBankAccount
            Call .AddNew()
            .Field("Code") = BankAccNo
            .Field("Name") = BankAccNo
            .Field("BankAccNo") = BankAccNo
            .Field("IDGRCompany") = IDGRCompany
            Call .Update()
            If Not .IsValid Then
                GoTo catch_err
            Else
                AddBankAccount = .Field("ID")
            End If
        End With
catch_err:
        l_cdbBank = Nothing
        l_cdbBankAccount = Nothing
    End Function

    ''' <summary>
    ''' Joins the values with line breaks after the fixed lines "#7" and "13", in parameter order;
    ''' none of the ByRef parameters is changed.
    ''' </summary>
    Public Function GenerateFileString(ByRef OpID As String, ByRef DocDate As String, ByRef DocNo As String,
        ByRef RefNo As String, ByRef Amount As Integer, ByRef Partner As String, ByRef PartnerAccount As String, ByRef Description As String,
        ByRef OpCode As String, ByRef mCurrency As String, ByRef PartnerBank As String, ByRef PartnerID As String, ByRef PayDate As String) As String
        On Error Resume Next
        GenerateFileString = "#7" & vbNewLine & "13" & vbNewLine & OpID & vbNewLine & DocDate _
        & vbNewLine & DocNo _
        & vbNewLine & RefNo _
        & vbNewLine & Amount _
        & vbNewLine & Partner _
        & vbNewLine & PartnerAccount _
        & vbNewLine & Description _
        & vbNewLine & OpCode _
        & vbNewLine & mCurrency _
        & vbNewLine & PartnerBank _
        & vbNewLine & PartnerID _
        & vbNewLine & PayDate
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal: a'b becomes a''b.
    ''' </summary>
    Private Function SQLReplace(ByRef Value As String) As String
        On Error Resume Next
        SQLReplace = Replace(Value, "'", "''", , , vbTextCompare)
    End Function

    ''' <summary>
    ''' Formats one semicolon-separated log line and passes it to AddLogEntry, returning its result.
    ''' Ainetunnus and C_D are cut to 2 characters. A value of "-" gives an empty field. The
    ''' explanation is cut to 80 characters with ";" turned into ",". The date is written as
    ''' dd.mm.yyyy and the amount with two decimals, e.g. 5 becomes "5.00".
    ''' </summary>
    Public Function AddBankImportEntry(ByVal DocDate As Date, ByVal SourceDocNo As String,
        ByVal CompanyCode As String, ByVal RegNo As String, ByVal Explanation As String,
        ByVal ReferenceNo As String, ByVal Amount As Decimal,
        ByVal CurrencyCode As String,
        Optional ByVal ErrText As String = "",
        Optional ByVal Ainetunnus As String = "", Optional ByVal C_D As String = "") As Boolean
        Dim l_strLogEntry As String

        l_strLogEntry = If(Ainetunnus = "", "", Microsoft.VisualBasic.Left(Ainetunnus, 2)) & "; " & If(C_D = "", "", Microsoft.VisualBasic.Left(C_D, 2)) & "; " & VB6Helper.VB6Helper.Vb6Format(DocDate, "dd.mm.yyyy") & "; " &
            If(SourceDocNo = "-", "; ", SourceDocNo & "; ") & If(CompanyCode = "-", "; ", Replace(CompanyCode, ";", ",", , , vbTextCompare) & "; ") &
            If(RegNo = "-", "; ", RegNo & "; ") & Replace(Microsoft.VisualBasic.Left(Explanation, 80), ";", ",", , , vbTextCompare) & "; " &
            ReferenceNo & "; " & VB6Helper.VB6Helper.Vb6Format(Amount, "Fixed") & ";" & CurrencyCode & If(Len(Trim(ErrText)) > 0, "; " & Trim(ErrText), "")

        AddBankImportEntry = AddLogEntry(l_strLogEntry)
    End Function

    ''' <summary>
    ''' Sets m_LogName from the source name and returns it, resetting the log state first. An error
    ''' leaves m_LogName empty, so entries are then kept in memory only.
    ''' </summary>
    Private Function CreateLogFile(ByRef SourceName As String, Optional ByVal Extension As String = ".errors.txt",
        Optional ByRef ReCreate As Boolean = True) As String
        Dim l_intCount As Integer

        On Error GoTo catch_err
        m_LogCount = 0
        m_LogText = ""
        m_LogName = ""
        ' A missing leading dot is added: "err" becomes ".err".
        Extension = If(Microsoft.VisualBasic.Left(Extension, 1) = ".", "", ".") & Extension

        ' Length of the last extension with its dot: for ".errors.txt" that is 11 − 8 + 1 = 4,
        ' i.e. ".txt".
        l_intCount = CShort(Len(Extension) - InStrRev(Extension, ".", , vbTextCompare) + 1)

        ' With no source name, the log goes to the user's documents folder, named after today's
        ' date.
        If SourceName = "" Then
            m_LogName = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\" & Format(Today, "yyyyMMdd") & Extension
        ElseIf Microsoft.VisualBasic.Right(Extension, l_intCount) = Microsoft.VisualBasic.Right(SourceName, l_intCount) Then
            m_LogName = Microsoft.VisualBasic.Left(SourceName, Len(SourceName) - l_intCount) & Extension
            ' "x.err" with ".err" would name the source itself, so "x.err.err" is used instead.
            If m_LogName = SourceName Then
                m_LogName = SourceName & Extension
            End If
        Else
            m_LogName = SourceName & Extension
        End If
        ' The old log is deleted, so each run starts a fresh file.
        If ReCreate Then
            If IO.File.Exists(m_LogName) Then
                IO.File.Delete(m_LogName)
            End If
        End If
        CreateLogFile = m_LogName
        Exit Function
catch_err:
        m_LogName = ""
    End Function

    ''' <summary>
    ''' Appends the entry to m_LogText every time, and to the log file when one is set. Returns True
    ''' only when the file write succeeded, which is also the only case that raises m_LogCount;
    ''' ImportData uses that count to choose between the log text and its own report.
    ''' </summary>
    Private Function AddLogEntry(ByRef LogEntry As String) As Boolean
        Dim l_objLogStream As IO.StreamWriter = Nothing
        Dim e As Exception
        Dim l_intErrorFlow As Integer = 1

        m_LogText = m_LogText & LogEntry & vbNewLine
        l_intErrorFlow = 2
        If m_LogName <> "" Then
            'Append new entry to the log file
            l_intErrorFlow = 3
            Err.Clear()
            l_intErrorFlow = 4
            Try
                l_intErrorFlow = 5
                ' A security or access error gets one retry after 100 ms. Any other failure leaves
                ' the stream Nothing, and the entry is kept in memory only.
                l_objLogStream = New IO.StreamWriter(m_LogName, True)
                l_intErrorFlow = 6
            Catch e
                l_intErrorFlow = 7
                'Wait a bit and retry once
                If TypeOf e Is System.Security.SecurityException _
                    OrElse TypeOf e Is System.UnauthorizedAccessException Then
                    l_intErrorFlow = 8
                    Threading.Thread.Sleep(100)
                    l_intErrorFlow = 9
                    Try
                        l_intErrorFlow = 10
                        l_objLogStream = New IO.StreamWriter(m_LogName, True)
                        l_intErrorFlow = 11
                    Catch
                        l_intErrorFlow = 12
                        GoTo catch_err
                    End Try
                    l_intErrorFlow = 14
                End If
                l_intErrorFlow = 15
            End Try
            If l_objLogStream Is Nothing Then GoTo catch_err

            l_intErrorFlow = 16
            l_objLogStream.WriteLine(LogEntry)
            l_intErrorFlow = 17
            l_objLogStream.Close()
            l_intErrorFlow = 18
            m_LogCount = m_LogCount + 1
            l_intErrorFlow = 19
            AddLogEntry = True
catch_err:
            l_intErrorFlow = 20
        End If
    End Function

    ''' <summary>
    ''' Export is not supported; Nothing tells the host no data was written.
    ''' </summary>
    Public Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        ExportData = Nothing
    End Function

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements ISAFImportExportNET.Mode

    ''' <summary>
    ''' No options dialog; False is returned.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        SetOptions = False
    End Function

    ''' <summary>
    ''' Each start equals the previous start plus its width (1+4=5, 5+1=6, … 269+12=281), so a line
    ''' is at most 315 characters. Changing one width means shifting every later start.
    ''' </summary>
    Private Sub LoadTHFileFormat()
        THFPos(1) = 1       'Ainetunnus (Ainete identifikaator)
        THFPos(2) = 5       'Kirjetunnus (Kirje identifikaator)
        THFPos(3) = 6       'Pangaviitenumber
        THFPos(4) = 22      'Operatsiooni liik
        THFPos(5) = 26      'Oma kontonumber
        THFPos(6) = 46      'Valuuta
        THFPos(7) = 49      'Panga tunnus
        THFPos(8) = 84      'Kliendi nimi
        THFPos(9) = 119     'Dokumendi number
        THFPos(10) = 127    'Sisu
        THFPos(11) = 267    'C/D
        THFPos(12) = 269    'Operatsiooni summa sentides
        THFPos(13) = 281    'Kliendi viitenumber
        THFLen(1) = 4
        THFLen(2) = 1
        THFLen(3) = 16
        THFLen(4) = 4
        THFLen(5) = 20
        THFLen(6) = 3
        THFLen(7) = 35
        THFLen(8) = 35
        THFLen(9) = 8
        THFLen(10) = 140
        THFLen(11) = 2
        THFLen(12) = 12
        THFLen(13) = 35
    End Sub
End Class
