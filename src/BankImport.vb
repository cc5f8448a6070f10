' Imports bank statement and payment files into the host's database, either for one named file or
' for every file in an input folder, and moves the processed files to an output folder. ImportData
' picks the mode and hands each file to ImportOneFile, which works out the format from the file's
' content. ISO 20022 camt files become rows of a transaction table through ImportSEPAPayments and
' InsertTransaction, and are then processed by the host's SAFBTransaction object. The
' bTransferWise CSV is passed to a stored procedure. The other XML layouts are rewritten as .imp
' text records by GenerateFileString and imported by SEBImport. Transaction IDs recorded in
' THVVLog keep those layouts from being imported twice, and Option Compare Text makes every string
' = and <> in this file case-insensitive.
Option Compare Text
Option Explicit On
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.ServFunctions
Imports Microsoft.VisualBasic.FileSystem
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Windows.Forms
''' <summary>
''' Plugin for the host's import/export interface. The host sets Callback and Properties, then calls
''' ImportData. Export and option setting do nothing here.
''' </summary>
Public Class BankImport
    Implements ISAFImportExportNET
    ''' <summary>
    ''' Host callback. It is used for progress notifications and message boxes, and it is handed on
    ''' to SEBImport and to the ImportTransaction call.
    ''' </summary>
    Private mCallback As SAFTypeLibNET.ISAFCallback
    ''' <summary>
    ''' Settings read by ImportData: the General paths, NoUI, DisableImportTransactions, TableName,
    ''' DisableSAFImport and VPTelebankID. ImportData writes the resulting MsgId back into it.
    ''' </summary>
    Private mProperties As SAFParamsTypeLib.ISAFParams
    ''' <summary>
    ''' Connection that ImportData stores. Every later method uses it for queries and new objects,
    ''' so none of them may run before ImportData has set it.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    Private mImpFileRow As String
    ''' <summary>
    ''' Format flags for the file in progress. ImportOneFile resets both at its start, because the
    ''' fields would otherwise carry over from the previous file in the folder loop.
    ''' </summary>
    Private bSEPA As Boolean
    Private bTransferWise As Boolean
    ''' <summary>
    ''' Whole text of the last file read. It is used to recognise the format, and for bTransferWise
    ''' it is sent in full to the stored procedure.
    ''' </summary>
    Private tBuffer As String
    ''' <summary>
    ''' Folder that imported files go to. ImportData gives it a trailing backslash, and later code
    ''' joins file names onto it directly.
    ''' </summary>
    Private mOutPath As String
    Private mErrorsPath As String
    Private mFilePath As String
    ''' <summary>
    ''' When True, camt and bTransferWise files are still parsed or stored, but ImportTransaction is
    ''' not run and the source file stays in the input folder.
    ''' </summary>
    Private bDisableImportTransactions As Boolean
    ''' <summary>
    ''' Table that SEPA rows go into, SAFBTransaction unless the TableName property says otherwise.
    ''' For any other table, rows carry idvptelebank themselves, and the vptelebankrow link and the
    ''' update step are skipped.
    ''' </summary>
    Private mTableName As String

    Private m_LogName As String          ' Individual log name
    Private m_LogCount As Integer        ' Number of tickets in one log
    Private m_LogText As String          ' Text log connsists of
    ''' <summary>
    ''' Copied from the NoUI property and passed to each SEBImport.
    ''' </summary>
    Private bNoUI As Boolean
    ''' <summary>
    ''' Alert files are accepted only when their AccountInfo/BIC equals this value.
    ''' </summary>
    Private Const SwedBankBIC As String = "HABAEE2X"

    ''' <summary>
    ''' The host supplies the callback here before it calls ImportData.
    ''' </summary>
    Private WriteOnly Property ISAFImportExportNET_Callback() As SAFTypeLibNET.ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal Value As SAFTypeLibNET.ISAFCallback)
            mCallback = Value
        End Set
    End Property

    Private ReadOnly Property ISAFImportExportNET_ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ISAFImportExportNET_ImportFileMask = SStr(safStrings.strFileMaskXML, "", "")
        End Get
    End Property

    Private Property ISAFImportExportNET_Properties() As SAFParamsTypeLib.ISAFParams Implements ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
        Set(ByVal Value As SAFParamsTypeLib.ISAFParams)
            mProperties = Value
        End Set
    End Property

#Region "Set archived params"
    ''' <summary>
    ''' Gives mProperties an empty params object, so ImportData can query it even if the host never
    ''' assigns Properties.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = VB6Helper.VB6Helper.CreateParams
    End Sub

    ''' <summary>
    ''' Runs Class_Initialize, so every new instance starts with its own params object.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub
#End Region

