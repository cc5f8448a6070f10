' Imports ISO 20022 camt bank statements, account reports and debit/credit notifications from XML
' into the host database, either from one given file or from every file in a configured input
' folder. ImportData reads the settings from the shared parameter bag and picks the files.
' ImportOneFile checks each file's header and root, then hands it to ImportSEPAPayments. That
' method opens or reuses a VPTelebank batch, walks every entry's transaction details and passes
' each to InsertTransaction, which writes one row into the target table and links it to the batch.
' Afterwards ImportOneFile can run the host's ImportTransaction, drop the batch header and move
' the file to the output folder. The connection, table name and disable flag are fields that
' ImportData sets first, so the other methods depend on it having run.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Xml
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper
Imports System.Threading


''' <summary>
''' Of the plugin interface, only import does real work; ExportData and SetOptions return default
''' values.
''' </summary>
Public Class mTaskuImport : Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET

   ' Siin kontrollime Swedbanki teenuse All in one abil väljastatud laekumisi
   ' (sh tasumisi) elektroonilisse väljavõttefaili perioodi kohta

   Private mCallback As ISAFCallback
   ''' <summary>
   ''' Parameter bag shared with the host. Settings are read from it under keys such as
   ''' General/FilePath, and the resulting batch ID goes back to the caller under MsgId.
   ''' </summary>
   Private mProperties As ISAFParams
   ''' <summary>
   ''' Set only at the start of ImportData; every database call in the other methods goes through
   ''' it.
   ''' </summary>
   Private mSAFConnect As ISAFConnect
   Private mImpFileRow As String

   ''' <summary>
   ''' Set by ImportOneFile, and True only when the root is Document and its first child is one of
   ''' the three camt message kinds.
   ''' </summary>
   Private bSEPA As Boolean
   ''' <summary>
   ''' Holds the whole text of the file being checked, but only its first characters are examined.
   ''' </summary>
   Private tBuffer As String
   ''' <summary>
   ''' OutPath, ErrorsPath and FilePath get a trailing backslash in folder mode, so names can be
   ''' joined and swapped by plain string operations.
   ''' </summary>
   Private mOutPath As String
   Private mErrorsPath As String
   Private mFilePath As String
   ''' <summary>
   ''' Assigned only when the DisableImportTransactions parameter exists, so on a reused instance a
   ''' value from an earlier call stays when the parameter is absent.
   ''' </summary>
   Private bDisableImportTransactions As Boolean
   ''' <summary>
   ''' The target table decides two things. Under the default SAFBTransaction, rows link to the
   ''' batch through vptelebankrow. Under any other name, the row's own idvptelebank column is
   ''' filled.
   ''' </summary>
   Private mTableName As String
   ''' <summary>
   ''' m_LogName, m_LogCount and m_LogText are reset by CreateLogFile and filled by AddLogEntry.
   ''' </summary>
   Private m_LogName As String
   Private m_LogCount As Integer
   Private m_LogText As String
   Private bNoUI As Boolean

   Private Const SwedBankBIC As String = "HABAEE2X"

   ''' <summary>
   ''' Progress calls in ImportData check for Nothing, but every MsgBox call uses the callback
   ''' directly, so it has to be set before an import that can show a message.
   ''' </summary>
   Private WriteOnly Property Callback() As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
      Set(Value As SAFTypeLibNET.ISAFCallback)
         mCallback = Value
      End Set
   End Property

   ''' <summary>
   ''' Mask the host uses to offer XML files for selection.
   ''' </summary>
   Private ReadOnly Property ImportFileMask() As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
      Get
         ImportFileMask = UIStrings.SStr(UIStrings.safStrings.strFileMaskXML, "", "")
      End Get
   End Property

   ''' <summary>
   ''' A bag assigned by the host replaces the one made in the constructor, and every later setting
   ''' is read from it.
   ''' </summary>
   Private Property Properties() As ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
      Get
         Properties = mProperties
      End Get
      Set(Value As ISAFParams)
         mProperties = Value
      End Set
   End Property

   ''' <summary>
   ''' Starts with an empty parameter bag, so Properties is not Nothing before the host assigns one.
   ''' </summary>
   Private Sub Class_Initialize()
      mProperties = VB6Helper.VB6Helper.CreateParams()
   End Sub

   Public Sub New()
      MyBase.New()
      Class_Initialize()
   End Sub

   Private Sub Class_Terminate()
      mProperties = Nothing
   End Sub

   ''' <summary>
   ''' Results are not returned; the function always yields Nothing, and the batch ID is published
   ''' through the MsgId parameter. Because of On Error GoTo, any runtime error here or in
   ''' ImportOneFile, including a failed file read or XML load, ends the whole import silently at
   ''' label_exit.
   ''' </summary>
   Private Overloads Function ISAFImportExportNET_ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData

      On Error GoTo label_exit

      Dim sAction As String
      Dim VPIDout As Integer
      Dim FileNames() As String
      Dim OneFileName As String

      If Not mCallback Is Nothing Then
         ' The progress display opens before any check, even when the import then ends at once.
         mCallback.Notify(124, enuSAFNotifies.safNotifyProgressShow, "", 12)
         mCallback.Notify(124, enuSAFNotifies.safNotifyProgressStatus, "", Nothing)
      End If

      mSAFConnect = SAFConnect

      ' Without a connection nothing is read or imported.
      If mSAFConnect Is Nothing Then GoTo label_exit

      ' Cleared first so a caller never reads a batch ID left from an earlier run. In folder mode
      ' it stays empty unless DisableSAFImport sets it per file.
      ParamsValue(mProperties, "MsgId") = ""

      ' An empty FilePath selects single-file mode; otherwise the folder named there is scanned.
      mOutPath = ParamsValue(mProperties, "General", "OutPath")
      mErrorsPath = ParamsValue(mProperties, "General", "ErrorsPath")
      mFilePath = ParamsValue(mProperties, "General", "FilePath")
      bNoUI = ParamsValue(mProperties, "NoUI")

      'As part of the ImportProcessor implementation, plugins may disable the import of transactions inside 
      'CashDocs and VPTelebanks depending on their own logic or settings. The included bank statement 
      'plugins evaluate the settings stored in the GRImportData table for that purpose.
      '
      'The ImportTransaction method of the SAFBTransaction ISAFObject remains callable in any case so as to 
      'keep backwards compatibility. When executed with the DisableSAFImport option set to TRUE, the method 
      'will take the bank code from the respective settings stored in the GRImportData table instead of 
      'VBAStatements. In both cases SAFBTransaction rows and respective *Rows entries are added in SAF. 
      '
      'In order to prevent CashDoc and VPTelebank transactions being generated from the newly inserted 
      'SAFBTransaction rows, plugin authors need to set the DisableImportTransactions property of the SAFTypeLib
      'and leave the decision to the SAFs import processor.
      If mProperties.Exists("DisableImportTransactions") Then
         bDisableImportTransactions = ParamsValue(mProperties, "DisableImportTransactions")
      End If

      ' Target table defaults to SAFBTransaction unless a TableName parameter is given.
      mTableName = "SAFBTransaction"
      If mProperties.Exists("TableName") Then
         mTableName = Convert.ToString(ParamsValue(mProperties, "TableName"))
      End If
      'Kas algandmed valitud kataloogist või valitud failist?

      If mFilePath = "" Then
         ' Single-file mode. The file is never moved, so passing FileName again as the move target
         ' has no effect. VPIDout stays 0 when the import fails, so MsgId becomes 0 in that case.
         If FileName = "" Then GoTo label_exit

         ImportOneFile(FileName, True, FileName, VPIDout, "")
         ' Overwrites any MsgId that ImportOneFile set under DisableSAFImport; on success both
         ' hold the same batch ID.
         ParamsValue(mProperties, "MsgId") = VPIDout
         GoTo label_exit
      Else

         'Kontrollime kataloogi olemasolu

         If Dir(mFilePath, FileAttribute.Directory) = "" _
            OrElse Dir(mOutPath, FileAttribute.Directory) = "" _
            Or Dir(mErrorsPath, FileAttribute.Directory) = "" Then
            ' All three folders must exist; Dir returns an empty string for a folder it cannot
            ' find.
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrFilePathsNotDefined), SAFMsgBoxStyle.mbOKOnly Or SAFMsgBoxStyle.mbExclamation, "", "", 0)
            GoTo label_exit
         End If

         ' Trailing separators make the folder swap on the output name work. For example, C:\in
         ' becomes C:\in\, so C:\in\a.xml maps cleanly to OutPath.
         If Right(mFilePath, 1) <> "\" Then mFilePath = mFilePath & "\"
         If Right(mOutPath, 1) <> "\" Then mOutPath = mOutPath & "\"
         If Right(mErrorsPath, 1) <> "\" Then mErrorsPath = mErrorsPath & "\"

      End If

      ' Checked again through the .NET API, because the listing below uses it.
      If Not Directory.Exists(mFilePath) Then
         mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_DontExist) & vbNewLine, SAFMsgBoxStyle.mbOKOnly Or SAFMsgBoxStyle.mbExclamation, "", "", 0)
         GoTo label_exit
      End If

      ' Listed with the system's separator and handed on with "\", since MONO_IOMAP does not map
      ' the folder of a directory listing.
      FileNames = Directory.GetFiles(Replace(mFilePath, "\", Path.DirectorySeparatorChar)).Select(Function(n) Replace(n, Path.DirectorySeparatorChar, "\")).ToArray()

      ' Files are processed in the order the listing returns them, each on its own. A file that
      ' fails does not stop the ones after it unless ImportOneFile returns False without a Skip.
      For Each OneFileName In FileNames

         ' Under Option Compare Text the suffix test ignores case, so a.xml.sig and A.XML.SIG are
         ' both skipped. Any name whose last three characters are sig is also skipped.
         If Right(OneFileName, 3) = "sig" Then GoTo skipit

         ' The FileName parameter is reused as the current file for the rest of the loop body.
         FileName = OneFileName
         sAction = ""

         ' The output name swaps the input folder for OutPath in the full path,
         ' case-insensitively and at every occurrence, e.g. C:\in\a.xml with C:\in\ and C:\out\
         ' becomes C:\out\a.xml. A file that is not camt sets Action to Skip and stays where it
         ' is; any other failure ends the loop, and later files wait for the next run.
         If Not ImportOneFile(FileName, False, Replace(OneFileName, mFilePath, mOutPath, 1, -1, CompareMethod.Text), , sAction) Then
            If sAction <> "Skip" Then
               Exit For
            End If
         End If

skipit:
      Next

label_exit:
      ' Errors are swallowed here, and the caller only sees a Nothing result.
      On Error Resume Next
   End Function

   ''' <summary>
   ''' Returns False when the file is skipped as non-camt, and in single-file mode also when the
   ''' import fails or imported transactions are disabled. In folder mode a failed import still
   ''' returns True but leaves the file in place. There is no error handler, so exceptions go up to
   ''' ImportData. outVPID is only written on success.
   ''' </summary>
   Private Function ImportOneFile(ByVal FileName As String, ByVal OneFile As Boolean, ByVal MoveFileName As String, Optional ByRef outVPID As Integer = 0, Optional ByRef Action As String = "") As Boolean

      Dim bFileImportError As Boolean
      Dim bret As Boolean
      Dim InFile As StreamReader
      Dim VPID As String = ""
      Dim oXML As XmlDocument
      Dim tRoot As XmlElement
      Dim o As ISAFObject

      ' The file is read in full only for the header test; the XML parser reads it again from disk
      ' below.
      InFile = New StreamReader(FileName, System.Text.Encoding.Default, True)
      tBuffer = InFile.ReadToEnd
      InFile.Close()

      ' Under Option Compare Text the declaration test ignores case. A file without an XML
      ' declaration, or with leading whitespace before it, does not match either form and is
      ' treated as not XML.
      If (
          Left(tBuffer, 6) = "<?xml " Or
          Left(tBuffer, 9) = Chr(&HEF) & Chr(&HBB) & Chr(&HBF) & "<?xml "
      ) Then
      Else
         ' Only single-file mode shows a message; in folder mode a wrong file is skipped silently
         ' and stays in the input folder.
         If OneFile Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFMsgBoxStyle.mbOKOnly Or SAFMsgBoxStyle.mbExclamation, "", "", 0)
         End If
         Action = "Skip"
         GoTo label_exit
      End If

      oXML = New XmlDocument
      oXML.PreserveWhitespace = False
      oXML.Load(FileName)

      tRoot = oXML.DocumentElement

      bSEPA = False
      ' Name is the qualified name, so a root written with a prefix such as ns:Document fails this
      ' test. Whitespace is not preserved, so the first child is the first element unless a
      ' comment or similar node comes before it.
      If tRoot.Name = "Document" Then
         Select Case tRoot.FirstChild.Name
            Case "BkToCstmrStmt", "BkToCstmrAcctRpt", "BkToCstmrDbtCdtNtfctn"
               bSEPA = True
         End Select
      End If

      If bSEPA = False Then
         If OneFile Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFMsgBoxStyle.mbOKOnly Or SAFMsgBoxStyle.mbExclamation, "", "", 0)
         End If
         Action = "Skip"
         GoTo label_exit
      End If

      ' VPID comes back as text and is converted to Integer for outVPID.
      bret = ImportSEPAPayments(FileName, VPID)
      If bret Then outVPID = VPID

      ' The host import runs only for a batch that was fully inserted and when transactions are
      ' not disabled. The disabled case takes the Else path, so such files are never moved.
      If bret AndAlso Not bDisableImportTransactions Then
         bFileImportError = False

         ' The host's ImportTransaction gets the callback, batch ID and file name; its result is
         ' assigned to bret but not checked afterwards.
         o = mSAFConnect.Parent.NewObject("SAFBTransaction")
         Dim p As ISAFParams = mSAFConnect.Parent.newISAFParams
         ParamsValue(p, "CallBack") = mCallback
         ParamsValue(p, "MsgID") = VPID
         ParamsValue(p, "FileName") = FileName

         ' DisableSAFImport is passed through to the host call and also publishes the batch ID as
         ' MsgId.
         If ParamsValue(mProperties, "DisableSAFImport") Then
            ParamsValue(p, "DisableSAFImport") = True
            ParamsValue(mProperties, "MsgId") = VPID
         End If

         bret = o.Execute("ImportTransaction", p, 0)

         ' After the host import, the batch header is deleted by its ID. This happens whether or
         ' not ImportTransaction succeeded.
         mSAFConnect.ExecuteSQL("delete from vptelebank where id=" & VPID, SQLExecuteEnum.seExecuteNoRecords)
         o = Nothing
      Else
         ' Marks the file as not to be moved. In single-file mode the function returns False at
         ' once.
         bFileImportError = True

         If OneFile Then
            GoTo label_exit
         End If
      End If

      ImportOneFile = True

      ' A single file is never moved.
      If OneFile Then GoTo label_exit

      If Not bFileImportError Then
         ' An existing file of the same name in OutPath is deleted first so that File.Move does
         ' not fail on it.
         If File.Exists(MoveFileName) Then File.Delete(MoveFileName)
         File.Move(FileName, MoveFileName)
      End If
label_exit:
   End Function

   ''' <summary>
   ''' Looks up a bank by code and creates one with that code as its name if it is missing. It then
   ''' adds a bank account using the number as code, name and account number for the given company.
   ''' The new account's ID is returned, or 0 if any step fails.
   ''' </summary>
   Private Function AddBankAccount(ByVal BankAccNo As String, ByVal IDGRCompany As Integer,
                                   ByVal BankCode As String) As Integer

      On Error GoTo label_exit

      Dim rs As ISAFObject = mSAFConnect.Parent.InitObject("GRBank", "", "Code='" & SQLReplace(BankCode) & "'", "", SAFRecordSetType.ADODB)

      If rs.EOF Then
         ' The where clause 0=1 opens an empty recordset that serves only for AddNew.
         rs = mSAFConnect.Parent.InitObject("GRBank", "", "0=1", "", SAFRecordSetType.ADODB)
         With rs
            .AddNew()
            .Field("Code") = BankCode
            .Field("Name") = BankCode
            .Update()
            ' If saving the bank fails, no account is added and the result stays 0.
            If Not .IsValid Then GoTo label_exit
         End With
      End If

      Dim SetupRS As ISAFObject = mSAFConnect.Parent.InitObject("GRBankAccount", "", "", "", SAFRecordSetType.ADODB)
      With SetupRS
         .AddNew()
         .Field("Code") = BankAccNo
         .Field("Name") = BankAccNo
         .Field("BankAccNo") = BankAccNo
         .Field("IDGRCompany") = IDGRCompany
         .Update()
         If Not .IsValid Then GoTo label_exit
         ' The ID is read after Update, once the database has assigned it.
         AddBankAccount = .Field("ID")
      End With
