' Defines an ArcMap menu called Terrain Tiles that groups two commands under one entry. The
' constructor adds the commands by ProgID, and the menu shows them in the order they are added.
' The COM functions register the class in the command bars category, so ArcMap lists it as a menu
' and not as a single command.
Option Strict Off
Option Explicit On


Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

''' <summary>
''' The three GUID constants fix the menu's COM identity; the ClassId becomes the CLSID used in the
''' registration key.
''' </summary>
<ComClass(clsMGeomTerrainTiles.ClassId, clsMGeomTerrainTiles.InterfaceId, clsMGeomTerrainTiles.EventsId), _
ProgId("TelnoVik.clsMGeomTerrainTiles")> _
Public NotInheritable Class clsMGeomTerrainTiles
    Inherits BaseMenu
#Region "GUID"
    Public Const ClassId As String = "fbc88fff-831e-42ee-b9ad-1ce312c8f0a7"
    Public Const InterfaceId As String = "6112ae99-2510-4c94-9911-60e9ad60394d"
    Public Const EventsId As String = "93cfa989-df49-4645-9343-3c2c8ea5ba66"

#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommandBars is the ArcMap command bars category, unlike the MxCommands category that
        ' single buttons use.
        MxCommandBars.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)
    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        ' Items are found by ProgID string, so the referenced classes must be registered under
        ' exactly these names to appear.
        AddItem("TelnoVik.clsMGeomTilePolygons")
        AddItem("TelnoVik.clsMGeomExtractGridTin")

    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Caption = "Terrain Tiles"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Returns a fixed internal name, separate from the caption shown to users.
            Name = "clsMGeomTerrainTiles"
        End Get
    End Property


End Class