#Region "Import Payment data"
    ''' <summary>
    ''' Returns no value on any path. Results reach the caller through the MsgId property and
    ''' through files moved to the output folder. With On Error GoTo Cleanup, any error raised here,
    ''' or passed up from ImportOneFile, ends the whole run without a message.
    ''' </summary>
    Private Function ISAFImportExportNET_ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        On Error GoTo Cleanup
        ' Notifies the host only when a callback has been set.
        If Not mCallback Is Nothing Then
            mCallback.Notify(124, enuSAFNotifies.saPluginAction, "", 12)
            mCallback.Notify(124, enuSAFNotifies.saPluginStep, "", Nothing)
        End If
        mSAFConnect = SAFConnect
        ' Without a connection nothing can be queried, so the method exits at once.
        If mSAFConnect Is Nothing Then GoTo Cleanup
        ' Cleared first, so a MsgId left over from an earlier run is never reported for this one.
        ParamsValue(mProperties, "MsgId") = ""
        mOutPath = CStr(ParamsValue(mProperties, "General", "OutPath"))
        mErrorsPath = CStr(ParamsValue(mProperties, "General", "ErrorsPath"))
        mFilePath = CStr(ParamsValue(mProperties, "General", "FilePath"))
        bNoUI = CBool(ParamsValue(mProperties, "NoUI"))

        ' Both settings are optional: DisableImportTransactions stays False and TableName stays
        ' SAFBTransaction when they are absent.
        If mProperties.Exists("DisableImportTransactions") Then bDisableImportTransactions = CBool(ParamsValue(mProperties, "DisableImportTransactions"))
        mTableName = "SAFBTransaction"
        If mProperties.Exists("TableName") Then mTableName = Convert.ToString(ParamsValue(mProperties, "TableName"))
        ' The probe query tells whether THVVLog exists. When it yields no object the table is
        ' created. Otherwise log rows whose TransDate is more than 30 days before today are
        ' deleted, so a transaction older than that window would be imported again if it turned up
        ' once more.
        If mSAFConnect.Parent.InitObject("select top 1 transid from THVVLog") Is Nothing Then
            mSAFConnect.ExecuteSQL("CREATE TABLE THVVLog (TransID nvarchar(127), UserID int, TS datetime, TransDate datetime)")
        Else
            mSAFConnect.ExecuteSQL("delete from THVVLog where datediff(d,transdate,getdate())>30")
        End If

        ' An empty FilePath selects single-file mode using FileName. If FileName is empty as well,
        ' there is nothing to import.
        If mFilePath = "" Then
            If FileName = "" Then
                GoTo Cleanup
            Else
                Dim VPIDout As Integer
                ' Passes the file as its own MoveFileName with OneFile True, so ImportOneFile
                ' never moves it. The voucher ID it returns becomes MsgId.
                ImportOneFile(FileName, True, FileName, VPIDout)
                ParamsValue(mProperties, "MsgId") = VPIDout
                GoTo Cleanup
            End If
        Else
            ' Folder mode needs all three folders to exist. If any one is missing, a message is
            ' shown and nothing is imported.
            If (Dir(mFilePath, FileAttribute.Directory) = "" OrElse Dir(mOutPath, FileAttribute.Directory) = "") Or Dir(mErrorsPath, FileAttribute.Directory) = "" Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrFilePathsNotDefined), vbOKOnly + vbExclamation)
                GoTo Cleanup
            Else
                ' A trailing backslash on each folder lets later code join file names directly,
                ' for example mOutPath & "a.xml".
                If Right(mFilePath, 1) <> "\" Then mFilePath = mFilePath & "\"
                If Right(mOutPath, 1) <> "\" Then mOutPath = mOutPath & "\"
                If Right(mErrorsPath, 1) <> "\" Then mErrorsPath = mErrorsPath & "\"
            End If
        End If
        ' Checked again through System.IO, which the folder listing below also uses.
        If Not Directory.Exists(mFilePath) Then
            mCallback.MsgBox(1, SStr(safStrings.msg_DontExist) & vbCrLf, vbOKOnly + vbExclamation)
            GoTo Cleanup
        End If

        ' Listed with the system's separator and handed on with "\", since MONO_IOMAP does not map
        ' the folder of a directory listing.
        For Each f As String In Directory.GetFiles(Replace(mFilePath, "\", Path.DirectorySeparatorChar)).Select(Function(n) Replace(n, Path.DirectorySeparatorChar, "\"))
            ' Skips files whose name ends in "sig", in any case, such as "pay.xml.sig".
            If Right(f, 3) <> "sig" Then
                FileName = f
                Dim MoveFileName As String
                ' Builds the target path by replacing the input folder with the output folder,
                ' ignoring case. For example, with C:\in\ and C:\out\, C:\in\a.xml becomes
                ' C:\out\a.xml.
                MoveFileName = Replace(f, mFilePath, mOutPath, , , CompareMethod.Text)
                Dim VPID As Integer = 0, sAction As String
                sAction = ""
                If Not ImportOneFile(FileName, False, MoveFileName, VPID, sAction) Then
                    ' The loop stops at the first file that fails, unless the file was skipped as
                    ' unrecognised. Under Option Compare Text the "skip" set by the XML check
                    ' matches "Skip" as well.
                    If sAction <> "Skip" Then Exit For
                End If
            End If
        Next
Cleanup:
        On Error Resume Next
    End Function
    ''' <summary>
    ''' Imports one file and returns True once its format branch has finished. It returns False when
    ''' the file is unrecognised (Action is then Skip), when a single-file SEPA or bTransferWise
    ''' import fails, or when a branch jumps to loppu. Until a branch turns on On Error Resume Next,
    ''' an error passes up to ImportData's handler and ends the run.
    ''' </summary>
    Private Function ImportOneFile(ByVal FileName As String, ByVal OneFile As Boolean, ByVal MoveFileName As String, Optional ByRef outVPID As Integer = 0, Optional ByRef Action As String = "") As Boolean
        Dim bImportOK As Boolean, bFileImportError As Boolean, bForward As Boolean, bUpd As Boolean
        Dim SEB As ISAFImportExportNET
        Dim XMLCurrency As XmlNode, XMLRec As XmlNode, XMLElem As XmlElement, XMLSubElem As XmlElement, XMLTransElem As XmlElement
        Dim sTransId As String, sSysId As String, sDocDate As String, sDocNo As String, sAmount As Integer
        Dim sMessage As String, Tuup As String = "", sRefNo As String, sBIC As String
        Dim bBank4Bank As Boolean, bAlert As Boolean, bMokaNordea As Boolean, bStatement As Boolean
        Dim sAkaunt As String, sPartnerAccount As String, sPayDate As String = ""
        Dim sPartnerName As String, sPartnerBank As String = "", sPartnerRegNo As String = ""
        Dim XMLDoc As XmlDocument, Path As String, fs As StreamWriter, sImpFileRow As String = ""
        Dim sValDatum As String, sImpFileName As String, sNewFileName As String
        Dim QParams As ISAFParams, safReceivedRecord As ISAFObject, rec2 As ISAFObject
        Dim sVPID As String = "", sLoggedIDs As String = ""

        ' Resets the shared format flags. The other flags are locals and start out False on each
        ' call.
        bSEPA = False : bTransferWise = False
        ' Splits the path after its last backslash: C:\in\pay.xml gives the folder C:\in\ and the
        ' name pay.xml. Inside this method the local Path hides System.IO.Path.
        Path = Left(FileName, InStrRev(FileName, "\", , CompareMethod.Text))
        sImpFileName = Right(FileName, Len(FileName) - Len(Path))
        ' Reads the whole file in the system's default encoding unless a byte-order mark says
        ' otherwise.
        Dim MyFile As StreamReader = New StreamReader(FileName, System.Text.Encoding.Default, True)
        tBuffer = MyFile.ReadToEnd
        MyFile.Close()
        Dim sMsgId As String
        sMsgId = ""
        ' Files that start with an XML declaration, with or without the three characters checked
        ' here in front, do nothing in this branch. The DOM checks below decide their layout.
        If Left(tBuffer, 6) = "<?xml " Or Left(tBuffer, 9) = Chr(239) & Chr(187) & Chr(191) & "<?xml " Then
        ElseIf Left(tBuffer, 17) = """TransferWise ID""" Or Left(tBuffer, 15) = "TransferWise ID" Then
            bTransferWise = True
            ' The stored procedure receives the whole file as its second parameter. Parameters 3
            ' and 4 are read back after the call as the voucher ID and the message ID.
            QParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(QParams, "Name") = "VDVoucher_TransferwiseImport"
            AddSPParams(QParams, 1, 203, 1, "")
            AddSPParams(QParams, 2, 203, 1, tBuffer)
            AddSPParams(QParams, 3, 3, 2)
            AddSPParams(QParams, 4, 203, 2)
            mSAFConnect.Execute("ExecuteSP", QParams)
            outVPID = CInt(ParamsValue(QParams, "SPParams", "3", "Value"))
            sMsgId = CStr(ParamsValue(QParams, "SPParams", "4", "Value"))
        Else
            ' Only in single-file mode is the user told the file is not a supported format. Folder
            ' mode skips it without a message.
            If OneFile Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation)
            End If
            Action = "Skip"
            GoTo Cleanup
        End If
        If Not bTransferWise Then
            XMLDoc = New XmlDocument
            XMLDoc.PreserveWhitespace = False
            ' The file is read again as a DOM from disk, not from tBuffer.
            XMLDoc.Load(FileName)
            XMLElem = XMLDoc.DocumentElement
            ' The root element and its first child decide the layout. If no known pattern matches,
            ' every flag stays False.
            If XMLElem.Name = "Document" Then
                If XMLElem.FirstChild.Name = "BkToCstmrStmt" OrElse XMLElem.FirstChild.Name = "BkToCstmrAcctRpt" OrElse XMLElem.FirstChild.Name = "BkToCstmrDbtCdtNtfctn" Then
                    bSEPA = True
                End If
            ElseIf XMLElem.Name = "moka" Then
                bMokaNordea = True
            ElseIf XMLElem.Name = "FinancialStandard" Then
                If XMLElem.FirstChild.Name = "AccountStatement" Then
                    bStatement = True
                End If
            ElseIf XMLElem.Name = "statement" Then
                XMLSubElem = XMLElem.SelectSingleNode("accounts")
                If Not XMLSubElem Is Nothing Then
                    bBank4Bank = True
                End If
            ElseIf XMLElem.Name = "B4B" Then
                If XMLElem.FirstChild.Name = "Alert" Then
                    bAlert = True
                End If
            End If
            ' None of the supported layouts matched. The file is skipped, and the user is told
            ' only in single-file mode.
            If Not bSEPA AndAlso Not bAlert AndAlso Not bStatement AndAlso Not bBank4Bank AndAlso Not bMokaNordea Then
                If OneFile Then
                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation)
                End If
                Action = "skip"
                GoTo Cleanup
            End If
        End If
        If bSEPA Then
            ' ImportSEPAPayments writes the parsed entries and returns the batch (VPTelebank) ID
            ' as text. That ID becomes outVPID only when parsing succeeded.
            bImportOK = ImportSEPAPayments(FileName, sVPID)
            If bImportOK Then outVPID = CInt(sVPID)

            If bImportOK AndAlso Not bDisableImportTransactions Then
                bFileImportError = False
                safReceivedRecord = mSAFConnect.Parent.NewObject("SAFBTransaction")
                QParams = mSAFConnect.Parent.newISAFParams
                ParamsValue(QParams, "CallBack") = mCallback
                ParamsValue(QParams, "MsgID") = sVPID
                ParamsValue(QParams, "FileName") = FileName
                ' With DisableSAFImport, ImportTransaction is told to skip its own import, and the
                ' batch ID is kept in MsgId for the caller.
                If CBool(ParamsValue(mProperties, "DisableSAFImport")) Then
                    ParamsValue(QParams, "DisableSAFImport") = True
                    ParamsValue(mProperties, "MsgId") = sVPID
                End If
                ' The ImportTransaction result lands in bImportOK, which the end of this method
                ' does not look at. Here bFileImportError stays False, so in folder mode the file
                ' is moved whatever the result.
                bImportOK = CBool(safReceivedRecord.Execute("ImportTransaction", QParams))
                ' The batch row is deleted once ImportTransaction has run.
                mSAFConnect.ExecuteSQL("delete from vptelebank where id=" & sVPID)
                safReceivedRecord = Nothing
            Else
                ' A parse failure, or disabled transaction import, keeps the source file in the
                ' input folder. In single-file mode the method returns False.
                bFileImportError = True
                If OneFile Then GoTo Cleanup
            End If
        ElseIf bTransferWise Then
            ' Same steps as the SEPA branch, using the voucher ID returned by the stored
            ' procedure.
            If Not bDisableImportTransactions Then
                bFileImportError = False
                safReceivedRecord = mSAFConnect.Parent.NewObject("SAFBTransaction")
                QParams = mSAFConnect.Parent.newISAFParams
                ParamsValue(QParams, "CallBack") = mCallback
                ParamsValue(QParams, "MsgID") = CStr(outVPID)
                ParamsValue(QParams, "FileName") = FileName
                If CBool(ParamsValue(mProperties, "DisableSAFImport")) Then
                    ParamsValue(QParams, "DisableSAFImport") = True
                    ParamsValue(mProperties, "MsgId") = CStr(outVPID)
                End If
                bImportOK = CBool(safReceivedRecord.Execute("ImportTransaction", QParams))
                mSAFConnect.ExecuteSQL("delete from vptelebank where id=" & CStr(outVPID))
                safReceivedRecord = Nothing
            Else
                bFileImportError = True
                If OneFile Then GoTo Cleanup
            End If
        ElseIf bBank4Bank Then
            ' Every lookup below runs under On Error Resume Next. A missing node makes its
            ' statement fail, leaves the variable as it was, and carries on.
            On Error Resume Next
            XMLSubElem = XMLElem.SelectSingleNode("accounts")
            ' Walks accounts, then the currency blocks of each account, then their transactions.
            ' Each currency block becomes one .imp file and one SEBImport call.
            For Each XMLRec In XMLSubElem.ChildNodes
                sAkaunt = XMLRec.Attributes.GetNamedItem("number").InnerText
                For Each XMLCurrency In XMLRec.ChildNodes
                    sSysId = XMLCurrency.Attributes.GetNamedItem("symbol").InnerText
                    ' An empty currency symbol means the base currency for each transaction's date
                    ' is looked up instead.
                    If sSysId = "" Then bForward = True Else bForward = False
                    bUpd = False
                    For Each XMLTransElem In XMLCurrency.SelectSingleNode("transactions").ChildNodes
                        sTransId = XMLTransElem.SelectSingleNode("id").InnerText
                        ' The same date in two layouts: DDMMYYYY for the record, and DD.MM.YYYY so
                        ' that IsDate can test it.
                        sDocDate = VB6Helper.VB6Helper.Vb6Format(XMLTransElem.SelectSingleNode("date").InnerText, "DDMMYYYY")
                        sValDatum = VB6Helper.VB6Helper.Vb6Format(XMLTransElem.SelectSingleNode("date").InnerText, "DD.MM.YYYY")
                        If bForward Then
                            If IsDate(sValDatum) Then
                                sSysId = BaseCurrencyCode(mSAFConnect, CDate(sValDatum))
                            Else
                                sSysId = BaseCurrencyCode(mSAFConnect, Date.Today)
                            End If
                        End If
                        ' A transaction ID already in THVVLog is skipped. A new one is logged
                        ' before it is processed, and bUpd marks that the block has at least one
                        ' new transaction.
                        rec2 = mSAFConnect.Parent.InitObject("select transid from thvvlog where transid='" & SQLReplace(sTransId) & "'")
                        If rec2.EOF Then
                            bUpd = True
                            mSAFConnect.ExecuteSQL("insert into thvvlog (transid,userid,ts,transdate) values ('" & SQLReplace(sTransId) & "'," & CStr(mSAFConnect.UserID) & "," & SQLDate(Now(), True, False) & "," & SQLDate(XMLTransElem.SelectSingleNode("date").InnerText, False, False) & ")")
                        Else
                            GoTo EndLoop
                        End If
                        If XMLTransElem.SelectSingleNode("amount").InnerText = "" Then
                            sAmount = 0
                        Else
                            ' Converts the amount to cents after swapping "." for the locale's
                            ' decimal separator. On a comma locale, "12.34" becomes "12,34", then
                            ' 12.34, then 1234. An empty amount counts as 0.
                            sAmount = CInt(CDbl(Replace(XMLTransElem.SelectSingleNode("amount").InnerText, ".", VB6Helper.VB6Helper.Vb6Format(0, "."), , , CompareMethod.Text)) * 100)
                        End If
                        ' Outgoing (negative) transactions are left out of the file. They stay in
                        ' THVVLog because they never join sLoggedIDs.
                        If sAmount < 0 Then GoTo EndLoop
                        sMessage = XMLTransElem.SelectSingleNode("info").InnerText
                        sDocNo = XMLTransElem.SelectSingleNode("docnum").InnerText
                        sRefNo = XMLTransElem.SelectSingleNode("ref").InnerText
                        sPartnerAccount = XMLTransElem.SelectSingleNode("account").InnerText
                        sPartnerName = XMLTransElem.SelectSingleNode("name").InnerText
                        sPartnerBank = XMLTransElem.SelectSingleNode("bank").InnerText
                        sPartnerRegNo = XMLTransElem.SelectSingleNode("regno").InnerText
                        ' Clearing these references does not disturb the loops that are running,
                        ' since each For Each holds its own enumerator.
                        XMLElem = Nothing
                        XMLSubElem = Nothing
                        XMLDoc = Nothing
                        ' Records are separated by CRLF. Each record is 15 lines, so two
                        ' transactions make 30 lines.
                        sImpFileRow = sImpFileRow & If(sImpFileRow = "", "", vbCrLf) & GenerateFileString(sTransId, sDocDate, sDocNo, sRefNo, sAmount, sPartnerName, sPartnerAccount, sMessage, Tuup, sSysId, sPartnerBank, sPartnerRegNo, sPayDate)
                        ' Each ID is added as ,'id'. Mid(…, 2) later removes the first comma, so
                        ' ,'A1','B2' becomes the IN list 'A1','B2'.
                        sLoggedIDs = sLoggedIDs & ",'" & SQLReplace(sTransId) & "'"
EndLoop:
                    Next
                    ' A block with no new transactions writes no file and calls no import.
                    If bUpd Then
                        ' Drops the last four characters of the source name and adds the cleaned
                        ' account plus currency and a timestamp. For example, pay.xml with account
                        ' EE00 and EUR gives pay_EE00EUR_DDMMYYHHNNSS.imp, where NN is minutes.
                        sNewFileName = Left(sImpFileName, Len(sImpFileName) - 4) & "_" & FileNamePart(sAkaunt & sSysId) & "_" & VB6Helper.VB6Helper.Vb6Format(Now(), "DDMMYYHHNNSS") & ".imp"
                        fs = New StreamWriter(Path & sNewFileName, False, System.Text.Encoding.Default)
                        fs.Write(sImpFileRow)
                        fs.Close()
                        ' SEBImport is created with the currency and account that every record in
                        ' this file shares.
                        SEB = New SEBImport(sSysId, sAkaunt, bNoUI)

                        SEB.Callback = mCallback
                        bImportOK = CBool(SEB.ImportData(mSAFConnect, Path & sNewFileName))
                        ' Once one account or currency block returns False, bFileImportError stays
                        ' True for the rest of the file, so the source file is left in the input
                        ' folder. The block's transactions are then taken out of THVVLog, so that
                        ' the next run imports them again.
                        If Not bFileImportError Then bFileImportError = Not bImportOK
                        If Not bImportOK Then mSAFConnect.ExecuteSQL("delete from thvvlog where transid in (" & Mid(sLoggedIDs, 2) & ")")
                        ' On success the .imp file goes to the output folder, together with any
                        ' .err or .errors.txt file of the same name beside it. A file of the same
                        ' name already there is replaced.
                        If bImportOK = True Then
                            If File.Exists(mOutPath & sNewFileName) Then File.Delete(mOutPath & sNewFileName)
                            File.Move(Path & sNewFileName, mOutPath & sNewFileName)
                            If File.Exists(mOutPath & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text)) Then File.Delete(mOutPath & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text))
                            If File.Exists(Path & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text)) Then File.Move(Path & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text), mOutPath & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text))
                            If File.Exists(mOutPath & sNewFileName & ".errors.txt") Then File.Delete(mOutPath & sNewFileName & ".errors.txt")
                            If File.Exists(Path & sNewFileName & ".errors.txt") Then File.Move(Path & sNewFileName & ".errors.txt", mOutPath & sNewFileName & ".errors.txt")
                        End If
                    End If
                    ' Per-block state is cleared so the next currency block starts empty. Without
                    ' clearing sImpFileRow, the next block's file would repeat this block's
                    ' records.
                    sDocDate = ""
                    sAmount = 0
                    sMessage = ""
                    sTransId = ""
                    sDocNo = ""
                    sRefNo = ""
                    sPartnerAccount = ""
                    sPartnerName = ""
                    sPartnerBank = ""
                    sPartnerRegNo = ""
                    sImpFileRow = ""
                    sLoggedIDs = ""
                Next
            Next
        ElseIf bAlert Then
            ' An Alert file holds one account and one currency. The account must be one of the
            ' owner company's bank accounts in that currency.
            On Error Resume Next
            XMLElem = XMLElem.SelectSingleNode("Alert")
            XMLSubElem = XMLElem.SelectSingleNode("Currency")
            ' As in the statement layout, an empty currency id switches to the base currency for
            ' each transaction date.
            sSysId = XMLSubElem.Attributes.GetNamedItem("id").InnerText
            If sSysId = "" Then bForward = True Else bForward = False
            XMLSubElem = XMLElem.SelectSingleNode("AccountInfo")
            sAkaunt = XMLSubElem.SelectSingleNode("IBAN").InnerText
            rec2 = mSAFConnect.Parent.InitObject("select BankAccNo" & vbNewLine &
                                         "from GRBankAccount" & vbNewLine &
                                         "where BankAccNo='" & SQLReplace(sAkaunt) & "'" & vbNewLine &
                                         "   and IDGRCurrency=(select id from grcurrency where code='" & SQLReplace(sSysId) & "')" & vbNewLine &
                                         "   and IDGRCompany=" & CStr(CLng(mSAFConnect.GetOption(0, "Owner", "GRCompany"))), "", "", "", SAFRecordSetType.saRecordsetReadOnly)
            ' An unknown account shows a message and jumps to loppu. The result stays False, so in
            ' folder mode the run stops after the file has been moved.
            If rec2.EOF Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrOwnerBAccMissing) & vbNewLine & "Bank acc.no.:" & sAkaunt & ", Currency:" & sSysId, vbOKOnly)
                GoTo loppu
            End If
            ' Uses the account number as stored in GRBankAccount from here on.
            sAkaunt = Convert.ToString(rec2.Field("bankaccno"))
            sBIC = XMLSubElem.SelectSingleNode("BIC").InnerText
            ' Any other BIC shows a data error and jumps to loppu, just as a missing account does.
            If sBIC <> SwedBankBIC Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrDataError), vbOKOnly + vbExclamation)
                GoTo loppu
            End If
            XMLSubElem = XMLElem.SelectSingleNode("Currency")
            XMLSubElem = XMLSubElem.SelectSingleNode("Transactions")
            bUpd = False
            For Each XMLRec In XMLSubElem.ChildNodes
                ' Only transactions whose TypeCode is MK are imported. Every other type is passed
                ' over without logging.
                If XMLRec.SelectSingleNode("TypeCode").InnerText <> "MK" Then GoTo EndLoop2
                sTransId = XMLRec.SelectSingleNode("BankReference").InnerText
                sDocDate = VB6Helper.VB6Helper.Vb6Format(XMLRec.SelectSingleNode("TransactionDate").InnerText, "DDMMYYYY")
                sValDatum = VB6Helper.VB6Helper.Vb6Format(XMLRec.SelectSingleNode("TransactionDate").InnerText, "DD.MM.YYYY")
                If bForward Then
                    If IsDate(sValDatum) Then
                        sSysId = BaseCurrencyCode(mSAFConnect, CDate(sValDatum))
                    Else
                        sSysId = BaseCurrencyCode(mSAFConnect, Date.Today)
                    End If
                End If
                ' Same THVVLog duplicate check and logging as the statement layout. Here the date
                ' is passed to SQLDate with its last argument set to True.
                rec2 = mSAFConnect.Parent.InitObject("select transid from thvvlog where transid='" & SQLReplace(sTransId) & "'", "", "", "", SAFRecordSetType.saRecordsetReadOnly)
                If rec2.EOF Then
                    bUpd = True
                    mSAFConnect.ExecuteSQL("insert into thvvlog (transid, userid, ts, transdate)" & vbNewLine &
                                           "values ('" & SQLReplace(sTransId) & "'," & CStr(mSAFConnect.UserID) & "," & SQLDate(Now(), True, False) & "," & SQLDate(XMLRec.SelectSingleNode("TransactionDate").InnerText, False, True) & ")",
                                           SAFTypeLibNET.SQLExecuteEnum.saQCopyOnWrite)
                Else
                    GoTo EndLoop2
                End If
                If XMLRec.SelectSingleNode("Amount").InnerText = "" Then
                    sAmount = 0
                Else
                    sAmount = CInt(CDbl(Replace(XMLRec.SelectSingleNode("Amount").InnerText, ".", VB6Helper.VB6Helper.Vb6Format(0, "."), , , CompareMethod.Text)) * 100)
                End If
                ' Negative amounts are dropped after logging, as in the statement layout.
                If sAmount < 0 Then GoTo EndLoop2
                sMessage = XMLRec.SelectSingleNode("Description").InnerText
                sDocNo = XMLRec.SelectSingleNode("DocumentNumber").InnerText
                sRefNo = XMLRec.SelectSingleNode("ReferenceNumber").InnerText
                sPartnerAccount = XMLRec.SelectSingleNode("Counterparty").SelectSingleNode("IBAN").InnerText
                sPartnerName = XMLRec.SelectSingleNode("Counterparty").SelectSingleNode("Name").InnerText
                sImpFileRow = sImpFileRow & If(sImpFileRow = "", "", vbCrLf) & GenerateFileString(sTransId, sDocDate, sDocNo, sRefNo, sAmount, sPartnerName, sPartnerAccount, sMessage, Tuup, sSysId, sPartnerBank, sPartnerRegNo, sPayDate)
                        sLoggedIDs = sLoggedIDs & ",'" & SQLReplace(sTransId) & "'"
EndLoop2:
            Next
            ' File naming, import and moving follow the statement layout, for this file's single
            ' account and currency.
            If bUpd Then
                sNewFileName = Left(sImpFileName, Len(sImpFileName) - 4) & "_" & FileNamePart(sAkaunt & sSysId) & "_" & VB6Helper.VB6Helper.Vb6Format(Now(), "DDMMYYHHNNSS") & ".imp"
                fs = New StreamWriter(Path & sNewFileName, False, System.Text.Encoding.Default)
                fs.Write(sImpFileRow)
                fs.Close()
                SEB = New SEBImport(sSysId, sAkaunt, bNoUI)
                SEB.Callback = mCallback
                bImportOK = CBool(SEB.ImportData(mSAFConnect, Path & sNewFileName))
                If Not bFileImportError Then bFileImportError = Not bImportOK
                If Not bImportOK Then mSAFConnect.ExecuteSQL("delete from thvvlog where transid in (" & Mid(sLoggedIDs, 2) & ")")
                If bImportOK = True Then
                    If File.Exists(mOutPath & sNewFileName) Then File.Delete(mOutPath & sNewFileName)
                    File.Move(Path & sNewFileName, mOutPath & sNewFileName)
                    If File.Exists(mOutPath & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text)) Then File.Delete(mOutPath & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text))
                    If File.Exists(Path & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text)) Then File.Move(Path & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text), mOutPath & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text))
                    If File.Exists(mOutPath & sNewFileName & ".errors.txt") Then File.Delete(mOutPath & sNewFileName & ".errors.txt")
                    If File.Exists(Path & sNewFileName & ".errors.txt") Then File.Move(Path & sNewFileName & ".errors.txt", mOutPath & sNewFileName & ".errors.txt")
                End If
            End If
            sDocDate = ""
            sAmount = 0
            sMessage = ""
            sTransId = ""
            sDocNo = ""
            sRefNo = ""
            sPartnerAccount = ""
            sPartnerName = ""
            sPartnerBank = ""
            sPartnerRegNo = ""
            XMLElem = Nothing
            XMLSubElem = Nothing
            XMLDoc = Nothing
        ElseIf bMokaNordea Then
            ' A moka file carries one payment, so it yields at most one .imp record.
            On Error Resume Next
            XMLSubElem = XMLElem.SelectSingleNode("pank")
            ' Bank document and order numbers. The order number serves as the transaction ID for
            ' the THVVLog check.
            sDocNo = XMLSubElem.SelectSingleNode("dokumendi-number").InnerText
            sTransId = XMLSubElem.SelectSingleNode("orderi-number").InnerText
            XMLSubElem = XMLElem.SelectSingleNode("maksja")
            sPartnerName = XMLSubElem.SelectSingleNode("nimi").InnerText
            sPartnerAccount = XMLSubElem.SelectSingleNode("konto-number").InnerText
            sPartnerRegNo = XMLSubElem.SelectSingleNode("reg-number").InnerText
            XMLSubElem = XMLSubElem.SelectSingleNode("makse")
            sPartnerBank = XMLSubElem.SelectSingleNode("panga-kood").InnerText
            sDocDate = VB6Helper.VB6Helper.Vb6Format(XMLSubElem.SelectSingleNode("saatmise-kuupaev").InnerText, "DDMMYYYY")
            sValDatum = VB6Helper.VB6Helper.Vb6Format(XMLSubElem.SelectSingleNode("saatmise-kuupaev").InnerText, "DD.MM.YYYY")
            ' A payment already in THVVLog is not imported again. bImportOK is set, but the
            ' method's own result is not.
            rec2 = mSAFConnect.Parent.InitObject("select transid from thvvlog where transid='" & SQLReplace(sTransId) & "'")
            If rec2.EOF Then
                mSAFConnect.ExecuteSQL("insert into thvvlog (transid,userid,ts, transdate) values ('" & SQLReplace(sTransId) & "'," & CStr(mSAFConnect.UserID) & "," & SQLDate(Now(), True, False) & "," & SQLDate(XMLSubElem.SelectSingleNode("saatmise-kuupaev").InnerText, False, False) & ")")
            Else
                bImportOK = True
                GoTo loppu
            End If
            XMLSubElem = XMLElem.SelectSingleNode("saaja")
            sAkaunt = XMLSubElem.SelectSingleNode("konto-number").InnerText
            sRefNo = XMLSubElem.SelectSingleNode("viitenumber").InnerText
            ' The receipt date goes into the record's last field, PayDate, which the other layouts
            ' leave empty.
            XMLSubElem = XMLSubElem.SelectSingleNode("makse")
            sPayDate = VB6Helper.VB6Helper.Vb6Format(XMLSubElem.SelectSingleNode("saamise-kuupaev").InnerText, "DDMMYYYY")
            XMLSubElem = XMLElem.SelectSingleNode("ulekanne")
            Tuup = XMLSubElem.SelectSingleNode("tuup").InnerText

            If XMLSubElem.SelectSingleNode("summa").InnerText = "" Then
                sAmount = 0
            Else
                ' Same cents conversion as the other layouts: "5.5" becomes 550.
                sAmount = CInt(CDbl(Replace(XMLSubElem.SelectSingleNode("summa").InnerText, ".", VB6Helper.VB6Helper.Vb6Format(0, "."), , , CompareMethod.Text)) * 100)
            End If
            ' A negative amount ends the file like a duplicate does, without writing or importing
            ' anything. It stays logged in THVVLog.
            If sAmount < 0 Then
                bImportOK = True
                GoTo loppu
            End If
            sSysId = XMLSubElem.SelectSingleNode("valuuta").InnerText

            ' An empty valuuta falls back to the base currency for the send date, or for today if
            ' that date does not parse.
            If sSysId = "" Then
                If IsDate(sValDatum) Then
                    sSysId = BaseCurrencyCode(mSAFConnect, CDate(sValDatum))
                Else
                    sSysId = BaseCurrencyCode(mSAFConnect, Date.Today)
                End If

            End If
            XMLSubElem = XMLElem.SelectSingleNode("selgitus")
            sMessage = XMLSubElem.InnerText
            XMLElem = Nothing
            XMLSubElem = Nothing
            XMLDoc = Nothing
            ' The name is built from the transaction ID, not from an account, because each moka
            ' file has one payment.
            sNewFileName = Left(sImpFileName, Len(sImpFileName) - 4) & "_" & FileNamePart(sTransId) & "_" & VB6Helper.VB6Helper.Vb6Format(Now(), "DDMMYYHHNNSS") & ".imp"
            fs = New StreamWriter(Path & sNewFileName, False, System.Text.Encoding.Default)
            sImpFileRow = GenerateFileString(sTransId, sDocDate, sDocNo, sRefNo, sAmount, sPartnerName, sPartnerAccount, sMessage, Tuup, sSysId, sPartnerBank, sPartnerRegNo, sPayDate)
            ' Holds the single ID so that a failed import removes it from THVVLog.
            sLoggedIDs = ",'" & SQLReplace(sTransId) & "'"
            fs.Write(sImpFileRow)
            fs.Close()
            SEB = New SEBImport(sSysId, sAkaunt, bNoUI)
            SEB.Callback = mCallback
            bImportOK = CBool(SEB.ImportData(mSAFConnect, Path & sNewFileName))
            If Not bFileImportError Then bFileImportError = Not bImportOK
            If Not bImportOK Then mSAFConnect.ExecuteSQL("delete from thvvlog where transid in (" & Mid(sLoggedIDs, 2) & ")")
            If bImportOK = True Then
                If File.Exists(mOutPath & sNewFileName) Then File.Delete(mOutPath & sNewFileName)
                File.Move(Path & sNewFileName, mOutPath & sNewFileName)
                If File.Exists(mOutPath & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text)) Then File.Delete(mOutPath & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text))
                If File.Exists(Path & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text)) Then File.Move(Path & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text), mOutPath & Replace(sNewFileName, ".imp", ".err", , , CompareMethod.Text))
                If File.Exists(mOutPath & sNewFileName & ".errors.txt") Then File.Delete(mOutPath & sNewFileName & ".errors.txt")
                If File.Exists(Path & sNewFileName & ".errors.txt") Then File.Move(Path & sNewFileName & ".errors.txt", mOutPath & sNewFileName & ".errors.txt")
            End If
        End If
        ' Reached after any completed branch. In single-file mode the method returns True here
        ' without moving the file.
        ImportOneFile = True
        If OneFile Then GoTo Cleanup
' In folder mode the source file is moved to MoveFileName unless bFileImportError is set,
' replacing a file of that name there; in single-file mode it stays in place. Jumps to this label
' bypass the True result, so the caller stops the folder loop.
loppu:
        If Not bFileImportError And Not OneFile Then
            If File.Exists(MoveFileName) Then File.Delete(MoveFileName)
            File.Move(FileName, MoveFileName)
        End If
        bFileImportError = False
' Releases the DOM references. Skip paths return False from here, and single-file imports return
' True.
Cleanup:
        XMLSubElem = Nothing
        XMLElem = Nothing
        XMLDoc = Nothing
        XMLRec = Nothing
        XMLCurrency = Nothing
        XMLTransElem = Nothing
    End Function
    ''' <summary>
    ''' Looks up the bank by code and creates it, with the code as its name, if it is missing. Then
    ''' it adds a GRBankAccount whose code, name and number are all BankAccNo. It returns the new
    ''' account's ID, or 0 when a save is invalid or an error occurs.
    ''' </summary>
    Private Function AddBankAccount(ByVal BankAccNo As String, ByVal IDGRCompany As Integer, ByVal BankCode As String) As Integer
        On Error GoTo Cleanup
        Dim safGRBank As ISAFObject
        safGRBank = mSAFConnect.Parent.InitObject("GRBank", "", "Code='" & SQLReplace(BankCode) & "'")
        If safGRBank.EOF Then
            ' The filter 0=1 matches no rows, which gives an empty set to add the new bank to.
            safGRBank = mSAFConnect.Parent.InitObject("GRBank", "", "0=1")
            With safGRBank
                .AddNew()
                .Field("Code") = BankCode
                .Field("Name") = BankCode
                .Update()
                If Not .IsValid Then
                    GoTo Cleanup
                End If
            End With
        End If
        Dim safBankAccNo As ISAFObject
        safBankAccNo = mSAFConnect.Parent.InitObject("GRBankAccount", "", "")
        With safBankAccNo
            .AddNew()
            .Field("Code") = BankAccNo
            .Field("Name") = BankAccNo
            .Field("BankAccNo") = BankAccNo
            .Field("IDGRCompany") = IDGRCompany
            .Update()
            If Not .IsValid Then
                GoTo Cleanup
            Else
                AddBankAccount = CInt(.Field("ID"))
            End If
        End With
