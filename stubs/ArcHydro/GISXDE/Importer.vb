' Stand-in for the ArcHydro GIS data exchange (ESRI.APWR.GISXDE.Importer): GDEImporter, which
' imports a RAS GIS export (root RAS2GIS) into a feature dataset of a geodatabase, and
' GeoRasFormat, the settings of that import.
Imports System.Xml
Imports ESRI.APWR.GISXDE.Message
Imports ESRI.APWR.GISXDE.ArcGISCommun.Workspaces.ConnectionParams

Namespace ESRI.APWR.GISXDE.Importer

    ''' <summary>The settings of a RAS import: the spatial reference (or its factory code), the extent and the feature dataset's name.</summary>
    Public Class GeoRasFormat
        Public Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
        Public Property ProjectionFactoryCode As Integer
        Public Property Envelope As ESRI.ArcGIS.Geometry.IEnvelope
        Public Property FeatureDatasetName As String = "RasResults"
    End Class

    Public Class GDEImporter
        Private ReadOnly m_messages As New GDEMsgs()

        Public ReadOnly Property Messages As GDEMsgs
            Get
                Return m_messages
            End Get
        End Property

        Public Function Import(ByVal reader As XmlReader, ByVal format As GeoRasFormat, ByVal connection As WSConnectionParams) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
