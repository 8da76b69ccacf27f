' Stand-in for ArcObjects (ESRI.ArcGIS.GeoprocessingUI): the ArcToolbox extension of the
' application, which hands out geoprocessing tools by name.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.GeoprocessingUI

    Public Interface IArcToolbox
        Function GetToolbyNameString(ByVal toolName As String) As IGPTool
    End Interface

    Public Interface IArcToolboxExtension
        ReadOnly Property ArcToolbox As IArcToolbox
    End Interface

    ''' <summary>The ArcToolbox extension: its toolbox is the geoprocessing tools of the stand-in.</summary>
    <ProgId("esriGeoprocessingUI.ArcToolboxExtension")>
    Public Class ArcToolboxExtension
        Implements IArcToolboxExtension, IArcToolbox

        Public ReadOnly Property ArcToolbox As IArcToolbox Implements IArcToolboxExtension.ArcToolbox
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' The tool of this name (such as "FloatToRaster", or "Dissolve_management" with its toolbox's
        ''' alias): a new object of the loaded geoprocessing tool class whose Name it is; Nothing if
        ''' there is none.
        ''' </summary>
        Public Function GetToolbyNameString(ByVal toolName As String) As IGPTool Implements IArcToolbox.GetToolbyNameString
            Dim bare As String = If(toolName.Contains("_"), toolName.Substring(0, toolName.LastIndexOf("_"c)), toolName)
            For Each asm As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If asm.IsDynamic Then Continue For
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As System.Reflection.ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                End Try
                For Each t As Type In types
                    If t.IsAbstract OrElse Not GetType(IGPTool).IsAssignableFrom(t) OrElse t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
                    Dim tool As IGPTool = CType(Activator.CreateInstance(t), IGPTool)
                    If String.Equals(tool.Name, toolName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(tool.Name, bare, StringComparison.OrdinalIgnoreCase) Then Return tool
                Next
            Next
            Return Nothing
        End Function
    End Class

End Namespace
