Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices

''' <summary>
''' The ComClass attribute takes the class's COM identity from ClassId below.
''' </summary>
<ComClass(clsMFloodVisualization.ClassId, clsMFloodVisualization.InterfaceId, clsMFloodVisualization.EventsId)> _
<ProgId("TelnoVik.clsMFloodVisualization")> _
Public NotInheritable Class clsMFloodVisualization
    Inherits BaseMenu

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "56d80378-47e1-44ab-a3c4-cefb3d7fdffa"
    Public Const InterfaceId As String = "66766d56-5e8c-4294-8e30-b92f2def0e7f"
    Public Const EventsId As String = "b4f9c01b-215f-4e9c-a89b-5e75685f3914"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM; ComVisible(False) keeps it off the COM
    ''' interface.
    ''' </summary>
    <ComRegisterFunction()> <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces print literal braces, so this class yields
        ' "HKEY_CLASSES_ROOT\CLSID\{56d80378-47e1-44ab-a3c4-cefb3d7fdffa}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' This key must be built the same way as in registration so that the same category entry
        ' is removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)
    End Sub

#End Region
#End Region

    'methods/properties
    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Visualization"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Visualization"
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        ' Items appear in the order added, so the clean-up command sits above publishing. Each
        ' string is a command ProgID that must be registered for the item to resolve.
        Me.AddItem("TelnoVik.CleanTempDirectory")
        Me.AddItem("TelnoVik.PublishLayers")
    End Sub

End Class
