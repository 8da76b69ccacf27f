' Public string constants holding the Xldb criteria name and description text, so callers use one
' shared constant instead of repeating each literal.
Option Explicit On

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile

Partial Public Class GeoRASConstants

    Public Const K_sXldbCriteriaName As String = "Xldb Criteria Name"
    Public Const K_sXldbCriteriaDesc As String = "Xldb Criteria Description"
End Class
