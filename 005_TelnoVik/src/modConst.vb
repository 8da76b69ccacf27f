' Holds the add-in's fixed names, prefixes and XML file names, and loads its configuration through
' the framework extension. ReadXmlFile must run before anything uses g_pApProgMgr,
' g_sConfigNodeName or g_sHelpFileName, since they are set only there. ApErrorHandler resets the
' shared g_oAppErr and turns an error number into a raised error.
Imports System.Math
Imports ESRI.ArcGIS.Framework
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Fixed names and file names for the add-in, plus the loading of its configuration into the shared
''' state, which GeoRasNetConfig holds.
''' </summary>
Module modConst

    Public Const g_GeoRASName As String = "TelnoVik"

    '===============================apFr DLL App Constant ================
    Public Const g_ApFrameworkProgID As String = "ApFramework9.ApProgWorkMgr"


    Public Const g_XMLFileName As String = "TelnoVik.xml"
    Public g_sAppPath As String
    Public Const g_HydroToolsName As String = "GeoRASTools"

    ''' <summary>
    ''' Single-character prefixes for result grid, TIN and polygon dataset names; changing one
    ''' changes the names of outputs created with it.
    ''' </summary>
    Public Const g_WSGridPrefix As String = "w"
    Public Const g_SAGridPrefix As String = "s"
    Public Const g_WSTinResultPrefix As String = "t"
    Public Const g_fdPolyPrefix As String = "b"
    Public Const g_fdResultPrefix As String = "d"
    Public Const g_TIFCResultPrefix As String = "fc"

    Public Const g_sDatasetName As String = "RasResults"

    Public Const g_sXSFCName As String = "XSCutlines"
    Public Const g_sBPFCName As String = "BoundingPolygons"
    Public Const g_sStorAreaFCName As String = "StorageAreas"
    Public Const g_sRiver2DFCName As String = "River2D"
    Public Const g_sRiver3DFCName As String = "River3D"
    Public Const g_sXS3DFCName As String = "XSCutlines3D"

    Public Const g_sStreamPointsName As String = "StreamPoints"

    Public Const g_sBankPointLayerName As String = "BankPoints"

    Public Const g_sWSExtentsLayerName As String = "WaterSurfaceExtents"

    Public Const g_VelTinResultPrefix As String = "v"
    Public Const g_IceTinResultPrefix As String = "i"
    Public Const g_sVelFCName As String = "Velocity"
    Public Const g_sIceFCName As String = "Ice"
    Public Const g_sVelPointLayerName As String = "Velocities"
    Public Const g_sIcePointLayerName As String = "IceThickness"
    Public Const g_sVelPointTableName As String = "VelocityData"
    Public Const g_sIcePointTableName As String = "IceThicknessData"
    Public Const g_iVelMarkerSize As Integer = 6
    Public Const g_iIceMarkerSize As Integer = 4

    Public Const g_sWSFCName As String = "HOLDER"
    Public Const g_sProfileTableName As String = "ProfileDefinition"

    Public Const g_StorAreaTinResultPrefix As String = "tsa"

    Public Const g_ProfileTableProcess As String = "Processed"

    Public Const g_sFloodXML As String = "Floodplains.xml"
    Public Const g_sTransXML As String = "Transitions.xml"
    Public Const g_sParamsXML As String = "Parameters.xml"
    Public Const g_XSTransitionEXE As String = "XSTransition.exe"

    Private m_ApConfig As ApConfig

    ''' <summary>
    ''' Loads the XML configuration through the ApFramework extension when g_bXmlLoaded is False. It
    ''' returns True only when a configuration node name comes back; it returns False when that name
    ''' is empty, when the extension is not found, or when the flag is already set.
    ''' </summary>
    Public Function ReadXmlFile(ByVal pApp As IApplication, ByVal sXMLFileName As String) As Boolean
        Dim pUID2 As New UID
        Dim iCnt As Integer
        If g_bXmlLoaded = False Then
            iCnt = 0
            g_sAppPath = ApConfig.AppPath
            ' Ensures a trailing "\": "C:\App" + "TelnoVik.xml" becomes "C:\App\TelnoVik.xml".
            g_sAppPath = IIf(Right(g_sAppPath, 1) = "\", g_sAppPath, _
                       g_sAppPath & "\")
            pUID2.Value = g_ApFrameworkProgID
            ' The extension is looked up by its ProgID, which is held in a UID object.
            g_pApProgMgr = pApp.FindExtensionByCLSID(pUID2)
            If Not g_pApProgMgr Is Nothing Then
                g_sConfigNodeName = g_pApProgMgr.LoadXml(g_sAppPath & sXMLFileName)
                g_sHelpFileName = g_pApProgMgr.GetHelpFileName(g_sConfigNodeName)
                ' The help file name from the configuration is treated as relative to the
                ' application folder.
                g_sHelpFileName = g_sAppPath & g_sHelpFileName
                If g_sConfigNodeName = "" Then
                    ReadXmlFile = False
                Else
                    ReadXmlFile = True
                End If
            End If
        End If
        ' Debug mode is switched off on every call, whether or not loading happened.
        g_iRunDebug = DebugFlag.DebugOff

    End Function

    ''' <summary>
    ''' Never returns normally: it replaces g_oAppErr with a new ApError and then raises an error
    ''' numbered vbObjectError plus lErrNumber, with sSource as the source and sErrMsg as the
    ''' description.
    ''' </summary>
    Public Function ApErrorHandler(ByVal lErrNumber As Integer, _
                                            ByVal sSource As String, _
                                            Optional ByVal sErrMsg As String = "") As String

        Dim sDetail As String

        If sErrMsg = "" Then
        Else
            sDetail = sErrMsg
        End If


        g_oAppErr = Nothing
        g_oAppErr = New ApError
        Err.Raise(vbObjectError + lErrNumber, sSource, sDetail)

    End Function


End Module
