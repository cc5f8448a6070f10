' Exports documents that carry owner and partner bank accounts into a fixed-width text file, one
' line per outgoing document, as an import/export plugin whose import side returns nothing.
' ExportData turns the caller's selection into a filter, opens a snapshot, checks each record's
' bank accounts and explanation, builds the line, may reset the document's state and bookings in
' the database, and writes it. Problems found on records are gathered and shown through the
' callback at the end, while runtime errors jump to a Finish block that closes the file and
' appends to an .err log. CreateLogFile and AddLogEntry share the m_Log fields: the first must run
' to pick a log name before the second can write to it.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Public Class TelehansaExport
	Implements ISAFImportExportNET
	
	
	'local variable(s) to hold property value(s)
	Private mCallback As ISAFCallback
	''' <summary>
	''' Created with a FileMask entry by Class_Initialize; ExportData later writes a Refresh entry
	''' into the same set.
	''' </summary>
	Private mProperties As ISAFParams
	Private mSAFConnect As ISAFConnect
	
	
	'Globals
	Private m_LogName As String
	''' <summary>
	''' Counts entries actually written to the log file; CreateLogFile resets it, AddLogEntry
	''' increments it only after a successful write.
	''' </summary>
	Private m_LogCount As Integer
	''' <summary>
	''' Collects every entry passed to AddLogEntry, even when no log name is set or the file cannot
	''' be opened.
	''' </summary>
	Private m_LogText As String
	
	Private mMode As String
	
	''' <summary>
	''' Until this is set, mCallback stays Nothing and ExportData skips the progress notifications
	''' that check for it.
	''' </summary>
	Private WriteOnly Property ISAFImportExportNET_Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
		Set(ByVal value As ISAFCallback)
			mCallback = value
		End Set
	End Property
	
	Private Property ISAFImportExportNET_Properties() As ISAFParams Implements ISAFImportExportNET.Properties
		Get
			ISAFImportExportNET_Properties = mProperties
		End Get
		Set(ByVal value As ISAFParams)
			mProperties = value
		End Set
	End Property
	
	Private Sub Class_Initialize()
		mProperties = VB6Helper.VB6Helper.CreateParams
		With mProperties
			SAFServFunctions.ParamsValue(mProperties, New String() {"FileMask"}) = SStr(safStrings.strFileMask, "", "")
		End With
	End Sub
	
	Public Sub New()
		MyBase.New()
		' Running the initializer here means Properties already holds FileMask before any caller
		' reads it.
		Class_Initialize()
	End Sub
	
	Private Sub Class_Terminate()
		
		mProperties = Nothing
	End Sub
	
	''' <summary>
	''' Returns Nothing on every path. Selection may be Nothing (export everything under the
	''' object's filter, but only state H), an array of IDs, a single numeric ID, or a ready filter
	''' string.
	''' </summary>
	Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
		
		Dim I As Integer
		Dim SelectionFilter As String
		Dim oRS As ISAFObject
		Dim ErrText As String
		Dim SelectionStr As String = ""
        Dim KeepSt As Boolean

		Dim ErrStr As String = ""
		Dim ErrDescr As String

		Dim NoOutGoing As Boolean
		Dim WriteOnlyOutGoing As Boolean

		Dim s1 As String
        Dim Filestream As System.IO.StreamWriter
        Dim aFileName() As String
        Dim aSel() As String
		
		Dim oRS1 As ISAFObject
		
		Dim BankCode As String
		Dim BAccNo As String
		Dim PBankCode As String
		Dim PBAccNo As String

		ISAFImportExportNET_ExportData = Nothing
		' Any runtime error jumps to Finish while ErrText still holds the insert-record message, so
		' the error branch there logs and reports it. ErrText is cleared only after the file is
		' closed.
		On Error GoTo Finish
		ErrText = SStr(safStrings.str_ErrInsertRecord)
		If SAFObject Is Nothing Then
			Exit Function
		End If
		mSAFConnect = SAFObject.SAFConnect
		' When this user option is true, exported documents keep their state and bookings; the
		' default is 0, which means they are reset.
		KeepSt = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDBankOut", "KeepState", 0, False)

        ' The ".mk" extension is added only to a path with a backslash whose last part has no dot,
        ' so "C:\out\pay" becomes "C:\out\pay.mk" while a bare "pay" stays as given.
        If Trim(FileName) <> "" And InStr(FileName, "\") > 0 Then
            aFileName = Split(FileName, "\")
            If InStr(1, aFileName(UBound(aFileName)), ".") = 0 Then
                FileName = FileName & ".mk"
            End If
        End If

		mProperties("Refresh") = "RefreshAll"
		If Not IsNothing(Selection) Then
            If IsArray(Selection) Then
                ' When every record of the object is selected, its own filter is reused instead of
                ' building a long ID list.
                If UBound(Selection) + 1 = SAFObject.Count Then
                    SelectionFilter = SAFObject.Filter
                Else
                    ReDim aSel(UBound(Selection))
                    For I = LBound(Selection) To UBound(Selection)
                        aSel(I) = Selection(I)
                    Next
                    SelectionStr = Join(aSel, ",")
                    If I = 1 Then
                        SAFServFunctions.ParamsValue(mProperties, New String() {"Refresh"}) = "RefreshCurrent"
                    End If
                    SelectionFilter = "ID IN (" & SelectionStr & ")"
                End If
            ElseIf IsNumeric(Selection) Then
                SelectionFilter = "ID=" & CStr(Selection)
                SAFServFunctions.ParamsValue(mProperties, New String() {"Refresh"}) = "RefreshCurrent"
            Else
                SelectionFilter = Selection
            End If

        Else
            ' A missing selection also turns on the rule that only documents in state H are
            ' written.
            WriteOnlyOutGoing = True
            SelectionFilter = SAFObject.Filter
        End If

        oRS = SAFObject.SAFConnect.Parent.InitObject(SAFObject.SAFType, "", SelectionFilter, "", SAFRecordSetType.soShapshot)

        If Not mCallback Is Nothing Then
            mCallback.Notify(123, enuSAFNotifies.nfProgress, "", 1)
            ' The maximum is the record count plus one, matching the initial progress value of 1.
            mCallback.Notify(123, enuSAFNotifies.nfProgressMax, "", oRS.Count + 1)
        End If

        If System.IO.File.Exists(FileName) Then
            System.IO.File.Delete(FileName)
        End If
        Filestream = New System.IO.StreamWriter(FileName, False, System.Text.Encoding.Default)

        With oRS
            I = 0
            ' Becomes False as soon as any record has IsOutGo set, even if it is then skipped for
            ' its state, so the "outgoing only" message appears only when no record, or no
            ' outgoing one, was found.
            NoOutGoing = True
            While Not .EOF
                If Not CBool(.Field("IsOutGo")) Then
                    GoTo NextRecord
                ElseIf CStr(.Field("DocState")) <> "H" AndAlso WriteOnlyOutGoing Then
                    NoOutGoing = False
                    GoTo NextRecord
                Else
                    NoOutGoing = False
                End If

                ' Each bank value goes through FieldToFile with its column width, 3 for codes and
                ' 20 for account numbers, and a space.
                BankCode = FieldToFile(.Field("OwnerBAcc.GRBank.Code"), 3, " ")
                BAccNo = FieldToFile(.Field("OwnerBAcc.BankAccNo"), 20, " ")
                PBankCode = FieldToFile(.Field("PartnerBAcc.GRBank.Code"), 3, " ")
                PBAccNo = FieldToFile(.Field("PartnerBAcc.BankAccNo"), 20, " ")

                If Trim(PBankCode) = "" Or Trim(PBAccNo) = "" Then
                    ' When the partner account is incomplete on the document, the partner
                    ' company's first bank account is used, ordered by IsDefault, then
                    ' ShowInReport, then ID; ABS lets a nonzero flag of either sign sort above
                    ' zero, and a non-numeric IDPartner becomes 0.
                    oRS1 = mSAFConnect.Parent.InitObject("SELECT TOP 1 B.Code AS BankCode, A.BankAccNo AS BAccNo" & vbCrLf & "FROM GRBank B with (nolock) inner join GRBankAccount A with (nolock) on B.ID=A.IDGRBank" & vbCrLf & "WHERE A.IDGRCompany=" & CLng(Val(CStr(.Field("IDPartner")))) & vbCrLf & "ORDER BY ABS(A.IsDefault) DESC, ABS(A.ShowInReport) DESC, A.ID", "", "", "", SAFRecordSetType.soForwardOnly)
                    If Not oRS1.EOF Then
                        PBankCode = FieldToFile(oRS1.Field("BankCode"), 3, " ")
                        PBAccNo = FieldToFile(oRS1.Field("BAccNo"), 20, " ")
                    End If
                    oRS1 = Nothing
                End If

                ' Only the first failing check is reported for a record, in the order owner
                ' account, partner account, explanation, and that record is left out of the file.
                If Trim(BankCode) = "" Or Trim(BAccNo) = "" Then
                    ErrStr = ErrStr & vbCrLf & CStr(.Field("SourceDocNo")) & " " & CStr(.Field("DocDate")) & " - " & SStr(safStrings.str_ErrOwnerBAccMissing)
                    GoTo NextRecord

                ElseIf Trim(PBankCode) = "" Or Trim(PBAccNo) = "" Then
                    ErrStr = ErrStr & vbCrLf & CStr(.Field("SourceDocNo")) & " " & CStr(.Field("DocDate")) & " - " & SStr(safStrings.str_ErrPartnerBAccMissing)
                    GoTo NextRecord

                ElseIf Trim(CStr(.Field("Explanation"))) = "" Then
                    ErrStr = ErrStr & vbCrLf & CStr(.Field("SourceDocNo")) & " " & CStr(.Field("DocDate")) & " - " & SStr(safStrings.str_ExplanationEmpty)
                    GoTo NextRecord
                End If

                'file record compiling
                s1 = "MKU "
                ' Columns follow in fixed order and widths: 4, 3, 3, 20, 3, 20, 11 blank, 30 name,
                ' 12 amount, 6 document date, 5 document number, 6 export date, 140 explanation, 3
                ' currency, 35 reference.
                s1 = s1 & "1  "
                s1 = s1 & BankCode
                s1 = s1 & BAccNo
                s1 = s1 & PBankCode
                s1 = s1 & PBAccNo
                s1 = s1 & FieldToFile("", 11, " ")
                s1 = s1 & FieldToFile(.Field("PartnerName"), 30, " ")
                ' The amount is written in minor units with a twelve-digit zero mask: 12.34
                ' becomes 1234 and then "000000001234".
                s1 = s1 & VB6Helper.VB6Helper.Vb6Format(CDec(.Field("TotalAmount")) * 100, "000000000000")
                s1 = s1 & VB6Helper.VB6Helper.Vb6Format(.Field("DocDate"), "yymmdd")
                ' Only the last five characters of the document number are kept, so "INV-000123"
                ' gives "00123".
                s1 = s1 & FieldToFile(Right(CStr(.Field("SourceDocNo")), 5), 5, " ")
                s1 = s1 & VB6Helper.VB6Helper.Vb6Format(Today, "yymmdd")
                s1 = s1 & FieldToFile(CStr(.Field("Explanation")), 140, " ")
                s1 = s1 & FieldToFile(CStr(.Field("GRCurrency.Code")), 3, " ")
                s1 = s1 & FieldToFile(CStr(.Field("ReferenceNo")), 35, " ")

                ' The database changes for a record run before its line is written, and only for
                ' documents not marked IsCertified: state set to P, its bbooking rows deleted,
                ' bookstate cleared.
                If Not KeepSt Then
                    If Not CBool(.Field("IsCertified")) Then
                        mSAFConnect.ExecuteSQL("update gdocument set docstate=N'P' where id=" & CLng(Val(CStr(.Field("ID")))), SQLExecuteEnum.seExecuteNoRecords)
                        mSAFConnect.ExecuteSQL("delete from bbooking where iddoc=" & CLng(Val(CStr(.Field("ID")))), SQLExecuteEnum.seExecuteNoRecords)
                        mSAFConnect.ExecuteSQL("update gdocument set bookstate=N'' where id=" & CLng(Val(CStr(.Field("ID")))), SQLExecuteEnum.seExecuteNoRecords)
                    End If
                End If

                ' Each line goes through UTF8_Encode before being written by the writer opened
                ' with Encoding.Default.
                s1 = SAFServFunctions.UTF8_Encode(s1)

                'file write and receipts
                Filestream.WriteLine(s1)

NextRecord:
                I = I + 1
                .NextRec()
            End While
        End With
        Filestream.Close()

        ' An empty ErrText tells Finish that the export finished without a runtime error.
        ErrText = ""
        If NoOutGoing Then
            mCallback.MsgBox(123, SStr(safStrings.str_OutGoOnly), SAFMsgBoxStyle.vbExclamation, "", "", 0)
        Else
            If Trim(ErrStr) = "" Then
                mCallback.MsgBox(123, SStr(safStrings.str_ExportOK), SAFMsgBoxStyle.vbInformation, "", "", 0)
            Else
                mCallback.MsgBox(123, Trim(ErrStr), SAFMsgBoxStyle.vbExclamation, "", "", 0)
            End If
        End If

Finish:
        ' The description is taken first because the On Error statement on the next line resets
        ' Err.
        ErrDescr = Err.Description
        On Error Resume Next

        ' With errors resumed, these releases run even when oRS or Filestream was never created
        ' because the function failed earlier.
        oRS.Filter = ""

        oRS = Nothing
        Filestream.Close()

        ' The result message was shown above; here the progress is only ended.
        If ErrText = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.nfFinished, "", Nothing)
            End If
        Else
            ' The log name is FileName with ".txt" replaced by ".err", or FileName plus ".err"
            ' when it has no ".txt". It is opened for append, so entries from earlier runs stay.
            Filestream = New System.IO.StreamWriter(If(InStr(FileName, ".txt") > 0, Replace(FileName, ".txt", ".err"), FileName & ".err"), True)

            ' Each entry starts with a line of asterisks holding the current date and time,
            ' followed by ErrText and the runtime error description.
            Filestream.Write(vbCrLf & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & ErrText & vbCrLf & ErrDescr)
            Filestream.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.nfFinished, " ", Nothing)
                mCallback.MsgBox(124, ErrText & vbCrLf & ErrDescr, SAFMsgBoxStyle.vbExclamation, "", "", 0)
            End If
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Sets m_LogName, resets the shared log fields and, when ReCreate is true, deletes any
    ''' existing file; on any error it clears m_LogName and returns no name.
    ''' </summary>
    Private Function CreateLogFile(ByRef SourceName As String, Optional ByVal Extension As String = ".errors.txt", Optional ByRef ReCreate As Boolean = True) As String

        On Error GoTo Done

        m_LogCount = 0

        m_LogText = ""
        m_LogName = ""

        ' A missing leading dot is added, so "err" becomes ".err".
        Extension = (If(Left(Extension, 1) = ".", "", ".")) & Extension

        Dim lSize As Short
        ' lSize is the length of the last dotted part of Extension: for ".errors.txt", 11 - 8 + 1
        ' = 4, covering ".txt".
        lSize = CShort(Len(Extension) - InStrRev(Extension, ".") + 1)


        ' With no source name the log goes into the user's Personal folder, named by today's year,
        ' month and day digits plus Extension.
        If SourceName = "" Then
            m_LogName = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\" & Format(Today, "yyyyMMdd") & Extension
        Else
            ' A source ending in the same last extension loses it before Extension is added, so
            ' "data.txt" gives "data.errors.txt".
            If Right(Extension, lSize) = Right(SourceName, lSize) Then
                m_LogName = Left(SourceName, Len(SourceName) - lSize) & Extension
                ' With a one-part extension the rebuilt name can equal the source, as "a.txt" with
                ' ".txt"; then the extension is appended, giving "a.txt.txt", so the source file
                ' is not deleted as a log.
                If m_LogName = SourceName Then
                    m_LogName = SourceName & Extension
                End If
            Else
                m_LogName = SourceName & Extension
            End If
        End If

        If ReCreate Then
            If System.IO.File.Exists(m_LogName) Then
                System.IO.File.Delete(m_LogName)
            End If
        End If

        CreateLogFile = m_LogName
        Exit Function

Done:
        m_LogName = ""

    End Function

    ''' <summary>
    ''' Appends the entry to m_LogText, then, only when CreateLogFile has set a name, appends it to
    ''' that file; returns True only when the file write succeeded.
    ''' </summary>
    Private Function AddLogEntry(ByRef LogEntry As String) As Boolean

        Dim f As System.IO.StreamWriter = Nothing
        Dim fx As System.Exception

        Dim ErrorLocation As Integer

        ErrorLocation = 1

        m_LogText = m_LogText & LogEntry & vbCrLf
        ErrorLocation = 2
        If m_LogName <> "" Then

            ErrorLocation = 3
            Err.Clear()
            ErrorLocation = 4
            Try
                ErrorLocation = 5
                f = New System.IO.StreamWriter(m_LogName, True)
                ErrorLocation = 6
            Catch fx
                ErrorLocation = 7
                ' On a security or access error the file may be held open elsewhere, so one retry
                ' is made after 100 ms; any other error, or a failed retry, ends without writing.
                If TypeOf fx Is System.Security.SecurityException OrElse TypeOf fx Is UnauthorizedAccessException Then
                    'Segnalazono casino... file gia' aperto...
                    ErrorLocation = 8
                    System.Threading.Thread.Sleep(100)
                    ErrorLocation = 9
                    Try
                        ErrorLocation = 10
                        f = New System.IO.StreamWriter(m_LogName, True)
                        ErrorLocation = 11
                    Catch
                        ErrorLocation = 12
                        GoTo Done
                    End Try
                    ErrorLocation = 14
                End If
                ErrorLocation = 15
            End Try
            If f Is Nothing Then GoTo Done

            ErrorLocation = 16
            f.WriteLine(LogEntry)
            ErrorLocation = 17
            f.Close()
            ErrorLocation = 18
            ' Counted only after the line was written and the file closed.
            m_LogCount = m_LogCount + 1
            ErrorLocation = 19
            AddLogEntry = True

Done:
            ErrorLocation = 20

        End If

    End Function

    ''' <summary>
    ''' No options are offered, so this always reports success.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        SetOptions = True
    End Function

    ''' <summary>
    ''' Import is not supported by this class; it always returns Nothing.
    ''' </summary>
    Public Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Return Nothing
    End Function

	Public ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
		Get
			ImportFileMask = ""
		End Get
	End Property
	
	Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin
	
	Public Property Mode() As String Implements ISAFImportExportNET.Mode
		Get
			
			Mode = mMode
			
		End Get
		Set(ByVal Value As String)
			
			mMode = Value
			
		End Set
	End Property
End Class
