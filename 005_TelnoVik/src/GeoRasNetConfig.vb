Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' The extension's configuration and the state its commands share, all Shared: one copy for the
''' session, also reached unqualified through the project import of this class. modConst loads it
''' (ReadXmlFile) and modGlobals keeps the fixed names.
''' </summary>
Public Class GeoRasNetConfig

    Public Shared g_iRunDebug As Integer
    Public Shared g_bXmlLoaded As Boolean
    Public Shared g_sConfigNodeName As String
    Public Shared g_oAppErr As ApError
    Public Shared g_sHelpFileName As String
    Public Shared g_pApProgMgr As ApProgworkMgr
    Public Shared g_blnCancel As Boolean

    Public Shared g_pApp As IApplication
    Public Shared g_sRASOFileFullName As String
    Public Shared g_bTIN As Boolean    'Flag set if Running with a TIN
    Public Shared g_sTINFullName As String
    Public Shared g_sGDBShortName As String 'working gdb name
    Public Shared g_sAnalysisName As String
    Public Shared g_sOutDirFullName As String 'output directory name
    Public Shared g_bImported As Boolean
    Public Shared g_sRASOutParamsXML As String
    Public Shared g_sTileLayerFullName As String
    Public Shared g_pXSectionFC As IFeatureClass
    Public Shared g_pBoundaryFC As IFeatureClass
    Public Shared g_pStorAreaFC As IFeatureClass
    Public Shared g_pRiver3DFC As IFeatureClass
    Public Shared g_pRiver2DFC As IFeatureClass
    Public Shared g_pXSection3DFC As IFeatureClass
    Public Shared g_pStreamPointsFC As IFeatureClass
    Public Shared g_pVelPointsFC As IFeatureClass
    Public Shared g_pIcePointsFC As IFeatureClass
    Public Shared g_pWSEPointsFC As IFeatureClass
    Public Shared g_pStressPointsFC As IFeatureClass
    Public Shared g_pPowerPointsFC As IFeatureClass
    Public Shared g_pProfileTable As ITable
    Public Shared g_pStreamPointsTable As ITable
    Public Shared g_pVelTable As ITable
    Public Shared g_pIceTable As ITable
    Public Shared g_pStressTable As ITable
    Public Shared g_pPowerTable As ITable
    Public Shared g_pWorkBoundaryFC As IFeatureClass
    Public Shared g_bProfileProcessed As Boolean
    Public Shared g_bIsTiled As Boolean
    Public Shared g_pTerrainTileFC As IFeatureClass
    ''' <summary>
    ''' In VB.NET both names in this declaration are Boolean, unlike VB6, where only the last name
    ''' would be.
    ''' </summary>
    Public Shared g_bIsTiledPrePro, g_bIsTINPrePro As Boolean
    Public Shared g_bIsTiledAndTin As Boolean
    Public Shared g_iSliceCount As Integer
    Public Shared g_bUseBankPoints As Boolean
    Public Shared g_velIceProfiles As Boolean
    Public Shared g_cellSize As Double
    Public Shared g_sLUFieldName As String
    Public Shared g_GeoRASNetConfig As GeoRasNetConfig

    Public Declare Function WinHelpSearch Lib "user32" Alias "WinHelpA" (ByVal hWnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Integer
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Public Const SW_NORMAL As Integer = modGlobals.SW_SHOWNORMAL

    Public Class Constants
        Public Const HELP_PARTIALKEY As Integer = modGlobals.HELP_PARTIALKEY
        Public Const SW_SHOWNORMAL As Integer = modGlobals.SW_SHOWNORMAL
    End Class

    ''' <summary>
    ''' A command that knows its ArcMap application hands it on here.
    ''' </summary>
    Public Sub New(Optional ByVal pApp As IApplication = Nothing, Optional ByVal bReload As Boolean = False, Optional ByVal sPrefix As String = "Ap")
        If Not pApp Is Nothing Then g_pApp = pApp
    End Sub

    ''' <summary>
    ''' Loads the configuration once per session (again when bReload is True) through ReadXmlFile,
    ''' with the running application (AppRef) when no command has set one.
    ''' A node name given in sConfigNodeName is used in place of the one the file names.
    ''' </summary>
    Public Shared Sub initConfig(ByVal sXmlFileName As String, ByVal bReload As Boolean, Optional ByVal sPrefix As String = "Ap", _
                                 Optional ByVal iConfigType As Integer = 0, Optional ByVal sConfigNodeName As String = "")
        If bReload Then g_bXmlLoaded = False
        If g_pApp Is Nothing Then g_pApp = New AppRef
        If Not g_bXmlLoaded AndAlso Not g_pApp Is Nothing Then g_bXmlLoaded = modConst.ReadXmlFile(g_pApp, sXmlFileName)
        If sConfigNodeName <> "" Then g_sConfigNodeName = sConfigNodeName
    End Sub

    Public Shared Function ReadXmlFile(ByVal pApp As IApplication, ByVal sXMLFileName As String) As Boolean
        Return modConst.ReadXmlFile(pApp, sXMLFileName)
    End Function

    Public Shared Function ApErrorHandler(ByVal lErrNumber As Integer, ByVal sSource As String, Optional ByVal sErrMsg As String = "") As String
        Return modConst.ApErrorHandler(lErrNumber, sSource, sErrMsg)
    End Function

    ''' <summary>
    ''' Copies the GIS data exchange control file to sTargetFile with every ConfigNodeName element
    ''' or attribute set to sConfigNodeName. On failure sError holds why, the message grid (when
    ''' given) gets a row, and the result is False.
    ''' </summary>
    Public Shared Function UpdateExportControlConfig(ByVal sControlFile As String, ByVal sTargetFile As String, ByVal sConfigNodeName As String, _
                                                     ByRef sError As String, ByVal dgvMsgs As DataGridView) As Boolean
        Try
            Dim pDoc As New XmlDocument
            pDoc.Load(sControlFile)
            For Each pNode As XmlNode In pDoc.SelectNodes("//*[local-name()='ConfigNodeName'] | //@*[local-name()='ConfigNodeName']")
                If pNode.NodeType = XmlNodeType.Attribute Then pNode.Value = sConfigNodeName Else pNode.InnerText = sConfigNodeName
            Next
            pDoc.Save(sTargetFile)
            Return True
        Catch ex As Exception
            sError = ex.Message
            If Not dgvMsgs Is Nothing AndAlso dgvMsgs.ColumnCount >= 3 Then dgvMsgs.Rows.Add(Now.ToShortTimeString(), "Error", sError)
            Return False
        End Try
    End Function
End Class

''' <summary>
''' g_iRunDebug values; ReadXmlFile leaves it at DebugOff.
''' </summary>
Public Enum DebugFlag
    DebugOff = 0
End Enum

Public Enum WinHelpCommands
    HELP_PARTIALKEY = modGlobals.HELP_PARTIALKEY
End Enum

Public Enum WindowShow
    SW_SHOWNORMAL = modGlobals.SW_SHOWNORMAL
End Enum

Public Enum ShowWindow
    ShowNormal = modGlobals.SW_SHOWNORMAL
End Enum
