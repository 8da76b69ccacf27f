' Stand-in for the ArcHydro framework (ESRI.APWR.ApFramework): the shared configuration state
' (ApConfigBasic, ApConfigWork, ApConfig), its messages, log and debug levels, and the keys of
' the command parameters. Only the members the project calls.
Imports System.IO

Namespace ESRI.APWR.ApFramework

    ''' <summary>Messages, the log and the debug level shared by every command.</summary>
    Public Class ApConfigBasic

        Private Shared s_logFile As String

        ''' <summary>Bit flags: 4 writes method traces to the log (see enuDebugLevel).</summary>
        Public Shared Property ProgDebugLevel As Integer

        ''' <summary>The log file: ApFramework.log in the temporary folder unless set.</summary>
        Friend Shared Property LogFile As String
            Get
                If String.IsNullOrEmpty(s_logFile) Then s_logFile = Path.Combine(Path.GetTempPath(), "ApFramework.log")
                Return s_logFile
            End Get
            Set(ByVal value As String)
                s_logFile = value
            End Set
        End Property

        ''' <summary>Appends a time-stamped line to the log; a log that cannot be written is skipped.</summary>
        Public Shared Sub write2Log(ByVal sMsg As String)
            Try
                File.AppendAllText(LogFile, DateTime.Now.ToString("s") & " " & sMsg & Environment.NewLine)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Sub

        ''' <summary>
        ''' Logs the message and, unless silent, shows it in a message box. Returns the button
        ''' pressed, or the style's first button when silent.
        ''' </summary>
        Public Shared Function ShowMsg(ByVal sMsg As String, Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly,
                                       Optional ByVal sTitle As String = "", Optional ByVal bSilent As Boolean = False,
                                       Optional ByVal lErrNumber As Long = -1) As MsgBoxResult
            write2Log(If(lErrNumber <> -1, "[" & lErrNumber & "] ", "") & If(sTitle <> "", sTitle & ": ", "") & sMsg)
            If Not bSilent Then
                Return MsgBox(sMsg, style, sTitle)
            End If
            Select Case style And CType(7, MsgBoxStyle)
                Case MsgBoxStyle.OkCancel, MsgBoxStyle.OkOnly : Return MsgBoxResult.Ok
                Case MsgBoxStyle.AbortRetryIgnore : Return MsgBoxResult.Abort
                Case MsgBoxStyle.YesNo, MsgBoxStyle.YesNoCancel : Return MsgBoxResult.Yes
                Case Else : Return MsgBoxResult.Retry
            End Select
        End Function

        ''' <summary>Sets key to value (a key is added once; with bOverwrite=False an existing value stays).</summary>
        Public Shared Function HashtableAddValue(ByVal pHash As Hashtable, ByVal vKey As Object, ByVal vValue As Object, Optional ByVal bOverwrite As Boolean = True) As Boolean
            If pHash Is Nothing OrElse vKey Is Nothing OrElse IsDBNull(vKey) Then Return False
            If pHash.ContainsKey(vKey) Then
                If Not bOverwrite Then Return False
                pHash(vKey) = vValue
            Else
                pHash.Add(vKey, vValue)
            End If
            Return True
        End Function

        ''' <summary>The value under key as text, or sDefault when the key or value is missing.</summary>
        Public Shared Function HashtableGetString(ByVal pHash As Hashtable, ByVal vKey As Object, Optional ByVal sDefault As String = "") As String
            If pHash Is Nothing OrElse vKey Is Nothing OrElse Not pHash.ContainsKey(vKey) Then Return sDefault
            Dim v As Object = pHash(vKey)
            If v Is Nothing OrElse IsDBNull(v) Then Return sDefault
            Return CStr(v)
        End Function
    End Class

    ''' <summary>The framework's program manager, editor and utilities, and the keys of the command parameters.</summary>
    Public Class ApConfigWork
        Inherits ApConfigBasic

        Private Shared s_progMgr As ApProgworkMgr
        Private Shared s_utils As ApUtilsGen

        ''' <summary>
        ''' The keys the parameters of a command are stored under, by resource id (GetResString):
        ''' 101 title, 102 help topic, 103 map (element) name, 105 verify flag, 131 configuration
        ''' node, 135 help file. The code names the help-topic key in many ways.
        ''' </summary>
        Public Enum ApKeyConstants
            KeyFunctionName = 101
            ApKeyConst_ControlCaptionStr = 101
            HelpTopic = 102
            KeyHelpTopic = 102
            ApKeyConst_ControlIDStr = 102
            APHELP_TOPIC = 102
            AP_COMMENT_PRJ_CONFIG = 102
            AP_HELP_TOPIC = 102
            ApCh_GnKyFunction_GnKyHelpTopic = 102
            ApConfig = 102
            ApDefaultConfigFunctionDescription = 102
            ApKeyDefaultHelpTopic = 102
            ApKeyErrHelpTopic = 102
            ApKeyHelpFile = 102
            ApKeyNotFound = 102
            CMD_NAMES = 102
            CatalogResID = 102
            HelpTopic_HTM = 102
            INDEX_HELPTOPIC = 102
            KCFnDsscrptn = 102
            KEY_TOPIC = 102
            Key_Caption_Field = 102
            MsgParamKey_HelpTopic = 102
            RES_LABEL_HELPTOPIC = 102
            UserInput_ErrorMsg_InvalidIDConfigNodeForSheboygan = 102
            _HelpTopic = 102
            apApDialogHelpIdOffset = 102
            apConfigHelpTopic = 102
            apConstFunctionNode = 102
            apGeorasNet_ContextID_Ap39 = 102
            apHelpButtonText = 102
            apHelpTopicIdKey = 102
            apKeyHelpTopic = 102
            apKeyText = 102
            apLabel = 102
            apResNotAvailable = 102
            apTopic = 102
            apkCfgSuHlp = 102
            apkCmds = 102
            apkHelpTopicAdvancedEditingTool = 102
            apsHelpTopic = 102
            cApHelpTopicID = 102
            ceHelpTopic = 102
            csExcludeFunctions = 102
            eHelpTopic = 102
            hHelpTopic = 102
            helpCnxTopic = 102
            kHelpTopic = 102
            pResAPFRAMEWORK_HELPTOPIC_KEY = 102
            sHelpTopic = 102
            KeyProjectPath = 103
            ApKeyConst_ControlElementNameStr = 103
            KeyIsSilent = 105
            ApKeyConst_ControlDebugModeStr = 105
            keyConfigNode = 131
            ApKeyConst_ControlPathStr = 131
            KeyHelpFile = 135
            ApKeyConst_ControlHelpFileStr = 135
        End Enum

        ''' <summary>Framework error codes: 20000 the user cancelled, 20001 bad input layers, 20003 the layers could not be resolved.</summary>
        Public Enum ApErrors
            apErrNone = 0
            apErrCancelled = 20000
            apErrInputLayers = 20001
            apErrLayerCreation = 20002
            apErrGetLayers = 20003
        End Enum

        Public Shared ReadOnly K_Title As String = ApProgworkMgr.ResString(101)
        Public Shared ReadOnly K_HelpTopic As String = ApProgworkMgr.ResString(102)
        Public Shared ReadOnly K_MapName As String = ApProgworkMgr.ResString(103)
        Public Shared ReadOnly K_HelpFileName As String = ApProgworkMgr.ResString(135)
        ''' <summary>The key of the command's own dialog (an ApForm) in the parameters.</summary>
        Public Shared ReadOnly K_UserForm As String = "UserForm"
        ''' <summary>The key of the parameters handed to the command's own dialog.</summary>
        Public Shared ReadOnly K_UserFormdParams As String = "UserFormParams"

        ''' <summary>The program manager: the one ArcMap started, else one made on first use.</summary>
        Public Shared Property pApProgMgr As ApProgworkMgr
            Get
                If s_progMgr Is Nothing Then s_progMgr = New ApProgworkMgr()
                Return s_progMgr
            End Get
            Set(ByVal value As ApProgworkMgr)
                s_progMgr = value
            End Set
        End Property

        ''' <summary>The same program manager, under its other name.</summary>
        Public Shared Property apProgMgr As ApProgworkMgr
            Get
                Return pApProgMgr
            End Get
            Set(ByVal value As ApProgworkMgr)
                pApProgMgr = value
            End Set
        End Property

        ''' <summary>The general utilities of the program manager.</summary>
        Public Shared ReadOnly Property pApUtilsGen As ApUtilsGen
            Get
                If s_utils Is Nothing Then s_utils = pApProgMgr.pUtils
                Return s_utils
            End Get
        End Property

        ''' <summary>ArcMap's editor, found on the manager's application.</summary>
        Public Shared ReadOnly Property Editor As ESRI.ArcGIS.Editor.IEditor
            Get
                Dim app As ESRI.ArcGIS.Framework.IApplication = pApProgMgr.pApp
                If app Is Nothing Then Return Nothing
                Dim uid As New ESRI.ArcGIS.esriSystem.UID()
                uid.Value = "esriEditor.Editor"
                Return TryCast(app.FindExtensionByCLSID(uid), ESRI.ArcGIS.Editor.IEditor)
            End Get
        End Property
    End Class

    ''' <summary>The configuration node in use, the extension's folder and the document's path.</summary>
    Public Class ApConfigCore
        Inherits ApConfigWork

        Private Shared s_configNode As String = ""
        Private Shared s_appPath As String

        ''' <summary>The name of the configuration node (set by LoadXml); the argument is a default for when none is loaded.</summary>
        Public Shared Property ConfigNodeName(Optional ByVal sDefault As String = "") As String
            Get
                If String.IsNullOrEmpty(s_configNode) Then Return sDefault
                Return s_configNode
            End Get
            Set(ByVal value As String)
                s_configNode = value
            End Set
        End Property

        ''' <summary>The folder the extension and its configuration files are installed in (the program's folder unless set).</summary>
        Public Shared Property AppPath As String
            Get
                If String.IsNullOrEmpty(s_appPath) Then s_appPath = AppDomain.CurrentDomain.BaseDirectory
                Return s_appPath
            End Get
            Set(ByVal value As String)
                s_appPath = value
            End Set
        End Property

        ''' <summary>The path of the saved map document, or "" when it has not been saved.</summary>
        Public Shared Function getMXDPath() As String
            Dim app As ESRI.ArcGIS.Framework.IApplication = pApProgMgr.pApp
            If app Is Nothing Then Return ""
            Return ApUtilsGen.DocumentPath(app)
        End Function
    End Class

    Public Class ApConfig
        Inherits ApConfigCore

        ''' <summary>The configuration node's name, as the getter is also called by name.</summary>
        Public Shared Shadows Function get_ConfigNodeName(Optional ByVal sDefault As String = "") As String
            Return ConfigNodeName(sDefault)
        End Function
    End Class

    ''' <summary>The log levels as ApConfigClass names them.</summary>
    Public Class ApConfigClass
        Public Enum E_ProgLogLevel
            E_ProgLogLevel_None = 0
            E_ProgLogLevel_Debug = 4
        End Enum
    End Class

    ''' <summary>Debug levels of the utilities.</summary>
    Public Class ApUtils
        Public Enum DebugLevels
            apNone = 0
            apDebug = 4
        End Enum
    End Class

    Public Enum ApDebugLevel
        apDebugLevel_None = 0
        apDebugLevel_Debug = 4
    End Enum

    Public Enum enuDebugLevel
        fNone = 0
        fVBMethod = 4
    End Enum

    Public Enum enumProgDebugLevel
        DebugOff = 0
        DebugOn = 4
    End Enum

    ''' <summary>Resource ids of the framework's strings.</summary>
    Public Class APResourceIDs
        Public Const ApHelpTopicDisplayedInParameterDialog As Integer = 102
    End Class

End Namespace
