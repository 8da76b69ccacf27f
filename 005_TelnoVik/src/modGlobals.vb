Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Xml
Imports System.IO

''' <summary>
''' Module members are shared by all code in the extension and keep their values between tool runs
''' until reassigned.
''' </summary>
Module modGlobals

    'Help API long
    Public Const HELP_PARTIALKEY = 261&
    ''' <summary>
    ''' The ANSI entry point marshals the file name and keyword as ANSI strings. dwData is a String
    ''' so HELP_PARTIALKEY can pass a search keyword.
    ''' </summary>
    Public Declare Function WinHelpSearch Lib "user32" Alias "WinHelpA" (ByVal hWnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Integer

    'Declare functions for shellexecute
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Public Const SW_SHOWNORMAL As Integer = 1



    'Global layer list and Field lists variable 
    Public g_Lyrs() As String
    ''' <summary>
    ''' Arrays, tables and object references here stay Nothing until a tool assigns them.
    ''' </summary>
    Public g_Flds() As String
    Public g_Params() As String

    'Framework progID String 
    Public Const ApFrameworkProgID As String = "ApFramework9.ApProgWorkMgr"

    'Global constants 
    Public Const XMLFileName As String = "GARNEMEX-GeoRAS.xml"



    Public sConfigNodeName As String 'for xml config file
    Public gpRFeat As IFeature      'Feature for the stream Id
    Public gpSFeat As IFeature
    Public glRFld As Integer        'Index for the stream id field 
    Public glSFld As Integer        'TIN Field Index 

    'TIN path and generation flag 
    Public g_lCellSize As Integer  'cellsize for use with post-processing

    'Global Feature Classes 

    Public g_pVelocityFC As IFeatureClass
    Public g_pIceFC As IFeatureClass




    'Raster names 
    Public Const g_sGRIDPREFIX As String = "GRD"

    'Tiled Data
    Public Const sTILEHYDROID As String = "HydroID"
    ''' <summary>
    ''' These values repeat the g_TT_ constants below. Both sets must keep the same strings to name
    ''' the same tile fields.
    ''' </summary>
    Public Const sTileName As String = "TileName"
    Public Const sTileDir As String = "TileDirectory"
    Public Const sTERRAINTYPE As String = "TerrainType"


    'Does the terrain consist of tiles?  Preprocessing


    ''' <summary>
    ''' Members start at 1, so an unassigned SummarizeOperation variable holds 0, which matches no
    ''' member.
    ''' </summary>
    Public Enum SummarizeOperation
        Sum = 1
        min = 2
        max = 3
        Average = 4
        Count = 5
        Median = 6
        Mode = 7
        StandardDeviation = 8

    End Enum

    Public Const g_sMutliTileMessage = "The DTM tiles option for this tool is not implemented, exiting."

    Public g_mxdPath As String

    Public g_bImportBanks As Boolean
    Public Const g_sDTMGRIDName As String = "DTMGRID"
    Public g_bTerrainWasSetup As Boolean


    ''' <summary>
    ''' Both flags are Boolean, the same as the paired declaration in GeoRasNetConfig.
    ''' </summary>
    Public g_bVelProfileProcessed, g_bIceProfileProcessed As Boolean
    Public g_HTProfileAlias As Hashtable
    Public g_HTProfileDescription As Hashtable
    Public g_HTProfileProcessed As Hashtable
    Public Const g_GARNEMEXInterpolator As String = "XSTransitionEXE.exe"
    Public Const g_SDF2XMLExe As String = "SDF2XML.exe"
    Public g_StorageAreaElevCheckbox As Boolean

    'Tile Toook Constants 
    Public Const g_TT_HydroID As String = "HydroID"
    Public Const g_TT_TerrainType As String = "TerrainType"
    Public Const g_TT_TileName As String = "TileName"
    Public Const g_TT_TileDirectory As String = "TileDirectory"

    Public Const g_TT_TileStatistics As String = "Statistics"
    Public g_sliceFactor4StorageArea As Double = 0

End Module
