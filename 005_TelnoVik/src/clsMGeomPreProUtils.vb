' Defines the ArcMap menu captioned Utilities, which groups preprocessing commands; its
' constructor adds the single command registered under the ProgId TelnoVik.clsToolFlipXSCutlines.
' COM registration writes the class's CLSID key into the ArcMap command bars category so the menu
' can be placed in the user interface.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices

<ComClass(clsMGeomPreProUtils.ClassId, clsMGeomPreProUtils.InterfaceId, clsMGeomPreProUtils.EventsId), _
 ProgId("TelnoVik.clsMGeomPreProUtils")> Public NotInheritable Class clsMGeomPreProUtils
    Inherits BaseMenu

#Region "COM GUIDs"
    Public Const ClassId As String = "04671a75-c437-457e-9b8e-f0f634b824ad"
    Public Const InterfaceId As String = "1eeb6265-b448-4fce-b65e-d5520d2b9df7"
    Public Const EventsId As String = "f9ce242e-24fb-49c4-be0c-19911a59d18b"
#End Region

#Region "COM Registration Functions"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)

        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

        ' The doubled braces produce literal braces, giving a key of the form
        ' HKEY_CLASSES_ROOT\CLSID\{guid} for MxCommandBars.Register.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()

        MyBase.New()
        'Here we call AddItem to add commands added into this menu
        MyBase.AddItem("TelnoVik.clsToolFlipXSCutlines")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Utilities"
        End Get

    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Preprocessing Utilities"
        End Get

    End Property

End Class