label_exit:
      rs = Nothing
      SetupRS = Nothing
   End Function

   ''' <summary>
   ''' Joins a fixed two-line header of #7 and 13 with the thirteen values, one per line, in
   ''' parameter order. For example, OpID A and DocDate B start the text with lines #7, 13, A and B.
   ''' The ByRef parameters are only read.
   ''' </summary>
   Public Function GenerateFileString(ByRef OpID As String, ByRef DocDate As String, ByRef DocNo As String, ByRef RefNo As String, ByRef Amount As Integer, ByRef Partner As String, ByRef PartnerAccount As String, ByRef Description As String, ByRef OpCode As String, ByRef mCurrency As String, ByRef PartnerBank As String, ByRef PartnerID As String, ByRef PayDate As String) As String

      On Error Resume Next

      GenerateFileString = "#7" & vbNewLine & _
          "13" & vbNewLine & _
          OpID & vbNewLine & _
          DocDate & vbNewLine & _
          DocNo & vbNewLine & _
          RefNo & vbNewLine & _
          Amount & vbNewLine & _
          Partner & vbNewLine & _
          PartnerAccount & vbNewLine & _
          Description & vbNewLine & _
          OpCode & vbNewLine & _
          mCurrency & vbNewLine & _
          PartnerBank & vbNewLine & _
          PartnerID & vbNewLine & _
          PayDate

   End Function

   ''' <summary>
   ''' Creates or reuses one VPTelebank batch per file and inserts one row per TxDtls element found
   ''' under each entry's NtryDtls. An entry with no transaction details produces no row. Returns
   ''' True with the batch ID only after every insert succeeds. On failure a message is shown, False
   ''' is returned, and rows inserted so far, as well as a newly created batch, stay in the
   ''' database.
   ''' </summary>
   Private Function ImportSEPAPayments(ByRef FileName As String, ByRef VPID_out As String) As Boolean

      Dim xOwnerAccount As String
      Dim xDocument As XmlNode
      Dim Entries As XmlNodeList
      Dim xAmount As Decimal
      Dim xBookingDate As Date
      Dim xCD As String
      Dim xReversal As Boolean
      Dim xOwnerCurrency As String
      Dim xml As XmlDocument
      Dim xRoot As XmlElement
      Dim xEntryReference As String
      Dim xDomainFamilyCode As String
      Dim xDomainSubFamilyCode As String
      Dim xAccServicerReference As String
      Dim xIssuer As String
      Dim xInstructionId As String
      Dim xProprietaryReference As String
      Dim xProprietaryRefType As String
      Dim xInstructedAcy As String
      Dim xInstructedAmount As Decimal
      Dim xTransactionCurrency As String
      Dim xPartnerName As String
      Dim xPartnerAccount As String
      Dim xPartnerAddress As String
      Dim xAdrLines As XmlNodeList
      Dim xAdrLine As XmlElement
      Dim xPartnerBIC As String
      Dim xEntry As XmlElement
      Dim xTxDtls As XmlNodeList
      Dim xDetail As XmlElement
      Dim xTxDetails As XmlNodeList
      Dim xTxDetail As XmlElement
      Dim xStatus As String
      Dim xMsgID As String = ""
      Dim xExplanation As String
      Dim xReference As String
      Dim xAmt As Decimal
      Dim xAcy As String
      Dim xValueDate As DateTime
      Dim VPTelebankID As Integer
      Dim Entity As String
      Dim DomainCode As String
      Dim DomainFamilyCode As String
      Dim DomainSubFamilyCode As String
      Dim PropCode As String
      Dim CurrencyNode As XmlNode
      Dim xStmtEntry As XmlNode
      Dim xStmtId As String = ""

      On Error GoTo label_exit

      xml = New XmlDocument
      xml.PreserveWhitespace = False
      xml.Load(FileName)

      ' A VPTelebankID parameter from the host means the rows join that existing batch; otherwise
      ' a new header row is created for the current user.
      If mProperties.Exists("VPTelebankID") Then
         VPTelebankID = ParamsValue(mProperties, "VPTelebankID")
      Else
         ' The where clause 1=0 opens an empty recordset, so the only row saved is the new one;
         ' its ID is read after Update.
         Dim rsSetup As ISAFObject = mSAFConnect.Parent.InitObject("VPTelebank", "", "1=0", "", SAFRecordSetType.ADODB)
         With rsSetup
            .AddNew()
            .Field("IDSAFUser") = mSAFConnect.UserID
            .Update()
            VPTelebankID = .Field("ID")
         End With
         rsSetup = Nothing
      End If

      xRoot = xml.DocumentElement

      Dim xNSMan As New XmlNamespaceManager(xml.NameTable)

      ' camt elements sit in the document's default namespace, and XPath matches them only
      ' through a bound prefix, hence x: in every path. A file that declares no namespace is
      ' read again with its type's namespace as the default.
      If xRoot.NamespaceURI <> "" Then
         xNSMan.AddNamespace("x", xml.DocumentElement.NamespaceURI)
      Else
         If xRoot.FirstChild.Name = "BkToCstmrAcctRpt" Then
            xNSMan.AddNamespace("x", "urn:iso:std:iso:20022:tech:xsd:camt.052.001.02")
         ElseIf xRoot.FirstChild.Name = "BkToCstmrStmt" Then
            xNSMan.AddNamespace("x", "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")
         ElseIf xRoot.FirstChild.Name = "BkToCstmrDbtCdtNtfctn" Then
            xNSMan.AddNamespace("x", "urn:iso:std:iso:20022:tech:xsd:camt.054.001.02")
         End If
         ' Only the first <Document is rewritten, and the reload replaces the document, so xRoot
         ' must be fetched again. ImportOneFile has already limited the first child to the three
         ' known kinds, so a namespace is always bound before this point.
         xml.LoadXml(Replace(xml.OuterXml, "<Document", "<Document xmlns=""" & xNSMan.LookupNamespace("x") & """", 1, 1))
         xRoot = xml.DocumentElement
      End If


      ' The children of the message element are handled in document order. In camt the GrpHdr
      ' comes first, so its MsgId is known before any statement is read, and every row carries the
      ' last group header's ID.
      For Each xDocument In xRoot.FirstChild.ChildNodes
         Select Case xDocument.Name
            Case "GrpHdr"
               xMsgID = GetNodeValue(xDocument, "x:MsgId", xNSMan).InnerText
            Case "Stmt", "Ntfctn", "Rpt"
               ' From here until the function ends, a statement that raises an error is skipped
               ' and execution moves on. That is how a missing value leaves a variable at the
               ' reset value set for each entry and detail.
               On Error Resume Next
               xOwnerAccount = ""
               xOwnerCurrency = ""

               xStmtEntry = xDocument
               ' Missing elements come back from GetNodeValue as empty nodes, so each InnerText
               ' reads as an empty string instead of failing.
               xStmtId = GetNodeValue(xStmtEntry, "x:Id", xNSMan).InnerText
               ' The owner account is the IBAN, or the Othr/Id when there is no IBAN.
               xOwnerAccount = GetNodeValue(xStmtEntry, "x:Acct/x:Id/x:IBAN", xNSMan).InnerText
               If xOwnerAccount = "" Then
                  xOwnerAccount = GetNodeValue(xStmtEntry, "x:Acct/x:Id/x:Othr/x:Id", xNSMan).InnerText
               End If
               xOwnerCurrency = GetNodeValue(xStmtEntry, "x:Acct/x:Ccy", xNSMan).InnerText
               ' CDbl parses with the current culture, so the XML dot is first replaced with
               ' Vb6Format(0, "."). xAmount is the statement's total of credit entries.
               xAmount = Vb6Format(CDbl(Replace(Trim(GetNodeValue(xStmtEntry, "x:TxsSummry/x:TtlCdtNtries/x:Sum", xNSMan).InnerText), ".", Vb6Format(0, "."))), "0.00")
               xTransactionCurrency = xOwnerCurrency

               Entries = xStmtEntry.SelectNodes("x:Ntry", xNSMan)
               If Not Entries Is Nothing Then
                  ' Every per-entry variable is reset first, so a value that fails to parse keeps
                  ' its reset value and nothing carries over from the previous entry.
                  For Each xEntry In Entries
                     xEntryReference = ""
                     xAcy = ""
                     xAmt = 0
                     xCD = ""
                     xStatus = ""
                     xBookingDate = Date.FromOADate(0)
                     xValueDate = Date.FromOADate(0)
                     DomainCode = ""
                     DomainFamilyCode = ""
                     DomainSubFamilyCode = ""
                     PropCode = ""
                     Entity = "mTasku"
                     CurrencyNode = Nothing
                     xTxDtls = Nothing
                     xEntryReference = GetNodeValue(xEntry, "x:NtryRef", xNSMan).InnerText
                     CurrencyNode = GetNodeValue(xEntry, "x:Amt", xNSMan)
                     ' When the Amt element is missing, GetNamedItem returns Nothing and reading
                     ' it raises an error; the error is skipped and the currency stays empty.
                     xAcy = CurrencyNode.Attributes.GetNamedItem("Ccy").InnerText

                     ' camt amounts are unsigned; direction comes from CdtDbtInd, which is stored
                     ' beside the amount. For example, 1234.5 in a comma-decimal culture becomes
                     ' 1234,5, parses as 1234.5, and is stored as 1234.50. An empty amount fails
                     ' to parse and stays 0.
                     xAmt = Vb6Format(CDbl(Replace(Trim(CurrencyNode.InnerText), ".", Vb6Format(0, "."))), "0.00")
                     xCD = GetNodeValue(xEntry, "x:CdtDbtInd", xNSMan).InnerText
                     ' TryParse accepts true or false in any case; a missing or other value leaves
                     ' the reversal flag False.
                     Boolean.TryParse(GetNodeValue(xEntry, "x:RvslInd", xNSMan).InnerText, xReversal)
                     xStatus = GetNodeValue(xEntry, "x:Sts", xNSMan).InnerText

                     ' An empty Dt fails to convert and is skipped, so the date stays at the
                     ' FromOADate(0) reset value. That is the signal to fall back to the first ten
                     ' characters of DtTm, the yyyy-mm-dd part of an ISO date-time.
                     xBookingDate = GetNodeValue(xEntry, "x:BookgDt/x:Dt", xNSMan).InnerText
                     If xBookingDate = Date.FromOADate(0) Then
                        xBookingDate = Left(GetNodeValue(xEntry, "x:BookgDt/x:DtTm", xNSMan).InnerText, 10)
                     End If
                     xValueDate = GetNodeValue(xEntry, "x:ValDt/x:Dt", xNSMan).InnerText
                     ' When there is no value date, the booking date is used.
                     If xValueDate = Date.FromOADate(0) Then
                        xValueDate = xBookingDate
                     End If
                     DomainCode = GetNodeValue(xEntry, "x:BkTxCd/x:Domn/x:Cd", xNSMan).InnerText
                     DomainFamilyCode = GetNodeValue(xEntry, "x:BkTxCd/x:Domn/x:Fmly/x:Cd", xNSMan).InnerText
                     DomainSubFamilyCode = GetNodeValue(xEntry, "x:BkTxCd/x:Domn/x:Fmly/x:SubFmlyCd", xNSMan).InnerText
                     PropCode = GetNodeValue(xEntry, "x:BkTxCd/x:Prtry/x:Cd", xNSMan).InnerText

                     ' An entry can hold several NtryDtls blocks and each block several TxDtls, so
                     ' one camt entry may give several rows that share its entry-level fields.
                     xTxDtls = xEntry.SelectNodes("x:NtryDtls", xNSMan)
                     If Not xTxDtls Is Nothing Then
                        For Each xDetail In xTxDtls
                           xTxDetails = Nothing
                           xTxDetails = xDetail.SelectNodes("x:TxDtls", xNSMan)
                           If Not xTxDetails Is Nothing Then
                              For Each xTxDetail In xTxDetails
                                 xAccServicerReference = ""
                                 xInstructionId = ""
                                 xProprietaryReference = ""
                                 xProprietaryRefType = ""
                                 xInstructedAmount = 0
                                 xInstructedAcy = ""
                                 xPartnerAccount = ""
                                 xPartnerName = ""
                                 xPartnerAddress = ""
                                 xPartnerBIC = ""
                                 xIssuer = ""
                                 xExplanation = ""
                                 xReference = ""
                                 xAdrLines = Nothing

                                 xInstructionId = GetNodeValue(xTxDetail, "x:Refs/x:EndToEndId", xNSMan).InnerText
                                 ' The end-to-end ID is used unless it is empty or NOTPROVIDED; in
                                 ' those cases the instruction ID is taken instead.
                                 If xInstructionId = "" OrElse xInstructionId = "NOTPROVIDED" Then
                                    xInstructionId = GetNodeValue(xTxDetail, "x:Refs/x:InstrId", xNSMan).InnerText
                                 End If
                                 xAccServicerReference = GetNodeValue(xTxDetail, "x:Refs/x:AcctSvcrRef", xNSMan).InnerText
                                 xProprietaryRefType = GetNodeValue(xTxDetail, "x:Refs/x:Prtry/x:Tp", xNSMan).InnerText
                                 xProprietaryReference = GetNodeValue(xTxDetail, "x:Refs/x:Prtry/x:Ref", xNSMan).InnerText
                                 ' Amount and currency of this detail are parsed the same way as
                                 ' the entry amount, falling back to 0 and an empty currency.
                                 xInstructedAmount = Vb6Format(CDbl(Replace(Trim(GetNodeValue(xTxDetail, "x:AmtDtls/x:TxAmt/x:Amt", xNSMan).InnerText), ".", Vb6Format(0, "."))), "0.00")
                                 xInstructedAcy = GetNodeValue(xTxDetail, "x:AmtDtls/x:TxAmt/x:Amt", xNSMan).Attributes.GetNamedItem("Ccy").InnerText
                                 ' For a credit the counterparty is the debtor. For DBIT, or any
                                 ' other indicator, it is the creditor and the creditor's agent.
                                 If xCD = "CRDT" Then
                                    xPartnerName = GetNodeValue(xTxDetail, "x:RltdPties/x:Dbtr/x:Nm", xNSMan).InnerText
                                    xAdrLines = xTxDetail.SelectNodes("x:RltdPties/x:Dbtr/x:PstlAdr/x:AdrLine", xNSMan)
                                    If Not xAdrLines Is Nothing Then
                                       ' Each address line is added with a leading space, so lines
                                       ' A and B give " A B". InsertTransaction later keeps at
                                       ' most 127 characters.
                                       For Each xAdrLine In xAdrLines
                                          xPartnerAddress = xPartnerAddress & " " & xAdrLine.InnerText
                                       Next
                                    End If
                                    ' The counterparty identity is the organisation ID, or the
                                    ' private-person ID when there is no organisation ID.
                                    xIssuer = GetNodeValue(xTxDetail, "x:RltdPties/x:Dbtr/x:Id/x:OrgId/x:Othr/x:Id", xNSMan).InnerText
                                    If xIssuer = "" Then
                                       xIssuer = GetNodeValue(xTxDetail, "x:RltdPties/x:Dbtr/x:Id/x:PrvtId/x:Othr/x:Id", xNSMan).InnerText
                                    End If
                                    xPartnerAccount = GetNodeValue(xTxDetail, "x:RltdPties/x:DbtrAcct/x:Id/x:IBAN", xNSMan).InnerText
                                    If xPartnerAccount = "" Then
                                       xPartnerAccount = GetNodeValue(xTxDetail, "x:RltdPties/x:DbtrAcct/x:Id/x:Othr/x:Id", xNSMan).InnerText
                                    End If
                                    xPartnerBIC = GetNodeValue(xTxDetail, "x:RltdAgts/x:DbtrAgt/x:FinInstnId/x:BIC", xNSMan).InnerText
                                 Else
                                    xPartnerName = GetNodeValue(xTxDetail, "x:RltdPties/x:Cdtr/x:Nm", xNSMan).InnerText
                                    xAdrLines = xTxDetail.SelectNodes("x:RltdPties/x:Cdtr/x:PstlAdr/x:AdrLine", xNSMan)
                                    If Not xAdrLines Is Nothing Then
                                       For Each xAdrLine In xAdrLines
                                          xPartnerAddress = xPartnerAddress & " " & xAdrLine.InnerText
                                       Next
                                    End If
                                    xIssuer = GetNodeValue(xTxDetail, "x:RltdPties/x:Cdtr/x:Id/x:OrgId/x:Othr/x:Id", xNSMan).InnerText
                                    If xIssuer = "" Then
                                       xIssuer = GetNodeValue(xTxDetail, "x:RltdPties/x:Cdtr/x:Id/x:PrvtId/x:Othr/x:Id", xNSMan).InnerText
                                    End If
                                    xPartnerAccount = GetNodeValue(xTxDetail, "x:RltdPties/x:CdtrAcct/x:Id/x:IBAN", xNSMan).InnerText
                                    If xPartnerAccount = "" Then
                                       xPartnerAccount = GetNodeValue(xTxDetail, "x:RltdPties/x:CdtrAcct/x:Id/x:Othr/x:Id", xNSMan).InnerText
                                    End If
                                    xPartnerBIC = GetNodeValue(xTxDetail, "x:RltdAgts/x:CdtrAgt/x:FinInstnId/x:BIC", xNSMan).InnerText
                                 End If
                                 ' Only the first unstructured remittance line is read, because
                                 ' GetNodeValue returns a single node.
                                 xExplanation = GetNodeValue(xTxDetail, "x:RmtInf/x:Ustrd", xNSMan).InnerText
                                 ' Reference repeats the proprietary reference, so that value
                                 ' fills both PropReference and Reference.
                                 xReference = xProprietaryReference

                                 ' Arguments bind by position, and several land in differently
                                 ' named parameters. Entity goes to Issuer, xAmt (the entry's
                                 ' amount) to Amount and TransactionAmount, xInstructedAmount
                                 ' and xInstructedAcy (the detail's TxAmt) to InstructedAmount
                                 ' and its currency and to TransactionCurrency, xIssuer to
                                 ' PartnerIdentity and xValueDate to InvoiceDate. A
                                 ' False result abandons the rest of the file, and rows already
                                 ' inserted stay.
                                 If Not InsertTransaction(xMsgID, xStmtId, FileName, xOwnerAccount, xOwnerCurrency, xEntryReference, xAcy, xAmt, xCD, xReversal, xStatus, xBookingDate, xAccServicerReference, DomainCode, DomainFamilyCode, DomainSubFamilyCode, PropCode, Entity, xInstructionId, xProprietaryReference, xProprietaryRefType _
                                     , xInstructedAmount, xInstructedAcy, xAmt, xInstructedAcy, xPartnerAccount, xPartnerName, xPartnerAddress, xPartnerBIC, xIssuer _
                                     , xExplanation, xReference, VPTelebankID, xValueDate) Then GoTo label_exit
                              Next
                           End If
                        Next
                     End If
                  Next
               End If
         End Select
      Next

      ' Only the default table is linked through vptelebankrow. This update copies currency and
      ' bank account IDs from Q_SAFBTransaction into the batch's link rows, and the left join sets
      ' them to null where no match exists.
      If mTableName = "SAFBTransaction" Then

         Dim sSql As String
         sSql = "update v" & vbNewLine & _
                " set idgrcurrency=q.idgrcurrency, idgrbankaccount=q.idgrbankaccount" & vbNewLine & _
                " from vptelebankrow v" & vbNewLine & _
                " left join Q_SAFBTransaction q on q.id=v.idsafbtransaction" & vbNewLine & _
                " where v.idvptelebank=" & VPTelebankID
         mSAFConnect.ExecuteSQL(sSql, SQLExecuteEnum.seExecuteNoRecords)
      End If

      ' Clears any error skipped under Resume Next, so reaching label_exit on success shows no
      ' message.
      Err.Clear()
      ImportSEPAPayments = True
      ' The Integer batch ID is passed back as text.
      VPID_out = VPTelebankID

label_exit:
      ' This message is shown only when an error is still set. A False result from
      ' InsertTransaction has already shown its own message there.
      If Err.Number <> 0 Then
         mCallback.MsgBox(1, Err.Description, SAFMsgBoxStyle.mbOKOnly Or SAFMsgBoxStyle.mbExclamation, "", "", 0)
      End If
   End Function

   ''' <summary>
   ''' Builds one insert...select statement whose where clause can skip the row as a duplicate, then
   ''' links the batch for the default table. Returns True when both statements run without error.
   ''' On error it shows the message and returns False, which makes ImportSEPAPayments abandon the
   ''' file. All parameters are ByRef but only read.
   ''' </summary>
   Private Function InsertTransaction(ByRef MsgID As String _
                                      , ByRef StmtId As String _
                                      , ByRef FileName As String _
                                      , ByRef OwnerAccount As String _
                                      , ByRef OwnerCurrency As String _
                                      , ByRef EntryReference As String _
                                      , ByRef tCurrency As String _
                                      , ByRef Amount As Decimal _
                                      , ByRef CD As String _
                                      , ByRef ReversalIndicator As Boolean _
                                      , ByRef Status As String _
                                      , ByRef BookingDate As Date _
                                      , ByRef AccountServicerReference As String _
                                      , ByRef DomainCode As String _
                                      , ByRef DomainFamilyCode As String _
                                      , ByRef DomainSubFamilyCode As String _
                                      , ByRef ProprietaryCode As String _
                                      , ByRef Issuer As String _
                                      , ByRef InstructionIdentification As String _
                                      , ByRef ProprietaryReference As String _
                                      , ByRef ProprietaryRefType As String _
                                      , ByRef InstructedAmount As Decimal _
                                      , ByRef InstructedCurrency As String _
                                      , ByRef TransactionAmount As Decimal _
                                      , ByRef TransactionCurrency As String _
                                      , ByRef PartnerAccount As String _
                                      , ByRef PartnerName As String _
                                      , ByRef PartnerAddress As String _
                                      , ByRef PartnerBIC As String _
                                      , ByRef PartnerIdentity As String _
                                      , ByRef Explanation As String _
                                      , ByRef Reference As String _
                                      , ByRef VPId As Integer _
                                      , ByRef InvoiceDate As Date) As Boolean

      Dim sSql As String
      Dim fields As String
      Dim values As String

      On Error GoTo label_exit

      ' The custom-table form stores the batch ID in the row itself; the default table gets it
      ' through vptelebankrow below.
      If mTableName = "SAFBTransaction" Then
         fields = ""
         values = ""
      Else
         fields = ", idvptelebank"
         values = ", " & VPId
      End If
      ' The BookingDate column is filled from InvoiceDate and DocDate from BookingDate. TS gets
      ' the server time from getdate(), not the batch ID. The where clause skips the insert
      ' when a row with the same entry reference and account servicer reference already exists
      ' with IDGDocument still null. Because of isnull, a stored null matches an empty value. A
      ' matching row that already has IDGDocument set does not block a new insert, and an entry
      ' without either reference is always inserted.
      sSql = "insert into " & mTableName & " (MsgId, StmtId, OwnerAcc, OwnerAccCurrency, EntryReference" & vbNewLine & _
      "   , Amount, Currency, CD, Reversal, BookingDate" & vbNewLine & _
      vbTab & ", AccServicerReference, DomainCode, DomainFamilyCode" & vbNewLine & _
      "   , DomainSubFamilyCode, PropCode, Issuer, InstructionId" & vbNewLine & _
      "   , PropRefType, PropReference" & vbNewLine & _
      "   , InstructedAmount, InstructedCurrency, TranAmount" & vbNewLine & _
      vbTab & ", TranCurrency, PartnerName, PartnerIdentity, PartnerAcc" & vbNewLine & _
      "   , PartnerBIC, Explanation, PartnerAddress, Reference" & vbNewLine & _
      vbTab & ", Filename, TS" & fields & ", DocDate) " & vbNewLine & _
      "select N'" & SQLReplace(MsgID) & "', N'" & SQLReplace(StmtId) & "', N'" & SQLReplace(OwnerAccount) & "', N'" & SQLReplace(OwnerCurrency) & "', N'" & SQLReplace(EntryReference) & "'" & vbNewLine & _
      "   , " & SQLDouble(Amount) & ", N'" & SQLReplace(tCurrency) & "', N'" & SQLReplace(CD) & "', " & If(ReversalIndicator, "1", "0") & ", " & SQLDate(InvoiceDate, False, False) & vbNewLine & _
      "   , N'" & SQLReplace(AccountServicerReference) & "', N'" & SQLReplace(DomainCode) & "', N'" & SQLReplace(DomainFamilyCode) & "'" & vbNewLine & _
      "   , N'" & SQLReplace(DomainSubFamilyCode) & "', N'" & SQLReplace(ProprietaryCode) & "', N'" & SQLReplace(Issuer) & "', N'" & SQLReplace(InstructionIdentification) & "'" & vbNewLine & _
      "   , N'" & SQLReplace(ProprietaryRefType) & "', N'" & SQLReplace(ProprietaryReference) & "'" & vbNewLine & _
      "   , " & SQLDouble(InstructedAmount) & ", N'" & SQLReplace(InstructedCurrency) & "', " & SQLDouble(TransactionAmount) & vbNewLine & _
      "   , N'" & SQLReplace(TransactionCurrency) & "', N'" & SQLReplace(PartnerName) & "', N'" & SQLReplace(PartnerIdentity) & "', N'" & SQLReplace(PartnerAccount) & "'" & vbNewLine & _
      "   , N'" & SQLReplace(PartnerBIC) & "', N'" & SQLReplace(Explanation) & "', left(N'" & SQLReplace(PartnerAddress) & "',127), N'" & SQLReplace(Reference) & "'" & vbNewLine & _
      "   , N'" & SQLReplace(FileName) & "', getdate() " & values & ", " & SQLDate(BookingDate, False, False) & vbNewLine & _
      "where not exists (select *" & vbNewLine & _
      "       from " & mTableName & vbNewLine & _
      "       where isnull(entryreference,'')=N'" & SQLReplace(EntryReference) & "' and isnull(accservicerreference,'')=N'" & SQLReplace(AccountServicerReference) & "' and IDGDocument is null and N'" & SQLReplace(EntryReference & AccountServicerReference) & "'<>'')"

      mSAFConnect.ExecuteSQL(sSql, SQLExecuteEnum.seExecuteNoRecords)

      ' A batch ID of 0 means there is no batch to link.
      If Not VPId = 0 Then

         If mTableName = "SAFBTransaction" Then
            ' Links the batch to the newest unprocessed row with these references, which may be
            ' a row left by an earlier import when the insert above was skipped. The not exists
            ' check stops a second link when the same entry occurs twice in one batch.
            sSql = "insert into vptelebankrow (idvptelebank, idsafbtransaction)" & vbNewLine & _
            "select " & VPId & ", b.id" & vbNewLine & _
             "from safbtransaction b" & vbNewLine & _
             "where b.id=(select max(id)" & vbNewLine & _
             "       from safbtransaction" & vbNewLine & _
             "       where isnull(entryreference,'')='" & SQLReplace(EntryReference) & "' and isnull(accservicerreference,'')='" & SQLReplace(AccountServicerReference) & "' and IDGDocument is null)" & vbNewLine & _
             "   and not exists (select * from vptelebankrow where idvptelebank=" & VPId & " and idsafbtransaction=b.id)"
            ' Runs even when the insert was skipped as a duplicate, so the batch still gets the
            ' existing row.
            mSAFConnect.ExecuteSQL(sSql, SQLExecuteEnum.seExecuteNoRecords)
         End If

      End If

      ' True is reached only when both statements ran; any error jumps past it.
      InsertTransaction = True

      Err.Clear()

label_exit:

      ' On error, control jumps over the Resume to the message, and the function returns False.
      If Err.Number <> 0 Then
         GoTo read_next
         Resume
read_next:
         mCallback.MsgBox(1, Err.Description, SAFMsgBoxStyle.mbOKOnly Or SAFMsgBoxStyle.mbExclamation, "", "", 0)
      End If

   End Function

   ''' <summary>
   ''' Doubles every single quote so the value can sit inside a quoted SQL literal; for example,
   ''' O'Neil becomes O''Neil.
   ''' </summary>
   Private Function SQLReplace(ByRef Value As String) As String

      On Error Resume Next

      SQLReplace = Replace(Value, "'", "''")

   End Function

   ''' <summary>
   ''' Resets the log state and derives the log file name, which is kept in m_LogName and also
   ''' returned. On error the name becomes empty, so AddLogEntry only collects text in memory.
   ''' </summary>
   Private Function CreateLogFile(ByRef SourceName As String, Optional ByVal Extension As String = ".errors.txt", Optional ByRef ReCreate As Boolean = True) As String

      ' If cLogFile specified in SourceName is ON, then create log file
      '
      ' Lisab failinimesse laiendi ja täisnime vajadusel
      ' Failinime ilma kataloogita ja laiendita kasutab logifailina (töökataloogis)
      ' Failinime ilma kataloogita ja laiendita kasutab logifailina (töökataloogis)
      ' Sisend out: logfaili täisnimi
      ' Sisend  in:
      '          SourceName  : entry source name and/or directory
      '          Extension   : full name of file extension (.extension)
      '          ReCreate    :  =true  recreate log file
      '                             =false append to existing file

      On Error GoTo label_exit

      Dim LogExtOffset As Short

      m_LogCount = 0
      m_LogText = ""
      m_LogName = ""

      ' The extension always starts with a dot; log becomes .log, and .log is left as it is.
      Extension = If(Left(Extension, 1) = ".", "", ".") & Extension

      ' Length of the part after the last dot, dot included. For .errors.txt that is 11 - 8 + 1 =
      ' 4, the .txt part.
      LogExtOffset = Len(Extension) - InStrRev(Extension, ".", , CompareMethod.Text) + 1

      If SourceName = "" Then
         ' Without a source, the log goes to the user's Personal folder under today's date in
         ' yyyymmdd form plus the extension.
         m_LogName = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\" & Vb6Format(Today(), "yyyymmdd") & Extension
      ElseIf Right(Extension, LogExtOffset) = Right(SourceName, LogExtOffset) Then
         m_LogName = Left(SourceName, Len(SourceName) - LogExtOffset) & Extension
         If m_LogName = SourceName Then m_LogName = SourceName & Extension
      Else
         m_LogName = SourceName & Extension
      End If

      If ReCreate Then
         ' ReCreate True starts a new, empty log by deleting the existing file; False keeps its
         ' contents for appending.
         If File.Exists(m_LogName) Then File.Delete(m_LogName)
      End If

      CreateLogFile = m_LogName
      Exit Function

label_exit:

      m_LogName = ""

   End Function

   ''' <summary>
   ''' Every entry is kept in m_LogText. When a log name is set, it is also appended to the file,
   ''' which is opened and closed for each entry, and m_LogCount counts the written entries. True
   ''' means the entry reached the file.
   ''' </summary>
   Private Function AddLogEntry(ByRef LogEntry As String) As Boolean

      Dim oLogFile As StreamWriter = Nothing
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

            oLogFile = New StreamWriter(m_LogName, True)
            ErrorLocation = 6
         Catch ex
            ErrorLocation = 7
            ' Only access-denied errors get a second try after 100 ms. If that try fails too, the
            ' function returns False without writing.
            If TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is UnauthorizedAccessException Then
               ErrorLocation = 8
               Thread.Sleep(100)
               ErrorLocation = 9
               Try
                  ErrorLocation = 10
                  oLogFile = New StreamWriter(m_LogName, True)
                  ErrorLocation = 11
               Catch
                  ErrorLocation = 12
                  GoTo label_exit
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
         m_LogCount += 1
         ErrorLocation = 19
         AddLogEntry = True

label_exit:
         ErrorLocation = 20
      End If
   End Function

   ''' <summary>
   ''' Export is not done by this plugin; the result is always Nothing.
   ''' </summary>
   Public Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData
      ExportData = Nothing
   End Function

   Public Property IsNETPlugin As Boolean Implements SAFPluginNET.ISAFPlugin.IsNETPlugin

   Public Property Mode As String Implements SAFPluginNET.ISAFPlugin.Mode

   ''' <summary>
   ''' Has no body, so it returns False.
   ''' </summary>
   Public Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean _
      Implements SAFPluginNET.ISAFImportExportNET.SetOptions
   End Function

   ''' <summary>
   ''' Returns the first node matching the path, or a new detached element named empty with no text.
   ''' Callers can therefore read InnerText as an empty string without checking for Nothing. This
   ''' overload serves arguments typed as XmlElement, such as entries and transaction details.
   ''' </summary>
   Private Function GetNodeValue(ByVal elem As XmlElement, ByVal NodePath As String, ByVal ns As XmlNamespaceManager) As XmlNode

      GetNodeValue = elem.SelectSingleNode(NodePath, ns)
      If Not GetNodeValue Is Nothing Then Exit Function

      GetNodeValue = elem.OwnerDocument.CreateNode(XmlNodeType.Element, "empty", "")
      Dim x As XmlNode = GetNodeValue
      x.InnerText = Nothing

   End Function

   ''' <summary>
   ''' Same lookup for arguments typed as XmlNode, such as statement nodes. The empty element it
   ''' creates also reads as an empty string, and its attribute collection is empty, so GetNamedItem
   ''' returns Nothing.
   ''' </summary>
   Private Function GetNodeValue(ByVal elem As XmlNode, ByVal NodePath As String, ByVal ns As XmlNamespaceManager) As XmlNode

      GetNodeValue = elem.SelectSingleNode(NodePath, ns)
      If Not GetNodeValue Is Nothing Then Exit Function

      GetNodeValue = elem.OwnerDocument.CreateNode(XmlNodeType.Element, "empty", "")

   End Function

End Class