Cleanup:
        safGRBank = Nothing
        safBankAccNo = Nothing
    End Function
    ''' <summary>
    ''' Builds one .imp record: the lines "#7" and "13", then the 13 arguments in this order, each
    ''' on its own line with no trailing CRLF. Amount is an integer in cents.
    ''' </summary>
    Function GenerateFileString(ByRef OpID As String, ByRef DocDate As String,
            ByRef DocNo As String, ByRef RefNo As String, ByRef Amount As Integer, ByRef Partner As String,
            ByRef PartnerAccount As String, ByRef Description As String, ByRef OpCode As String,
            ByRef mCurrency As String, ByRef PartnerBank As String, ByRef PartnerID As String, ByRef PayDate As String) As String
        On Error Resume Next
        GenerateFileString = "#7" & vbCrLf & "13" & vbCrLf & OpID & vbCrLf & DocDate & vbCrLf & DocNo & vbCrLf &
                                RefNo & vbCrLf & Amount & vbCrLf & Partner & vbCrLf & PartnerAccount & vbCrLf &
                                Description & vbCrLf & OpCode & vbCrLf & mCurrency & vbCrLf & PartnerBank & vbCrLf &
                                PartnerID & vbCrLf & PayDate
    End Function

    ''' <summary>
    ''' Parses a camt.052, .053 or .054 file and inserts one row per TxDtls through
    ''' InsertTransaction, all tied to one batch ID. It returns True and sets VPID_out once every
    ''' entry has been handled. It returns False as soon as an insert fails, and on an error before
    ''' the statement loop it also shows a message.
    ''' </summary>
    Private Function ImportSEPAPayments(ByRef FileName As String, ByRef VPID_out As String) As Boolean
        Dim XMLDoc As XmlDocument, XMLElem As XmlElement
        Dim XMLStmtNode As XmlNode
        Dim stmtID As String = "", bdt As Date, cd As String
        Dim acctSvcrRef As String, msgId As String = ""
        Dim bankTxCdDomnCd As String, ownerAcct As String, ccy As String, ntryRef As String
        Dim bankTxCdDomnFmlyCd As String, instdCcy As String, instdAmt As Decimal
        Dim bankTxCdDomnFmlySubFmlyCd As String, txId As String
        Dim partyID As String, partyNm As String, txAmt As Decimal, txCcy As String
        Dim partyBIC As String, partyAdr As String, rmtInfUstrd As String
        Dim partyAcctID As String, rmtInfStrdCditRefInfRef As String
        Dim bankTxCdPrtryCd As String
        Dim bankTxCdPrtryIssr As String, entryDtlsTxDtlsRefsPrtryTp As String
        Dim entryDtlsTxDtlsRefsPrtryRef As String, sts As String
        Dim bIsReversal As Boolean, bIsReport As Boolean
        Dim nsmgr As XmlNamespaceManager, XMLElemRpt As XmlElement
        Dim XMLElemRptList As XmlNodeList, partyAddress As XmlNodeList, adrLine As XmlElement
        Dim tempAmount As Decimal, tempCurr As String
        Dim node1 As XmlNode, amountNode As XmlNode, XMLElemTxDtlsList As XmlNodeList
        Dim entryDtlsTxDtls As XmlElement, XMLNodeTxDtlsList As XmlNodeList, XMLNodeTxDtls As XmlElement
        Dim recCheck As ISAFObject, updateStatement As String
        Dim paramVPtelebankID As Integer
        On Error GoTo Cleanup
        XMLDoc = New XmlDocument
        XMLDoc.PreserveWhitespace = False
        XMLDoc.Load(FileName)
        ' A VPTelebankID property reuses an existing batch. Otherwise a new VPTelebank row is
        ' created for the current user, and its ID is read after Update.
        If mProperties.Exists("VPTelebankID") Then
            paramVPtelebankID = CInt(ParamsValue(mProperties, "VPTelebankID"))
        Else
            recCheck = mSAFConnect.Parent.InitObject("VPTelebank", "", "1=0")
            With recCheck
                .AddNew()
                .Field("IDSAFUser") = mSAFConnect.UserID
                .Update()
                paramVPtelebankID = CInt(.Field("ID"))
            End With
            recCheck = Nothing
        End If

        XMLElem = XMLDoc.DocumentElement
        nsmgr = New XmlNamespaceManager(XMLDoc.NameTable)
        ' Binding prefix x to the root's namespace lets one set of XPath expressions serve
        ' camt.052, .053 and .054 in whatever version the file declares. A file that declares
        ' none is read again with its type's namespace as the default, so the paths match it too.
        If XMLElem.NamespaceURI <> "" Then
            nsmgr.AddNamespace("x", XMLDoc.DocumentElement.NamespaceURI)
        Else
            If XMLElem.FirstChild.Name = "BkToCstmrAcctRpt" Then
                nsmgr.AddNamespace("x", "urn:iso:std:iso:20022:tech:xsd:camt.052.001.02")
            ElseIf XMLElem.FirstChild.Name = "BkToCstmrStmt" Then
                nsmgr.AddNamespace("x", "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")
            ElseIf XMLElem.FirstChild.Name = "BkToCstmrDbtCdtNtfctn" Then
                nsmgr.AddNamespace("x", "urn:iso:std:iso:20022:tech:xsd:camt.054.001.02")
            End If
            ' Replaces only the first "<Document" in the serialised XML, which is the root's start
            ' tag.
            XMLDoc.LoadXml(Replace(XMLDoc.OuterXml, "<Document", "<Document xmlns=""" & nsmgr.LookupNamespace("x") & """", 1, 1))
            XMLElem = XMLDoc.DocumentElement
        End If


        ' Goes through the children of the BkToCstmr… element: GrpHdr supplies the message ID, and
        ' each Stmt, Ntfctn or Rpt is one account's block.
        For Each XMLStmtNode In XMLElem.FirstChild.ChildNodes
            If XMLStmtNode.Name = "GrpHdr" Then
                msgId = GetNodeValue(XMLStmtNode, "x:MsgId", nsmgr).InnerText
            ElseIf XMLStmtNode.Name = "Stmt" OrElse XMLStmtNode.Name = "Ntfctn" OrElse XMLStmtNode.Name = "Rpt" Then
                ' From here on, On Error Resume Next stays in force for the rest of the method.
                ' Each failing conversion or attribute read is skipped, and its variable keeps the
                ' value it was reset to.
                On Error Resume Next
                ' Only Rpt blocks (camt.052) let a TxDtls without its own amount take the entry's
                ' amount.
                If XMLStmtNode.Name = "Rpt" Then bIsReport = True Else bIsReport = False
                ownerAcct = ""
                ccy = ""
                node1 = XMLStmtNode
                stmtID = GetNodeValue(node1, "x:Id", nsmgr).InnerText
                ownerAcct = GetNodeValue(node1, "x:Acct/x:Id/x:IBAN", nsmgr).InnerText
                ' Accounts without an IBAN fall back to the Othr identifier.
                If ownerAcct = "" Then
                    ownerAcct = GetNodeValue(node1, "x:Acct/x:Id/x:Othr/x:Id", nsmgr).InnerText
                End If
                ccy = GetNodeValue(node1, "x:Acct/x:Ccy", nsmgr).InnerText
                ' Each Ntry is one booked entry. SelectNodes returns an empty list when there are
                ' none, so the loop simply does not run.
                XMLElemRptList = node1.SelectNodes("x:Ntry", nsmgr)
                If Not XMLElemRptList Is Nothing Then
                    For Each XMLElemRpt In XMLElemRptList
                        ' Every entry field is reset first, so a value that fails to parse cannot
                        ' carry over from the previous entry.
                        ntryRef = ""
                        tempCurr = ""
                        tempAmount = 0
                        cd = ""
                        sts = ""
                        ' A sentinel value: if BookgDt/Dt is missing, CDate fails and bdt keeps
                        ' this value, which triggers the DtTm fallback below.
                        bdt = Date.FromOADate(0)
                        acctSvcrRef = ""
                        bankTxCdDomnCd = ""
                        bankTxCdDomnFmlyCd = ""
                        bankTxCdDomnFmlySubFmlyCd = ""
                        bankTxCdPrtryCd = ""
                        bankTxCdPrtryIssr = ""
                        amountNode = Nothing
                        XMLElemTxDtlsList = Nothing
                        ' GetNodeValue returns an empty placeholder for a missing path, so
                        ' .InnerText gives "" instead of failing.
                        ntryRef = GetNodeValue(XMLElemRpt, "x:NtryRef", nsmgr).InnerText
                        amountNode = GetNodeValue(XMLElemRpt, "x:Amt", nsmgr)
                        tempCurr = amountNode.Attributes.GetNamedItem("Ccy").InnerText
                        ' Rounds the entry amount to two decimals using the locale's separator:
                        ' "1234.5" becomes 1234.50. An empty amount fails CDbl, so tempAmount
                        ' stays 0.
                        tempAmount = CDec(VB6Helper.VB6Helper.Vb6Format(CDbl(Replace(Trim(amountNode.InnerText), ".", VB6Helper.VB6Helper.Vb6Format(0, "."), , , CompareMethod.Text)), "0.00"))
                        cd = GetNodeValue(XMLElemRpt, "x:CdtDbtInd", nsmgr).InnerText
                        ' TryParse sets bIsReversal on every entry, to False when RvslInd is
                        ' missing or is not "true" or "false".
                        Boolean.TryParse(GetNodeValue(XMLElemRpt, "x:RvslInd", nsmgr).InnerText, bIsReversal)
                        sts = GetNodeValue(XMLElemRpt, "x:Sts", nsmgr).InnerText
                        bdt = CDate(GetNodeValue(XMLElemRpt, "x:BookgDt/x:Dt", nsmgr).InnerText)

                        ' Takes the first ten characters of BookgDt/DtTm, the date part of an ISO
                        ' date-time.
                        If bdt = Date.FromOADate(0) Then
                            bdt = CDate(Left(GetNodeValue(XMLElemRpt, "x:BookgDt/x:DtTm", nsmgr).InnerText, 10))
                        End If
                        acctSvcrRef = GetNodeValue(XMLElemRpt, "x:AcctSvcrRef", nsmgr).InnerText
                        bankTxCdDomnCd = GetNodeValue(XMLElemRpt, "x:BkTxCd/x:Domn/x:Cd", nsmgr).InnerText
                        bankTxCdDomnFmlyCd = GetNodeValue(XMLElemRpt, "x:BkTxCd/x:Domn/x:Fmly/x:Cd", nsmgr).InnerText
                        bankTxCdDomnFmlySubFmlyCd = GetNodeValue(XMLElemRpt, "x:BkTxCd/x:Domn/x:Fmly/x:SubFmlyCd", nsmgr).InnerText
                        bankTxCdPrtryCd = GetNodeValue(XMLElemRpt, "x:BkTxCd/x:Prtry/x:Cd", nsmgr).InnerText
                        bankTxCdPrtryIssr = GetNodeValue(XMLElemRpt, "x:BkTxCd/x:Prtry/x:Issr", nsmgr).InnerText

                        ' An entry with no NtryDtls or TxDtls inserts no row at all.
                        XMLElemTxDtlsList = XMLElemRpt.SelectNodes("x:NtryDtls", nsmgr)
                        If Not XMLElemTxDtlsList Is Nothing Then
                            For Each entryDtlsTxDtls In XMLElemTxDtlsList
                                XMLNodeTxDtlsList = Nothing
                                XMLNodeTxDtlsList = entryDtlsTxDtls.SelectNodes("x:TxDtls", nsmgr)
                                If Not XMLNodeTxDtlsList Is Nothing Then
                                    For Each XMLNodeTxDtls In XMLNodeTxDtlsList
                                        ' Transaction fields are reset for each TxDtls.
                                        ' Entry-level fields keep their values for every TxDtls of
                                        ' the entry.
                                        txId = ""
                                        entryDtlsTxDtlsRefsPrtryRef = ""
                                        entryDtlsTxDtlsRefsPrtryTp = ""
                                        instdAmt = 0
                                        instdCcy = ""
                                        txAmt = 0
                                        txCcy = ""
                                        partyAcctID = ""
                                        partyNm = ""
                                        partyAdr = ""
                                        partyBIC = ""
                                        partyID = ""
                                        rmtInfUstrd = ""
                                        rmtInfStrdCditRefInfRef = ""
                                        partyAddress = Nothing
                                        ' When the entry has neither reference, the first TxDtls's
                                        ' AcctSvcrRef is taken. That value then stays in place for
                                        ' the entry's later TxDtls, since acctSvcrRef is reset
                                        ' only for each entry.
                                        If ntryRef = "" And acctSvcrRef = "" Then
                                            acctSvcrRef = GetNodeValue(XMLNodeTxDtls, "x:Refs/x:AcctSvcrRef", nsmgr).InnerText
                                        End If
                                        ' AcctSvcrRef = uniq id
                                        txId = GetNodeValue(XMLNodeTxDtls, "x:Refs/x:EndToEndId", nsmgr).InnerText
                                        ' When EndToEndId is empty or NOTPROVIDED, InstrId is used
                                        ' instead. The result is stored as InstructionId.
                                        If txId = "" OrElse txId = "NOTPROVIDED" Then
                                            txId = GetNodeValue(XMLNodeTxDtls, "x:Refs/x:InstrId", nsmgr).InnerText
                                        End If
                                        entryDtlsTxDtlsRefsPrtryTp = GetNodeValue(XMLNodeTxDtls, "x:Refs/x:Prtry/x:Tp", nsmgr).InnerText
                                        entryDtlsTxDtlsRefsPrtryRef = GetNodeValue(XMLNodeTxDtls, "x:Refs/x:Prtry/x:Ref", nsmgr).InnerText
                                        ' A missing instructed amount fails CDbl and leaves
                                        ' instdAmt at 0.
                                        instdAmt = CDec(VB6Helper.VB6Helper.Vb6Format(CDbl(Replace(Trim(GetNodeValue(XMLNodeTxDtls, "x:AmtDtls/x:InstdAmt/x:Amt", nsmgr).InnerText), ".", VB6Helper.VB6Helper.Vb6Format(0, "."), , , CompareMethod.Text)), "0.00"))
                                        ' The placeholder node has no attributes, so Ccy is
                                        ' checked for Nothing before it is read.
                                        If Not GetNodeValue(XMLNodeTxDtls, "x:AmtDtls/x:InstdAmt/x:Amt", nsmgr).Attributes.GetNamedItem("Ccy") Is Nothing Then
                                            instdCcy = GetNodeValue(XMLNodeTxDtls, "x:AmtDtls/x:InstdAmt/x:Amt", nsmgr).Attributes.GetNamedItem("Ccy").InnerText
                                        End If
                                        txAmt = CDec(VB6Helper.VB6Helper.Vb6Format(CDbl(Replace(Trim(GetNodeValue(XMLNodeTxDtls, "x:AmtDtls/x:TxAmt/x:Amt", nsmgr).InnerText), ".", VB6Helper.VB6Helper.Vb6Format(0, "."), , , CompareMethod.Text)), "0.00"))
                                        ' If TxAmt is missing, the placeholder has no Ccy. That
                                        ' read fails and is skipped, so txCcy keeps its reset
                                        ' value "".
                                        txCcy = GetNodeValue(XMLNodeTxDtls, "x:AmtDtls/x:TxAmt/x:Amt", nsmgr).Attributes.GetNamedItem("Ccy").InnerText
                                        ' A report TxDtls with no amount of its own takes the
                                        ' entry's amount and currency.
                                        If (txAmt = 0 AndAlso txCcy = "" AndAlso bIsReport) Then
                                            txAmt = tempAmount
                                            txCcy = tempCurr
                                        End If
                                        ' Any TxDtls with no transaction amount and no instructed
                                        ' amount also takes the entry's amount and currency.
                                        If (txAmt = 0 AndAlso txCcy = "" AndAlso instdAmt = 0 AndAlso instdCcy = "") Then
                                            txAmt = tempAmount
                                            txCcy = tempCurr
                                        End If
                                        ' The party* variables hold the counterparty: the debtor
                                        ' for a CRDT entry, the creditor otherwise.
                                        If cd = "CRDT" Then
                                            partyNm = GetNodeValue(XMLNodeTxDtls, "x:RltdPties/x:Dbtr/x:Nm", nsmgr).InnerText
                                            partyAddress = XMLNodeTxDtls.SelectNodes("x:RltdPties/x:Dbtr/x:PstlAdr/x:AdrLine", nsmgr)
                                            If Not partyAddress Is Nothing Then
                                                For Each adrLine In partyAddress
                                                    ' Address lines are joined with a space before each
                                                    ' one, so "A" and "B" give " A B". InsertTransaction
                                                    ' cuts the result to 127 characters.
                                                    partyAdr = partyAdr & " " & adrLine.InnerText
                                                Next
                                            End If
                                            partyID = GetNodeValue(XMLNodeTxDtls, "x:RltdPties/x:Dbtr/x:Id/x:OrgId/x:Othr/x:Id", nsmgr).InnerText
                                            If partyID = "" Then
                                                partyID = GetNodeValue(XMLNodeTxDtls, "x:RltdPties/x:Dbtr/x:Id/x:PrvtId/x:Othr/x:Id", nsmgr).InnerText
                                            End If
                                            partyAcctID = GetNodeValue(XMLNodeTxDtls, "x:RltdPties/x:DbtrAcct/x:Id/x:IBAN", nsmgr).InnerText
                                            If partyAcctID = "" Then
                                                partyAcctID = GetNodeValue(XMLNodeTxDtls, "x:RltdPties/x:DbtrAcct/x:Id/x:Othr/x:Id", nsmgr).InnerText
                                            End If
                                            partyBIC = GetNodeValue(XMLNodeTxDtls, "x:RltdAgts/x:DbtrAgt/x:FinInstnId/x:BIC", nsmgr).InnerText
                                        Else
                                            partyNm = GetNodeValue(XMLNodeTxDtls, "x:RltdPties/x:Cdtr/x:Nm", nsmgr).InnerText
                                            partyAddress = XMLNodeTxDtls.SelectNodes("x:RltdPties/x:Cdtr/x:PstlAdr/x:AdrLine", nsmgr)
                                            If Not partyAddress Is Nothing Then
                                                For Each adrLine In partyAddress
                                                    partyAdr = partyAdr & " " & adrLine.InnerText
                                                Next
                                            End If

                                            partyID = GetNodeValue(XMLNodeTxDtls, "x:RltdPties/x:Cdtr/x:Id/x:OrgId/x:Othr/x:Id", nsmgr).InnerText
                                            If partyID = "" Then
                                                partyID = GetNodeValue(XMLNodeTxDtls, "x:RltdPties/x:Cdtr/x:Id/x:PrvtId/x:Othr/x:Id", nsmgr).InnerText
                                            End If
                                            partyAcctID = GetNodeValue(XMLNodeTxDtls, "x:RltdPties/x:CdtrAcct/x:Id/x:IBAN", nsmgr).InnerText
                                            If partyAcctID = "" Then
                                                partyAcctID = GetNodeValue(XMLNodeTxDtls, "x:RltdPties/x:CdtrAcct/x:Id/x:Othr/x:Id", nsmgr).InnerText
                                            End If
                                            partyBIC = GetNodeValue(XMLNodeTxDtls, "x:RltdAgts/x:CdtrAgt/x:FinInstnId/x:BIC", nsmgr).InnerText
                                        End If
                                        ' The unstructured text becomes Explanation, and the
                                        ' structured creditor reference becomes Reference.
                                        rmtInfUstrd = GetNodeValue(XMLNodeTxDtls, "x:RmtInf/x:Ustrd", nsmgr).InnerText
                                        rmtInfStrdCditRefInfRef = GetNodeValue(XMLNodeTxDtls, "x:RmtInf/x:Strd/x:CdtrRefInf/x:Ref", nsmgr).InnerText

                                        ' The entry amount and currency (tempAmount, tempCurr) go
                                        ' into Amount and Currency, and each TxDtls amount goes
                                        ' into the transaction columns. A failed insert ends the
                                        ' parse with False.
                                        If Not InsertTransaction(msgId, stmtID, FileName, ownerAcct, ccy, ntryRef, tempCurr, tempAmount, cd, bIsReversal, sts, bdt, acctSvcrRef, bankTxCdDomnCd, bankTxCdDomnFmlyCd, bankTxCdDomnFmlySubFmlyCd, bankTxCdPrtryCd, bankTxCdPrtryIssr, txId, entryDtlsTxDtlsRefsPrtryRef, entryDtlsTxDtlsRefsPrtryTp, instdAmt, instdCcy, txAmt, txCcy, partyAcctID, partyNm, partyAdr, partyBIC, partyID, rmtInfUstrd, rmtInfStrdCditRefInfRef, paramVPtelebankID) Then
                                            GoTo Cleanup
                                        End If

                                    Next
                                End If
                            Next
                        End If
                    Next
                End If

            End If
        Next
        ' Copies the currency and bank-account IDs from Q_SAFBTransaction onto this batch's link
        ' rows. Because of the left join, a link row with no matching view row gets nulls.
        If mTableName = "SAFBTransaction" Then
            updateStatement = "update v" & vbNewLine &
                        " set idgrcurrency=q.idgrcurrency, idgrbankaccount=q.idgrbankaccount" & vbNewLine &
                        " from vptelebankrow v" & vbNewLine &
                        " left join Q_SAFBTransaction q on q.id=v.idsafbtransaction" & vbNewLine &
                        " where v.idvptelebank=" & CStr(paramVPtelebankID)
            mSAFConnect.ExecuteSQL(updateStatement)
        End If
        ' Errors that were skipped under Resume Next are cleared so that Cleanup does not report
        ' them on success.
        Err.Clear()
        ImportSEPAPayments = True
        VPID_out = CStr(paramVPtelebankID)
' Shows a message only when an error is still pending. A plain failed insert arrives here without
' one.
Cleanup:
        If Err.Number <> 0 Then
            mCallback.MsgBox(1, Err.Description, vbOKOnly + vbExclamation)
        End If
    End Function


    ''' <summary>
    ''' Builds a single INSERT … SELECT … WHERE NOT EXISTS. Text goes in as N'' literals escaped
    ''' with SQLReplace, amounts go through SQLDouble, the reversal flag becomes 1 or 0, and the
    ''' booking date goes through SQLDate. It returns True once the statements have run; on an error
    ''' it shows the message and returns False.
    ''' </summary>
    Private Function InsertTransaction(ByRef MsgID As String, ByRef StmtId As String _
            , ByRef FileName As String, ByRef OwnerAccount As String, ByRef OwnerCurrency As String, ByRef EntryReference As String _
            , ByRef tCurrency As String, ByRef Amount As Decimal, ByRef CD As String, ByRef ReversalIndicator As Boolean _
            , ByRef Status As String, ByRef BookingDate As Date, ByRef AccountServicerReference As String, ByRef DomainCode As String _
            , ByRef DomainFamilyCode As String _
            , ByRef DomainSubFamilyCode As String, ByRef ProprietaryCode As String, ByRef Issuer As String _
            , ByRef InstructionIdentification As String, ByRef ProprietaryReference As String, ByRef ProprietaryRefType As String _
            , ByRef InstructedAmount As Decimal, ByRef InstructedCurrency As String _
            , ByRef TransactionAmount As Decimal, ByRef TransactionCurrency As String _
            , ByRef PartnerAccount As String, ByRef PartnerName As String, ByRef PartnerAddress As String _
            , ByRef PartnerBIC As String, ByRef PartnerIdentity As String, ByRef Explanation As String _
            , ByRef Reference As String, ByRef VPId As Integer) As Boolean
        On Error GoTo Cleanup

        Dim sqlInsert As String, sID As String, referenceVPid As String
        ' For SAFBTransaction the batch is linked through vptelebankrow below. Other tables get
        ' the batch ID in an idvptelebank column of the inserted row.
        If mTableName = "SAFBTransaction" Then
            sID = ""
            referenceVPid = ""
        Else
            sID = ", idvptelebank"
            referenceVPid = ", " & CStr(VPId)
        End If

        ' The insert is skipped while a row with the same entry reference and account-servicer
        ' reference (nulls compared as empty) exists without IDGDocument. Rows already tied to a
        ' document do not block it, nor does anything block an entry that lacks both references.
        sqlInsert = "insert into " & mTableName & " (MsgId, StmtId, OwnerAcc, OwnerAccCurrency, EntryReference" & vbNewLine &
           "   , Amount, Currency, CD, Reversal, BookingDate" & vbNewLine &
           vbTab & ", AccServicerReference, DomainCode, DomainFamilyCode" & vbNewLine &
           "   , DomainSubFamilyCode, PropCode, Issuer, InstructionId" & vbNewLine &
           "   , PropRefType, PropReference" & vbNewLine &
           "   , InstructedAmount, InstructedCurrency, TranAmount" & vbNewLine &
           vbTab & ", TranCurrency, PartnerName, PartnerIdentity, PartnerAcc" & vbNewLine &
           "   , PartnerBIC, Explanation, PartnerAddress, Reference" & vbNewLine &
           vbTab & ", Filename, TS" & sID & ") " & vbNewLine &
           "select N'" & SQLReplace(MsgID) & "', N'" & SQLReplace(StmtId) & "', N'" & SQLReplace(OwnerAccount) & "', N'" & SQLReplace(OwnerCurrency) & "', N'" & SQLReplace(EntryReference) & "'" & vbNewLine &
           "   , " & SQLDouble(Amount) & ", N'" & SQLReplace(tCurrency) & "', N'" & SQLReplace(CD) & "', " & If(ReversalIndicator = True, "1", "0") & ", " & SQLDate(BookingDate, False, True) & vbNewLine &
           "   , N'" & SQLReplace(AccountServicerReference) & "', N'" & SQLReplace(DomainCode) & "', N'" & SQLReplace(DomainFamilyCode) & "'" & vbNewLine &
           "   , N'" & SQLReplace(DomainSubFamilyCode) & "', N'" & SQLReplace(ProprietaryCode) & "', N'" & SQLReplace(Issuer) & "', N'" & SQLReplace(InstructionIdentification) & "'" & vbNewLine &
           "   , N'" & SQLReplace(ProprietaryRefType) & "', N'" & SQLReplace(ProprietaryReference) & "'" & vbNewLine &
           "   , " & SQLDouble(InstructedAmount) & ", N'" & SQLReplace(InstructedCurrency) & "', " & SQLDouble(TransactionAmount) & "" & vbNewLine &
           "   , N'" & SQLReplace(TransactionCurrency) & "', N'" & SQLReplace(PartnerName) & "', N'" & SQLReplace(PartnerIdentity) & "', N'" & SQLReplace(PartnerAccount) & "'" & vbNewLine &
           "   , N'" & SQLReplace(PartnerBIC) & "', N'" & SQLReplace(Explanation) & "', left(N'" & SQLReplace(PartnerAddress) & "',127), N'" & SQLReplace(Reference) & "'" & vbNewLine &
           "   , N'" & SQLReplace(FileName) & "', getdate() " & referenceVPid & vbNewLine &
           "where not exists (select *" & vbNewLine &
           "       from " & mTableName & vbNewLine &
           "       where isnull(entryreference,'')=N'" & SQLReplace(EntryReference) & "' and isnull(accservicerreference,'')=N'" & SQLReplace(AccountServicerReference) & "' and IDGDocument is null and N'" & SQLReplace(EntryReference & AccountServicerReference) & "'<>'')"

        mSAFConnect.ExecuteSQL(sqlInsert)
        ' A zero VPId inserts no link. The link goes to the newest matching row not yet tied to
        ' a document, whether just inserted or already present, and never twice for one batch.
        If VPId <> 0 Then

            If mTableName = "SAFBTransaction" Then
                sqlInsert = "insert into vptelebankrow (idvptelebank, idsafbtransaction)" & vbNewLine &
                    "select " & CStr(VPId) & ", b.id" & vbNewLine &
                    "from safbtransaction b" & vbNewLine &
                    "where b.id=(select max(id)" & vbNewLine &
                    "       from safbtransaction" & vbNewLine &
                    "       where isnull(entryreference,'')='" & SQLReplace(EntryReference) & "' and isnull(accservicerreference,'')='" & SQLReplace(AccountServicerReference) & "' and IDGDocument is null)" & vbNewLine &
                    "   and not exists (select * from vptelebankrow where idvptelebank=" & CStr(VPId) & " and idsafbtransaction=b.id)"
                mSAFConnect.ExecuteSQL(sqlInsert)
            End If
        End If
        ' Reached only when both statements ran without error. Err is cleared so Cleanup shows
        ' nothing.
        InsertTransaction = True
        Err.Clear()
Cleanup:
        ' Any SQL error is shown to the user, and the False result makes ImportSEPAPayments stop.
        If Err.Number <> 0 Then
            GoTo ShowError
            Resume
ShowError:
            mCallback.MsgBox(1, Err.Description, vbOKOnly + vbExclamation)
        End If
    End Function

    ''' <summary>
    ''' Doubles single quotes so that text can sit inside a SQL literal: O'Neil becomes O''Neil.
    ''' Text values placed into SQL in this class go through it.
    ''' </summary>
    Private Function SQLReplace(ByRef Value As String) As String
        On Error Resume Next
        SQLReplace = Replace(Value, "'", "''", , , CompareMethod.Text)
    End Function
    ''' <summary>
    ''' Replaces each character that is not allowed in a file name with an underscore. For example,
    ''' "EE00/EUR" becomes "EE00_EUR".
    ''' </summary>
    Private Function FileNamePart(ByVal Value As String) As String
        Dim sb As New StringBuilder(Value)
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            sb.Replace(c, "_"c)
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Works out the log file name, resets the log counters, and deletes an existing log when
    ''' ReCreate is set. It returns the name, or an empty name if any step fails.
    ''' </summary>
    Private Function CreateLogFile(ByRef SourceName As String, Optional ByVal Extension As String = ".errors.txt", Optional ByRef ReCreate As Boolean = True) As String
        On Error GoTo LFErr
        Dim RightChars As Short

        m_LogCount = 0 : m_LogText = "" : m_LogName = ""
        ' Adds a leading dot when it is missing, so "txt" becomes ".txt".
        Extension = If(Left(Extension, 1) = ".", "", ".") & Extension
        ' Length of the last extension part, dot included. For ".errors.txt", 11 − 8 + 1 = 4,
        ' which is ".txt".
        RightChars = CShort(Len(Extension) - InStrRev(Extension, ".", , CompareMethod.Text) + 1)
        ' With no source name, the log is named after today's date in the user's Personal folder.
        If SourceName = "" Then
            m_LogName = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\" & VB6Helper.VB6Helper.Vb6Format(Today, "yyyymmdd") & Extension
        ElseIf Right(Extension, RightChars) = Right(SourceName, RightChars) Then
            m_LogName = Left(SourceName, Len(SourceName) - RightChars) & Extension
            ' Swapping can give back the source itself. With Extension ".txt", "a.txt" would
            ' become "a.txt", so the name becomes "a.txt.txt".
            If m_LogName = SourceName Then m_LogName = SourceName & Extension
        Else
            m_LogName = SourceName & Extension
        End If
        If ReCreate AndAlso File.Exists(m_LogName) Then File.Delete(m_LogName)
        CreateLogFile = m_LogName
        Exit Function
' An empty m_LogName makes AddLogEntry skip writing to a file.
LFErr:
        m_LogName = "" ' Do not use this file
    End Function
    ''' <summary>
    ''' Keeps every entry in m_LogText even without a log file, and returns True only when the line
    ''' reached the file. ErrorLocation only marks progress.
    ''' </summary>
    Private Function AddLogEntry(ByRef LogEntry As String) As Boolean
        Dim oLogFile As System.IO.StreamWriter = Nothing, ErrorLocation As Integer = 1
        m_LogText = m_LogText & LogEntry & vbCrLf
        ErrorLocation = 2
        ' Without a log name the entry is only kept in memory, and the result stays False.
        If m_LogName <> "" Then
            ErrorLocation = 3
            Err.Clear()
            ErrorLocation = 4
            Try
                ErrorLocation = 5
                ' Opens the file in append mode, so each call adds one line.
                oLogFile = New StreamWriter(m_LogName, True)
                ErrorLocation = 6
            Catch myException As Exception
                ErrorLocation = 7
                ' Only security and access errors get a single retry after 100 ms. If the retry
                ' also fails, the line is not written.
                If TypeOf myException Is Security.SecurityException OrElse TypeOf myException Is UnauthorizedAccessException Then
                    'Wait a litle bit
                    ErrorLocation = 8
                    System.Threading.Thread.Sleep(100)
                    ErrorLocation = 9
                    Try
                        ErrorLocation = 10
                        oLogFile = New StreamWriter(m_LogName, True)
                        ErrorLocation = 11
                    Catch myException1 As Exception
                        'sorry,folder is locked
                        ErrorLocation = 12
                        GoTo Done
                    End Try
                    ErrorLocation = 14
                End If
                ErrorLocation = 15
            End Try
            ErrorLocation = 16
            oLogFile.WriteLine(LogEntry)
            ErrorLocation = 17
            oLogFile.Close()
            ErrorLocation = 18
            ' m_LogCount counts only the lines that actually reached the file.
            m_LogCount = m_LogCount + 1 ' One more ticket in one log
            ErrorLocation = 19
            AddLogEntry = True
Done:
            ErrorLocation = 20
        End If
    End Function
#End Region

#Region "Export Payment data"
    ''' <summary>
    ''' Export is not supported: it always returns Nothing.
    ''' </summary>
    Public Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Return Nothing
    End Function

    Public Property IsNETPlugin() As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode() As String Implements ISAFImportExportNET.Mode
#End Region

#Region "Generate and Print my section settings"
    ''' <summary>
    ''' Reports False without showing any options.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        Return False
    End Function
#End Region

#Region "XMLElem problem solver"
    ''' <summary>
    ''' Runs the XPath and never returns Nothing. A missing path yields an empty element named
    ''' "empty", so callers can read InnerText as "". This overload is chosen for XmlElement
    ''' arguments such as each Ntry and TxDtls.
    ''' </summary>
    Private Function GetNodeValue(ByVal elem As XmlElement, ByVal NodePath As String, ByVal ns As XmlNamespaceManager) As XmlNode
        Dim myRes As System.Xml.XmlNode
        myRes = elem.SelectSingleNode(NodePath, ns)
        If Not myRes Is Nothing Then Return myRes
        ' The placeholder has no attributes. Attributes.GetNamedItem on it returns Nothing, and
        ' callers reading Ccy must allow for that.
        myRes = elem.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "empty", "")
        myRes.InnerText = Nothing : Return myRes
    End Function
    ''' <summary>
    ''' Same lookup for plain XmlNode arguments, such as the statement block and the amount node.
    ''' This overload returns the placeholder without setting its text.
    ''' </summary>
    Private Function GetNodeValue(ByVal elem As XmlNode, ByVal NodePath As String, ByVal ns As XmlNamespaceManager) As XmlNode
        Dim myRes As System.Xml.XmlNode
        myRes = elem.SelectSingleNode(NodePath, ns)
        If Not myRes Is Nothing Then Return myRes
        myRes = elem.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "empty", "")
        Return myRes
    End Function
#End Region

End Class
