' Stand-in for the ArcHydro framework (ESRI.APWR.ApFramework): the keyed collection (dCollection),
' the error object, the XML helper and the layer and field definitions (ApLayers, ApLayer,
' ApFields, ApField). Only the members the project calls.
Imports System.Xml

Namespace ESRI.APWR.ApFramework

    ''' <summary>A collection of values under string keys, kept in the order added; a key added again replaces its value.</summary>
    Public Class dCollection
        Inherits ApFramework9.dCollection
    End Class

    ''' <summary>
    ''' A framework error: its number, its message (the number as text for framework codes) and its
    ''' description. One made with New() stands for the error raised after it (ApErrorHandler makes it,
    ''' then raises): its Message is that error's description, or "20000" for the cancel code.
    ''' </summary>
    Public Class ApError
        Public Property Number As Integer
        Public Property Description As String = ""
        Private m_message As String = ""
        Private ReadOnly m_bRaised As Boolean

        Public ReadOnly Property Message As String
            Get
                If m_bRaised AndAlso Err.Number <> 0 Then Return If(Err.Number - vbObjectError = ApConfigWork.ApErrors.apErrCancelled, "20000", Err.Description)
                Return m_message
            End Get
        End Property

        Public Sub New()
            m_bRaised = True
        End Sub

        Friend Sub New(ByVal number As Integer, ByVal description As String)
            Me.Number = number
            m_message = CStr(number)
            Me.Description = description
        End Sub

        Friend Shared Function DescriptionOf(ByVal code As Integer) As String
            Select Case code
                Case ApConfigWork.ApErrors.apErrCancelled : Return "Operation cancelled by the user."
                Case ApConfigWork.ApErrors.apErrInputLayers : Return "Problem with the input layers."
                Case ApConfigWork.ApErrors.apErrLayerCreation : Return "The output layer could not be created."
                Case ApConfigWork.ApErrors.apErrGetLayers : Return "The layers could not be resolved."
                Case Else : Return "Error " & code
            End Select
        End Function

        Public Overrides Function ToString() As String
            If Description <> "" Then Return Description
            Return Message
        End Function
    End Class

    ''' <summary>Makes nodes for the configuration document.</summary>
    Public Class ApXmlMgr
        Private ReadOnly m_doc As XmlDocument

        Public Sub New(ByVal doc As XmlDocument)
            m_doc = doc
        End Sub

        ''' <summary>
        ''' A new node of the configuration document (an element unless told): a dCollection in vData
        ''' gives its attributes (key = name), other data its text.
        ''' </summary>
        Public Function CreateNode(ByVal sName As String, Optional ByVal vData As Object = Nothing,
                                   Optional ByVal nodeType As XmlNodeType = XmlNodeType.Element,
                                   Optional ByVal sNamespace As String = Nothing) As XmlNode
            Dim node As XmlNode = m_doc.CreateNode(nodeType, sName, If(sNamespace, ""))
            Dim attribs As ApFramework9.dCollection = TryCast(vData, ApFramework9.dCollection)
            If attribs IsNot Nothing Then
                For Each k As String In attribs.ReturnKeys
                    CType(node, XmlElement).SetAttribute(k, attribs.GetValueString(k))
                Next
            ElseIf vData IsNot Nothing AndAlso Not IsDBNull(vData) Then
                node.InnerText = CStr(vData)
            End If
            Return node
        End Function
    End Class

    ''' <summary>Workspace types of GetDatasetByName.</summary>
    Public Enum ApGxDatasetWorkType
        esriGxAny = 0
        esriGxFeatureDatasets = 1
    End Enum

    ''' <summary>The definition of a field a layer must have or gets.</summary>
    Public Class ApField
        ''' <summary>0: the field is added when missing; 1: the field must exist.</summary>
        Public Enum ApFieldMustExist
            apFieldCreateIfNotExist = 0
            AP_ADD_IF_NOT_EXIST = 0
            apFldExistIfMatch = 1
        End Enum

        Public Property TagName As String = ""
        Public Property Name As String = ""
        Public Property AliasName As String = ""
        Public Property Desc As String = ""
        Public Property MustExist As ApFieldMustExist
        Public Property FieldType As ESRI.ArcGIS.Geodatabase.esriFieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        Public Property FieldWidth As Integer
        Public Property Decimals As Integer
        Public Property AllowNull As Boolean = True

        ' The configuration node the definition was read from (Nothing when made in code).
        Friend Node As XmlNode

        ''' <summary>The field's name (its tag when no name is set).</summary>
        Friend ReadOnly Property FieldName As String
            Get
                Return If(String.IsNullOrEmpty(Name), TagName, Name)
            End Get
        End Property

        ''' <summary>Writes the definition back to the configuration node it was read from (nothing to write for one made in code).</summary>
        Public Sub UpdateNode()
            If Node Is Nothing Then Return
            ApLayer.SetChild(node, "TagName", TagName)
            ApLayer.SetChild(node, "Name", Name)
            ApLayer.SetChild(node, "AliasName", AliasName)
            ApLayer.SetChild(node, "Desc", Desc)
            ApLayer.SetChild(node, "MustExist", CStr(CInt(MustExist)))
            ApLayer.SetChild(node, "FieldType", CStr(CInt(FieldType)))
            ApLayer.SetChild(node, "FieldWidth", CStr(FieldWidth))
            ApLayer.SetChild(node, "Decimals", CStr(Decimals))
            ApLayer.SetChild(node, "AllowNull", If(AllowNull, "1", "0"))
        End Sub

        Friend Shared Function FromNode(ByVal node As XmlNode) As ApField
            Dim f As New ApField()
            f.TagName = ApLayer.GetChild(node, "TagName", "")
            f.Name = ApLayer.GetChild(node, "Name", f.TagName)
            f.AliasName = ApLayer.GetChild(node, "AliasName", f.Name)
            f.Desc = ApLayer.GetChild(node, "Desc", "")
            f.MustExist = CType(CInt(Val(ApLayer.GetChild(node, "MustExist", "0"))), ApFieldMustExist)
            f.FieldType = CType(CInt(Val(ApLayer.GetChild(node, "FieldType", "4"))), ESRI.ArcGIS.Geodatabase.esriFieldType)
            f.FieldWidth = CInt(Val(ApLayer.GetChild(node, "FieldWidth", "0")))
            f.Decimals = CInt(Val(ApLayer.GetChild(node, "Decimals", "0")))
            f.AllowNull = ApLayer.GetChild(node, "AllowNull", "1") <> "0"
            f.Node = node
            Return f
        End Function
    End Class

    ''' <summary>The fields of a layer definition by tag (tags compared without case).</summary>
    Public Class ApFields
        Inherits Dictionary(Of String, ApField)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>Adds (or replaces) the field under its key.</summary>
        Public Overloads Sub Add(ByVal pField As ApField, ByVal sKey As String)
            Me(sKey) = pField
        End Sub

        ''' <summary>A new field definition; it is not added.</summary>
        Public Function Create(ByVal sTagName As String, ByVal mustExist As ApField.ApFieldMustExist,
                               ByVal fieldType As ESRI.ArcGIS.Geodatabase.esriFieldType, ByVal sName As String,
                               ByVal sAliasName As String, ByVal iWidth As Integer, ByVal iDecimals As Integer,
                               ByVal sDesc As String, ByVal bAllowNull As Boolean) As ApField
            Return New ApField() With {.TagName = sTagName, .MustExist = mustExist, .FieldType = fieldType, .Name = sName,
                                       .AliasName = sAliasName, .FieldWidth = iWidth, .Decimals = iDecimals, .Desc = sDesc,
                                       .AllowNull = bAllowNull}
        End Function

        Public Function GetApFieldByTagName(ByVal sTagName As String) As ApField
            Dim f As ApField = Nothing
            If sTagName IsNot Nothing AndAlso TryGetValue(sTagName.Trim(), f) Then Return f
            Return Nothing
        End Function
    End Class

    ''' <summary>The definition of a layer (or table) a command reads or creates, and the map layer it was matched with.</summary>
    Public Class ApLayer
        ''' <summary>0: the layer must exist; 8: it is created when missing (2, 9: created when missing too).</summary>
        Public Enum ApLayerCreation
            apLCreateNone = 0
            apLayerCreateIfNotExist = 8
            AP_LAYER_ADD_IF_NOT_EXIST = 8
        End Enum

        ''' <summary>0 feature layer, 1 raster, 4 TIN, 10 table.</summary>
        Public Enum ApLayerType
            apLayerTypeFeature = 0
            AP_THEME_VECTOR_FILE = 0
            apLTypeISFeatureLayer = 0
            apLayerTypeRaster = 1
            apLayerTypeTin = 4
            apLayerTypeTable = 10
        End Enum

        Public Property TagName As String = ""
        Public Property Name As String = ""
        Public Property AliasName As String = ""
        Public Property Desc As String = ""
        Public Property ForInput As Boolean
        Public Property CanCreate As ApLayerCreation
        Public Property LayerType As ApLayerType
        Public Property ShapeType As ESRI.ArcGIS.Geometry.esriGeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryNull
        Public Property FeatureType As ESRI.ArcGIS.Geodatabase.esriFeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple
        Public Property AllowNull As Boolean
        ''' <summary>The feature dataset an output is created in (the first input's dataset when empty).</summary>
        Public Property TargetDataset As String = ""
        Public Property Fields As New ApFields()
        ''' <summary>The map layer matched or created for this definition.</summary>
        Public Property pLayer As ESRI.ArcGIS.Carto.ILayer
        ''' <summary>The stand-alone table matched or created for this definition (a table layer).</summary>
        Public Property pTable As ESRI.ArcGIS.Geodatabase.ITable

        ' The configuration node the definition was read from (Nothing when made in code).
        Private m_node As XmlNode

        ''' <summary>The layer's dataset name (its tag when no name is set).</summary>
        Friend ReadOnly Property LayerName As String
            Get
                Return If(String.IsNullOrEmpty(Name), TagName, Name)
            End Get
        End Property

        ''' <summary>The layer's name, kind, shape type and map layer, each line after the indent (the commands' debug listings).</summary>
        Public Overloads Function ToString(ByVal sIndent As String) As String
            Return sIndent & "Name=" & LayerName & vbCrLf & sIndent & "LayerType=" & LayerType.ToString() & vbCrLf &
                   sIndent & "ShapeType=" & ShapeType.ToString() & vbCrLf & sIndent & "MapLayer=" & If(pLayer Is Nothing, "", pLayer.Name)
        End Function

        Public Overrides Function ToString() As String
            Return ToString("")
        End Function

        ''' <summary>The layers of the map (and its group layers) whose kind, and for feature layers shape type, fit this definition.</summary>
        Public Function FindCandidateLayersInMap(ByVal pMap As ESRI.ArcGIS.Carto.IMap) As ApLayers
            Dim result As New ApLayers()
            If pMap Is Nothing Then Return result
            For Each lyr As ESRI.ArcGIS.Carto.ILayer In ApUtilsGen.AllLayers(pMap)
                If Fits(lyr) Then
                    Dim c As ApLayer = CopyDefinition()
                    c.pLayer = lyr
                    result(lyr.Name) = c
                End If
            Next
            Return result
        End Function

        ''' <summary>A feature definition of shape 0 (Null): a stand-alone table, or a feature layer of any shape.</summary>
        Friend ReadOnly Property TakesTables As Boolean
            Get
                Return LayerType = ApLayerType.apLayerTypeFeature AndAlso ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryNull
            End Get
        End Property

        ''' <summary>Whether a map layer is of this definition's kind.</summary>
        Friend Function Fits(ByVal lyr As ESRI.ArcGIS.Carto.ILayer) As Boolean
            Select Case LayerType
                Case ApLayerType.apLayerTypeRaster
                    Return TypeOf lyr Is ESRI.ArcGIS.Carto.IRasterLayer
                Case ApLayerType.apLayerTypeTin
                    Return TypeOf lyr Is ESRI.ArcGIS.Carto.ITinLayer
                Case ApLayerType.apLayerTypeTable
                    Return False
                Case Else
                    Dim fl As ESRI.ArcGIS.Carto.IFeatureLayer = TryCast(lyr, ESRI.ArcGIS.Carto.IFeatureLayer)
                    If fl Is Nothing OrElse fl.FeatureClass Is Nothing Then Return False
                    If ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryNull OrElse ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny Then Return True
                    Return fl.FeatureClass.ShapeType = ShapeType
            End Select
        End Function

        ''' <summary>Takes the fields of the configuration's definition of this tag that the command's own list lacks, and writes back to that definition when it has none of its own.</summary>
        Friend Sub TakeRecorded(ByVal recorded As ApLayer)
            For Each f As ApField In recorded.Fields.Values
                If Fields.GetApFieldByTagName(f.TagName) Is Nothing Then Fields.Add(f, f.TagName)
            Next
            If m_node Is Nothing Then m_node = recorded.m_node
        End Sub

        Friend Function CopyDefinition() As ApLayer
            Dim c As ApLayer = DirectCast(MemberwiseClone(), ApLayer)
            c.pLayer = Nothing
            c.pTable = Nothing
            Return c
        End Function

        ''' <summary>Writes the definition (and its fields) back to the configuration node it was read from (nothing to write for one made in code).</summary>
        Public Sub UpdateNode()
            Dim node As XmlNode = m_node
            If node Is Nothing Then Return
            SetChild(node, "TagName", TagName)
            SetChild(node, "Name", Name)
            SetChild(node, "AliasName", AliasName)
            SetChild(node, "Desc", Desc)
            SetChild(node, "ForInput", If(ForInput, "1", "0"))
            SetChild(node, "CanCreate", CStr(CInt(CanCreate)))
            SetChild(node, "LayerType", CStr(CInt(LayerType)))
            SetChild(node, "ShapeType", CStr(CInt(ShapeType)))
            SetChild(node, "FeatureType", CStr(CInt(FeatureType)))
            Dim fieldsNode As XmlNode = node.SelectSingleNode("ApFields")
            If fieldsNode Is Nothing Then fieldsNode = node.AppendChild(node.OwnerDocument.CreateElement("ApFields"))
            For Each f As ApField In Fields.Values
                Dim fn As XmlNode = Nothing
                For Each n As XmlNode In fieldsNode.SelectNodes("ApField")
                    If String.Equals(GetChild(n, "TagName", ""), f.TagName, StringComparison.OrdinalIgnoreCase) Then fn = n : Exit For
                Next
                If fn Is Nothing Then fn = fieldsNode.AppendChild(node.OwnerDocument.CreateElement("ApField"))
                f.Node = fn
                f.UpdateNode()
            Next
        End Sub

        ''' <summary>A layer definition read from an ApLayer node (child elements or attributes of the same names).</summary>
        Friend Shared Function FromNode(ByVal node As XmlNode) As ApLayer
            Dim l As New ApLayer()
            l.TagName = GetChild(node, "TagName", "")
            l.Name = GetChild(node, "Name", l.TagName)
            l.AliasName = GetChild(node, "AliasName", l.Name)
            l.Desc = GetChild(node, "Desc", "")
            l.ForInput = GetChild(node, "ForInput", "0") <> "0"
            l.CanCreate = CType(CInt(Val(GetChild(node, "CanCreate", "0"))), ApLayerCreation)
            l.LayerType = CType(CInt(Val(GetChild(node, "LayerType", "0"))), ApLayerType)
            l.ShapeType = CType(CInt(Val(GetChild(node, "ShapeType", "0"))), ESRI.ArcGIS.Geometry.esriGeometryType)
            l.FeatureType = CType(CInt(Val(GetChild(node, "FeatureType", "1"))), ESRI.ArcGIS.Geodatabase.esriFeatureType)
            l.TargetDataset = GetChild(node, "TargetDataset", "")
            For Each fn As XmlNode In node.SelectNodes("ApFields/ApField")
                Dim f As ApField = ApField.FromNode(fn)
                l.Fields.Add(f, f.TagName)
            Next
            l.m_node = node
            Return l
        End Function

        Friend Shared Function GetChild(ByVal node As XmlNode, ByVal name As String, ByVal sDefault As String) As String
            Dim c As XmlNode = node.SelectSingleNode(name)
            If c IsNot Nothing Then Return c.InnerText.Trim()
            If node.Attributes IsNot Nothing AndAlso node.Attributes(name) IsNot Nothing Then Return node.Attributes(name).Value.Trim()
            Return sDefault
        End Function

        Friend Shared Sub SetChild(ByVal node As XmlNode, ByVal name As String, ByVal value As String)
            If node.Attributes IsNot Nothing AndAlso node.Attributes(name) IsNot Nothing AndAlso node.SelectSingleNode(name) Is Nothing Then
                node.Attributes(name).Value = value
                Return
            End If
            Dim c As XmlNode = node.SelectSingleNode(name)
            If c Is Nothing Then c = node.AppendChild(node.OwnerDocument.CreateElement(name))
            c.InnerText = value
        End Sub
    End Class

    ''' <summary>Layer definitions by tag (tags compared without case).</summary>
    Public Class ApLayers
        Inherits ApFramework9.ApLayers

        ''' <summary>Adds (or replaces) the layer under its key.</summary>
        Public Overloads Sub Add(ByVal pLayer As ApLayer, ByVal sKey As String)
            Me(sKey) = pLayer
        End Sub

        ''' <summary>A new layer definition; it is not added.</summary>
        Public Function Create(ByVal sTagName As String, ByVal bForInput As Boolean, ByVal layerType As ApLayer.ApLayerType,
                               ByVal canCreate As ApLayer.ApLayerCreation, ByVal pFields As ApFields,
                               ByVal shapeType As ESRI.ArcGIS.Geometry.esriGeometryType,
                               ByVal featureType As ESRI.ArcGIS.Geodatabase.esriFeatureType, ByVal bAllowNull As Boolean,
                               Optional ByVal sName As String = "", Optional ByVal sDesc As String = "",
                               Optional ByVal sAliasName As String = "") As ApLayer
            Return New ApLayer() With {.TagName = sTagName, .ForInput = bForInput, .LayerType = layerType, .CanCreate = canCreate,
                                       .Fields = If(pFields, New ApFields()), .ShapeType = shapeType, .FeatureType = featureType,
                                       .AllowNull = bAllowNull, .Name = If(sName = "", sTagName, sName), .Desc = sDesc,
                                       .AliasName = If(sAliasName = "", If(sName = "", sTagName, sName), sAliasName)}
        End Function

        Public Function GetApLayerByTagName(ByVal sTagName As String) As ApLayer
            Dim l As ApLayer = Nothing
            If sTagName IsNot Nothing AndAlso TryGetValue(sTagName.Trim(), l) Then Return l
            Return Nothing
        End Function
    End Class

    ''' <summary>A map of the document, as the framework names it.</summary>
    Public Class ApMap
    End Class

End Namespace
