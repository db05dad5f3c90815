Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class QUARITIX_WUpStrings
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New
        End Sub
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GalneVia.QUARITIX_WUpStrings", GetType(QUARITIX_WUpStrings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property sAbort() As String
            Get
                Return ResourceManager.GetString("sAbort", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAborted() As String
            Get
                Return ResourceManager.GetString("sAborted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAbortUser() As String
            Get
                Return ResourceManager.GetString("sAbortUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAlreadyUpdateMode() As String
            Get
                Return ResourceManager.GetString("sAlreadyUpdateMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAnd() As String
            Get
                Return ResourceManager.GetString("sAnd", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAndChooseFirmware() As String
            Get
                Return ResourceManager.GetString("sAndChooseFirmware", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAttention() As String
            Get
                Return ResourceManager.GetString("sAttention", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sBackupMade1() As String
            Get
                Return ResourceManager.GetString("sBackupMade1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sBackupMade2() As String
            Get
                Return ResourceManager.GetString("sBackupMade2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sBackupMadeErr() As String
            Get
                Return ResourceManager.GetString("sBackupMadeErr", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sBackupNo() As String
            Get
                Return ResourceManager.GetString("sBackupNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sBackupWriteErr() As String
            Get
                Return ResourceManager.GetString("sBackupWriteErr", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sBackupWritten() As String
            Get
                Return ResourceManager.GetString("sBackupWritten", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sBetween() As String
            Get
                Return ResourceManager.GetString("sBetween", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sClickHereStartOver() As String
            Get
                Return ResourceManager.GetString("sClickHereStartOver", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sClickRetry() As String
            Get
                Return ResourceManager.GetString("sClickRetry", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sClickRetryRemote1() As String
            Get
                Return ResourceManager.GetString("sClickRetryRemote1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sClickRetryRemote2() As String
            Get
                Return ResourceManager.GetString("sClickRetryRemote2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sClickRetryStep1() As String
            Get
                Return ResourceManager.GetString("sClickRetryStep1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sClickRetryStep2() As String
            Get
                Return ResourceManager.GetString("sClickRetryStep2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCRCerror() As String
            Get
                Return ResourceManager.GetString("sCRCerror", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCRCok() As String
            Get
                Return ResourceManager.GetString("sCRCok", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sDeclareModemOptions() As String
            Get
                Return ResourceManager.GetString("sDeclareModemOptions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sDisableWProtection() As String
            Get
                Return ResourceManager.GetString("sDisableWProtection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sEnd() As String
            Get
                Return ResourceManager.GetString("sEnd", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sEndTxt() As String
            Get
                Return ResourceManager.GetString("sEndTxt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErr() As String
            Get
                Return ResourceManager.GetString("sErr", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrCom() As String
            Get
                Return ResourceManager.GetString("sErrCom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrFileSave() As String
            Get
                Return ResourceManager.GetString("sErrFileSave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrIdx() As String
            Get
                Return ResourceManager.GetString("sErrIdx", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrNoAccess() As String
            Get
                Return ResourceManager.GetString("sErrNoAccess", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrNoAnswer() As String
            Get
                Return ResourceManager.GetString("sErrNoAnswer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrNoCom() As String
            Get
                Return ResourceManager.GetString("sErrNoCom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrNoComTxt() As String
            Get
                Return ResourceManager.GetString("sErrNoComTxt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrNoModem() As String
            Get
                Return ResourceManager.GetString("sErrNoModem", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrNoModemTxt() As String
            Get
                Return ResourceManager.GetString("sErrNoModemTxt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrNoStation() As String
            Get
                Return ResourceManager.GetString("sErrNoStation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrNoStationTxt() As String
            Get
                Return ResourceManager.GetString("sErrNoStationTxt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrOldStation() As String
            Get
                Return ResourceManager.GetString("sErrOldStation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErroneous() As String
            Get
                Return ResourceManager.GetString("sErroneous", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrTimeout() As String
            Get
                Return ResourceManager.GetString("sErrTimeout", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sErrTimeoutTxt() As String
            Get
                Return ResourceManager.GetString("sErrTimeoutTxt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sFile() As String
            Get
                Return ResourceManager.GetString("sFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sFileAnother() As String
            Get
                Return ResourceManager.GetString("sFileAnother", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sFileInvalid() As String
            Get
                Return ResourceManager.GetString("sFileInvalid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sFileLoaded() As String
            Get
                Return ResourceManager.GetString("sFileLoaded", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sFileUnloaded() As String
            Get
                Return ResourceManager.GetString("sFileUnloaded", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sHangup() As String
            Get
                Return ResourceManager.GetString("sHangup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sIdentModem() As String
            Get
                Return ResourceManager.GetString("sIdentModem", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sIdentQUARITIX() As String
            Get
                Return ResourceManager.GetString("sIdentQUARITIX", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInContextMenu() As String
            Get
                Return ResourceManager.GetString("sInContextMenu", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoFirmVersFile() As String
            Get
                Return ResourceManager.GetString("sInfoFirmVersFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoFirmVersQUARITIX() As String
            Get
                Return ResourceManager.GetString("sInfoFirmVersQUARITIX", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoModem1() As String
            Get
                Return ResourceManager.GetString("sInfoModem1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoModem2() As String
            Get
                Return ResourceManager.GetString("sInfoModem2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoModemDial() As String
            Get
                Return ResourceManager.GetString("sInfoModemDial", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoModemGetRet() As String
            Get
                Return ResourceManager.GetString("sInfoModemGetRet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoModemRetry1() As String
            Get
                Return ResourceManager.GetString("sInfoModemRetry1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoModemRetry2() As String
            Get
                Return ResourceManager.GetString("sInfoModemRetry2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoModemSendCmd() As String
            Get
                Return ResourceManager.GetString("sInfoModemSendCmd", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoQUARITIX_AbglNr() As String
            Get
                Return ResourceManager.GetString("sInfoQUARITIX_AbglNr", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoQUARITIX_MCVer() As String
            Get
                Return ResourceManager.GetString("sInfoQUARITIX_MCVer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoQUARITIX_Retry1() As String
            Get
                Return ResourceManager.GetString("sInfoQUARITIX_Retry1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoQUARITIX_Retry2() As String
            Get
                Return ResourceManager.GetString("sInfoQUARITIX_Retry2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoQUARITIX1() As String
            Get
                Return ResourceManager.GetString("sInfoQUARITIX1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoQUARITIX2() As String
            Get
                Return ResourceManager.GetString("sInfoQUARITIX2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoQUARITIX3() As String
            Get
                Return ResourceManager.GetString("sInfoQUARITIX3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInfoQUARITIX4() As String
            Get
                Return ResourceManager.GetString("sInfoQUARITIX4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sMenuCfgDirect() As String
            Get
                Return ResourceManager.GetString("sMenuCfgDirect", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sMenuCfgRemote() As String
            Get
                Return ResourceManager.GetString("sMenuCfgRemote", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sModemOptions() As String
            Get
                Return ResourceManager.GetString("sModemOptions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sMouseKeyPrimary() As String
            Get
                Return ResourceManager.GetString("sMouseKeyPrimary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sMouseKeySecondary() As String
            Get
                Return ResourceManager.GetString("sMouseKeySecondary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sNO() As String
            Get
                Return ResourceManager.GetString("sNO", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sNoFirmVers() As String
            Get
                Return ResourceManager.GetString("sNoFirmVers", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sNoFirmVersTxt() As String
            Get
                Return ResourceManager.GetString("sNoFirmVersTxt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOptionChoose() As String
            Get
                Return ResourceManager.GetString("sOptionChoose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOptionSkipDirectContext() As String
            Get
                Return ResourceManager.GetString("sOptionSkipDirectContext", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOptionSkipRemoteContext() As String
            Get
                Return ResourceManager.GetString("sOptionSkipRemoteContext", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOverwriteSettings1() As String
            Get
                Return ResourceManager.GetString("sOverwriteSettings1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOverwriteSettings2() As String
            Get
                Return ResourceManager.GetString("sOverwriteSettings2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOverwriteSettings3() As String
            Get
                Return ResourceManager.GetString("sOverwriteSettings3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sRetryIdent() As String
            Get
                Return ResourceManager.GetString("sRetryIdent", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSending() As String
            Get
                Return ResourceManager.GetString("sSending", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSendModemCmd() As String
            Get
                Return ResourceManager.GetString("sSendModemCmd", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSendPostCommand() As String
            Get
                Return ResourceManager.GetString("sSendPostCommand", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSendPreCommand() As String
            Get
                Return ResourceManager.GetString("sSendPreCommand", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSendRequestCmd() As String
            Get
                Return ResourceManager.GetString("sSendRequestCmd", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep1() As String
            Get
                Return ResourceManager.GetString("sStep1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep1Txt() As String
            Get
                Return ResourceManager.GetString("sStep1Txt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep2() As String
            Get
                Return ResourceManager.GetString("sStep2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep2Txt() As String
            Get
                Return ResourceManager.GetString("sStep2Txt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep3() As String
            Get
                Return ResourceManager.GetString("sStep3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep3Txt() As String
            Get
                Return ResourceManager.GetString("sStep3Txt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep4() As String
            Get
                Return ResourceManager.GetString("sStep4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep4Txt() As String
            Get
                Return ResourceManager.GetString("sStep4Txt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep5() As String
            Get
                Return ResourceManager.GetString("sStep5", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep5Txt() As String
            Get
                Return ResourceManager.GetString("sStep5Txt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep6() As String
            Get
                Return ResourceManager.GetString("sStep6", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep6Txt() As String
            Get
                Return ResourceManager.GetString("sStep6Txt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep7() As String
            Get
                Return ResourceManager.GetString("sStep7", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep7Txt() As String
            Get
                Return ResourceManager.GetString("sStep7Txt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep8() As String
            Get
                Return ResourceManager.GetString("sStep8", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep8Txt() As String
            Get
                Return ResourceManager.GetString("sStep8Txt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep9() As String
            Get
                Return ResourceManager.GetString("sStep9", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep9Txt() As String
            Get
                Return ResourceManager.GetString("sStep9Txt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStepNext() As String
            Get
                Return ResourceManager.GetString("sStepNext", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStepPrev() As String
            Get
                Return ResourceManager.GetString("sStepPrev", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sToChooseIntfManual() As String
            Get
                Return ResourceManager.GetString("sToChooseIntfManual", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sToProceedWith() As String
            Get
                Return ResourceManager.GetString("sToProceedWith", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranBegin() As String
            Get
                Return ResourceManager.GetString("sTranBegin", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranBeginErr() As String
            Get
                Return ResourceManager.GetString("sTranBeginErr", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranBeginErrTxt() As String
            Get
                Return ResourceManager.GetString("sTranBeginErrTxt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranElapsed() As String
            Get
                Return ResourceManager.GetString("sTranElapsed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranEnd() As String
            Get
                Return ResourceManager.GetString("sTranEnd", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranEndAck() As String
            Get
                Return ResourceManager.GetString("sTranEndAck", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranError() As String
            Get
                Return ResourceManager.GetString("sTranError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranETA() As String
            Get
                Return ResourceManager.GetString("sTranETA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranRunning() As String
            Get
                Return ResourceManager.GetString("sTranRunning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTransmission() As String
            Get
                Return ResourceManager.GetString("sTransmission", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranSuccess() As String
            Get
                Return ResourceManager.GetString("sTranSuccess", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranUpdateAck() As String
            Get
                Return ResourceManager.GetString("sTranUpdateAck", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTranUpdateBegin() As String
            Get
                Return ResourceManager.GetString("sTranUpdateBegin", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sUnsupportedUpdate() As String
            Get
                Return ResourceManager.GetString("sUnsupportedUpdate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sUpdateBoot() As String
            Get
                Return ResourceManager.GetString("sUpdateBoot", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sUpdateDefs() As String
            Get
                Return ResourceManager.GetString("sUpdateDefs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sUpdateModeTimeOut() As String
            Get
                Return ResourceManager.GetString("sUpdateModeTimeOut", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sUpdateModeTimeOutInfo() As String
            Get
                Return ResourceManager.GetString("sUpdateModeTimeOutInfo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sUpdateProgNotNecassary() As String
            Get
                Return ResourceManager.GetString("sUpdateProgNotNecassary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sVerDiff() As String
            Get
                Return ResourceManager.GetString("sVerDiff", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sVerDiffTxt1() As String
            Get
                Return ResourceManager.GetString("sVerDiffTxt1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sVerDiffTxt2() As String
            Get
                Return ResourceManager.GetString("sVerDiffTxt2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWaitingForStationRestart() As String
            Get
                Return ResourceManager.GetString("sWaitingForStationRestart", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWarnAbgl() As String
            Get
                Return ResourceManager.GetString("sWarnAbgl", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWarnLevel() As String
            Get
                Return ResourceManager.GetString("sWarnLevel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWarnLevelPow() As String
            Get
                Return ResourceManager.GetString("sWarnLevelPow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWarnMode() As String
            Get
                Return ResourceManager.GetString("sWarnMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWarnPower() As String
            Get
                Return ResourceManager.GetString("sWarnPower", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWarnWriteProtect() As String
            Get
                Return ResourceManager.GetString("sWarnWriteProtect", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWeatherstation() As String
            Get
                Return ResourceManager.GetString("sWeatherstation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWelcome() As String
            Get
                Return ResourceManager.GetString("sWelcome", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWSrestart() As String
            Get
                Return ResourceManager.GetString("sWSrestart", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sYES() As String
            Get
                Return ResourceManager.GetString("sYES", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
