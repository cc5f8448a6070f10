' Stand-in for the host program's SDK (namespace Mellaria.SAF.SAFTypeLibNET): the interfaces and
' enums that the library calls, as listed in shared/host-api.md, and no others.
Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum SAFLanguageEnum
        saf_Eng = 0
        saf_Est = 1
        saf_Rus = 2
        ENG = saf_Eng
        EST = saf_Est
        RUS = saf_Rus
        SAFLanguageID = -1
    End Enum

    Public Enum enuSAFNotifies
        SAFNotifynone = 0
        ebEnd = 0
        notEnd = 0
        SAFNotifyEnableCancel = 1
        ebStart = 1
        notStatus = 1
        nfFinished = 1
        saPluginAction = 2
        safNotifyProgressShow = 2
        SAFNotifyCancelByUser = 2
        saPluginStep = 3
        safNotifyProgressStatus = 3
        SAFNotifyDisableCancel = 3
        ebProgress = 4
        notValue = 4
        nfProgress = 4
        ebMax = 5
        notFinished = 5
        nfProgressMax = 5
        ebStep = 6
        notProgress = 6
    End Enum

    Public Enum SAFRecordSetType
        ebForwardOnly = 1
        soForwardOnly = 1
        saRecordsetReadOnly = 1
        SAFReadOnly = 1
        StaticReadOnly = 1
        DynamicReadOnly = 1
        soShapshot = 1
        ebKeyset = 4
        ADODB = 4
    End Enum

    Public Enum SQLExecuteEnum
        saQCopyOnWrite = 0
        extLoadToGrid = 0
        ebExecuteSQL = 4
        seExecuteNoRecords = 4
    End Enum

    Public Enum SAFMsgBoxStyle
        vbOKOnly = 0
        mbOKOnly = 0
        vbOKCancel = 1
        vbYesNo = 4
        ebYesNo = 4
        vbQuestion = 32
        ebQuestion = 32
        vbExclamation = 48
        ebExclamation = 48
        mbExclamation = 48
        vbInformation = 64
        ebInformation = 64
    End Enum

    Public Enum SAFMsgBoxResult
        vbOK = 1
        vbCancel = 2
        vbYes = 6
        ebNo = 7
        vbNo = 7
    End Enum

    Public Enum LogActionEnum
        LOGACTION_ADD = 1
    End Enum

    Public Interface ISAFCallback
        Function Notify(ID As Integer, Kind As enuSAFNotifies, Optional Text As String = "", Optional Value As Object = Nothing) As Boolean
        Function MsgBox(msgDisplay As Integer, prompt As String, Optional msgButton As SAFMsgBoxStyle = 0, Optional Title As String = "", Optional HelpFile As String = "", Optional Context As Integer = 0) As SAFMsgBoxResult
        Function InputBox(ID As Integer, Params As SAFParamsTypeLib.ISAFParams, Buttons As SAFMsgBoxStyle, Title As String) As Boolean
    End Interface

    Public Interface ISAFApplication
        Function InitObject(Source As String, Optional Order As String = "", Optional Filter As String = "", Optional Fields As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.ADODB) As ISAFObject
        Function NewObject(Name As String) As ISAFObject
        Function newISAFParams() As SAFParamsTypeLib.ISAFParams
        Function Translate(Text As String, Optional Language As SAFLanguageEnum = SAFLanguageEnum.ENG, Optional Kind As Integer = 0) As String
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFApplication
        ReadOnly Property UserID As Integer
        Function GetOption(Optional ID As Object = Nothing, Optional Category As Object = Nothing, Optional Name As Object = Nothing, Optional [Default] As Object = Nothing, Optional Refresh As Boolean = False) As Object
        Function GetUserOption(Optional UserID As Object = Nothing, Optional Category As Object = Nothing, Optional Name As Object = Nothing, Optional [Default] As Object = Nothing, Optional Refresh As Boolean = False) As Object
        Sub SetUserOption(UserID As Object, Category As Object, Name As Object, Value As Object, Optional Refresh As Boolean = False)
        Function GetAudit(Optional ID As Object = Nothing, Optional Category As Object = Nothing, Optional Name As Object = Nothing, Optional [Default] As Object = Nothing, Optional Refresh As Object = Nothing) As Object
        Sub WriteLog(Action As LogActionEnum, ObjName As String, ID As Integer, Text As String, Optional Source As String = "", Optional Kind As Integer = 0)
        Function ExecuteSQL(SQL As String, Optional Mode As SQLExecuteEnum = SQLExecuteEnum.ebExecuteSQL) As Boolean
        Function Execute(Command As String, Params As SAFParamsTypeLib.ISAFParams) As Object
    End Interface

    Public Interface ISAFFields
        Function Exists(Name As String) As Boolean
    End Interface

    Public Interface ISAFObject
        Default Property Field(Name As String) As Object
        ReadOnly Property EOF As Boolean
        ReadOnly Property Count As Integer
        Property Filter As String
        ReadOnly Property Order As String
        ReadOnly Property SAFType As String
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property IsValid As Boolean
        ReadOnly Property Attributes(Index As Integer) As Object
        ReadOnly Property Fields As ISAFFields
        Sub AddNew()
        Sub Update()
        Sub FirstRec()
        Sub NextRec()
        Function Find(Criteria As String) As Boolean
        Function Execute(Command As String, Optional Params As SAFParamsTypeLib.ISAFParams = Nothing, Optional Flags As Integer = 0) As Object
    End Interface

End Namespace
