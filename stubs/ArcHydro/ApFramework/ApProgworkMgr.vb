' Stand-in for the ArcHydro framework (ESRI.APWR.ApFramework): the program manager, an ArcMap
' extension over the extension's configuration XML. Only the members the project calls.
'
' The configuration (see the README): root FrameworkConfig; one element per configuration node
' (its name is what LoadXml returns); under it one element per function (command), holding one
' element per parameter, and the MapViews and TemplateView elements with their ApLayers/ApLayer
' layer definitions. The help file is the node's HelpFile element or attribute.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml

Namespace ESRI.APWR.ApFramework

    <ProgId("ApFramework9.ApProgWorkMgr")>
    Public Class ApProgworkMgr
        Implements ESRI.ArcGIS.esriSystem.IExtension

        ' The text a resource id names; the keys of the command parameters are among them.
        Private Shared ReadOnly s_resources As New Dictionary(Of Integer, String) From {
            {101, "Title"}, {102, "HelpTopic"}, {103, "MapName"}, {105, "Verify"}, {131, "ConfigNode"}, {135, "HelpFile"}}

        ' The caption, category, message, name and tool tip the commands publish here.
        Public Shared m_caption As String = ""
        Public Shared m_category As String = ""
        Public Shared m_message As String = ""
        Public Shared m_name As String = ""
        Public Shared m_toolTip As String = ""

        Private m_doc As New XmlDocument()
        Private m_xmlMgr As ApXmlMgr
        Private m_app As ESRI.ArcGIS.Framework.IApplication
        Private ReadOnly m_utils As New ApUtilsGen()
        Private ReadOnly m_utilsSup As New ApUtilsSup()

        Public Sub New()
            m_doc.AppendChild(m_doc.CreateElement("FrameworkConfig"))
            m_xmlMgr = New ApXmlMgr(m_doc)
        End Sub

        Public ReadOnly Property Name As String Implements ESRI.ArcGIS.esriSystem.IExtension.Name
            Get
                Return "ApFramework"
            End Get
        End Property

        ''' <summary>ArcMap starts the extension with its application; it becomes the framework's manager.</summary>
        Public Sub Startup(ByRef initializationData As Object) Implements ESRI.ArcGIS.esriSystem.IExtension.Startup
            m_app = TryCast(initializationData, ESRI.ArcGIS.Framework.IApplication)
            ApConfigWork.pApProgMgr = Me
        End Sub

        Public Sub Shutdown() Implements ESRI.ArcGIS.esriSystem.IExtension.Shutdown
            m_app = Nothing
        End Sub

        Public Property pApp As ESRI.ArcGIS.Framework.IApplication
            Get
                Return m_app
            End Get
            Set(ByVal value As ESRI.ArcGIS.Framework.IApplication)
                m_app = value
            End Set
        End Property

        ''' <summary>The application's map document.</summary>
        Public ReadOnly Property pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
            Get
                If m_app Is Nothing Then Return Nothing
                Return TryCast(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            End Get
        End Property

        ''' <summary>The document's focus map.</summary>
        Public ReadOnly Property pMap As ESRI.ArcGIS.Carto.IMap
            Get
                Dim doc As ESRI.ArcGIS.ArcMapUI.IMxDocument = pMxDoc
                If doc Is Nothing Then Return Nothing
                Return doc.FocusMap
            End Get
        End Property

        Public ReadOnly Property pUtils As ApUtilsGen
            Get
                Return m_utils
            End Get
        End Property

        Public ReadOnly Property pUtilsSup As ApUtilsSup
            Get
                Return m_utilsSup
            End Get
        End Property

        Public ReadOnly Property XMLMgr As ApXmlMgr
            Get
                Return m_xmlMgr
            End Get
        End Property

        ''' <summary>The text of a framework resource id ("" for an unknown id).</summary>
        Public Function GetResString(ByVal id As Integer) As String
            Return ResString(id)
        End Function

        Friend Shared Function ResString(ByVal id As Integer) As String
            Dim s As String = Nothing
            If s_resources.TryGetValue(id, s) Then Return s
            Return ""
        End Function

        ''' <summary>
        ''' Loads the configuration file and returns the name of its configuration node (the first
        ''' element under the root), which becomes ApConfig.ConfigNodeName; "" when the file is
        ''' missing or holds no node.
        ''' </summary>
        Public Function LoadXml(ByVal sXmlFile As String) As String
            Dim doc As New XmlDocument()
            Try
                doc.XmlResolver = Nothing
                doc.Load(sXmlFile)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is XmlException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
                ApConfigBasic.write2Log("LoadXml: " & sXmlFile & ": " & ex.Message)
                Return ""
            End Try
            If doc.DocumentElement Is Nothing Then Return ""
            Dim node As XmlElement = Nothing
            For Each n As XmlNode In doc.DocumentElement.ChildNodes
                If TypeOf n Is XmlElement Then node = DirectCast(n, XmlElement) : Exit For
            Next
            If node Is Nothing Then Return ""
            m_doc = doc
            m_xmlMgr = New ApXmlMgr(doc)
            ApConfig.ConfigNodeName("") = node.Name
            Return node.Name
        End Function

        ''' <summary>The configuration node of this name (the loaded one when the name is empty).</summary>
        Private Function ConfigNode(ByVal sConfigNode As String) As XmlNode
            If m_doc.DocumentElement Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(sConfigNode) Then sConfigNode = ApConfig.ConfigNodeName("")
            For Each n As XmlNode In m_doc.DocumentElement.ChildNodes
                If TypeOf n Is XmlElement AndAlso String.Equals(n.Name, sConfigNode, StringComparison.OrdinalIgnoreCase) Then Return n
            Next
            Return Nothing
        End Function

        ''' <summary>The help file named by the configuration node (its HelpFile element or attribute), "" if none.</summary>
        Public Function GetHelpFileName(ByVal sConfigNode As String) As String
            Dim node As XmlNode = ConfigNode(sConfigNode)
            If node Is Nothing Then Return ""
            Return ApLayer.GetChild(node, "HelpFile", "")
        End Function

        ''' <summary>The element of a function (command) under the configuration node, or Nothing.</summary>
        Public Function GetFunctionNode(ByVal sConfigNode As String, ByVal sFunction As String, Optional ByVal sReserved As String = "") As XmlNode
            Dim node As XmlNode = ConfigNode(sConfigNode)
            If node Is Nothing OrElse String.IsNullOrEmpty(sFunction) Then Return Nothing
            For Each n As XmlNode In node.ChildNodes
                If TypeOf n Is XmlElement AndAlso String.Equals(n.Name, sFunction, StringComparison.OrdinalIgnoreCase) Then Return n
            Next
            Return Nothing
        End Function

        ''' <summary>The element of one parameter of a function, or Nothing.</summary>
        Public Function GetFunctionParamNode(ByVal sConfigNode As String, ByVal sFunction As String, ByVal sParam As String,
                                             Optional ByVal sReserved1 As String = "", Optional ByVal sReserved2 As String = "") As XmlNode
            Dim fn As XmlNode = GetFunctionNode(sConfigNode, sFunction)
            If fn Is Nothing OrElse String.IsNullOrEmpty(sParam) Then Return Nothing
            For Each n As XmlNode In fn.ChildNodes
                If TypeOf n Is XmlElement AndAlso String.Equals(n.Name, sParam, StringComparison.OrdinalIgnoreCase) Then Return n
            Next
            Return Nothing
        End Function

        ''' <summary>The text of one parameter of a function (an element or attribute of the function's element), or sDefault.</summary>
        Public Function GetFunctionParam(ByVal sConfigNode As String, ByVal sFunction As String, ByVal sParam As String,
                                         Optional ByVal sDefault As String = "", Optional ByVal sReserved As String = "") As String
            Dim p As XmlNode = GetFunctionParamNode(sConfigNode, sFunction, sParam)
            If p IsNot Nothing Then Return p.InnerText
            Dim fn As XmlNode = GetFunctionNode(sConfigNode, sFunction)
            If fn IsNot Nothing AndAlso Not String.IsNullOrEmpty(sParam) AndAlso fn.Attributes(sParam) IsNot Nothing Then Return fn.Attributes(sParam).Value
            Return sDefault
        End Function

        ''' <summary>The MapViews element of the configuration node, made when missing.</summary>
        Public Function GetMapViewsNode(ByVal sConfigNode As String) As XmlNode
            Dim node As XmlNode = ConfigNode(sConfigNode)
            If node Is Nothing Then Return Nothing
            Dim mv As XmlNode = node.SelectSingleNode("MapViews")
            If mv Is Nothing Then mv = node.AppendChild(m_doc.CreateElement("MapViews"))
            Return mv
        End Function

        ''' <summary>
        ''' Records the layers a dialog resolved under the map's MapView (Name attribute: the map's
        ''' name), one ApLayer a tag with the chosen layer's Name, so a command can ask for a tag that
        ''' was set up in the map.
        ''' </summary>
        Friend Sub RecordLayers(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal layers As IEnumerable(Of ApLayer))
            Dim mvs As XmlNode = GetMapViewsNode("")
            If mvs Is Nothing OrElse pMap Is Nothing Then Return
            Dim mv As XmlNode = Nothing
            For Each n As XmlNode In mvs.SelectNodes("MapView")
                If String.Equals(ApLayer.GetChild(n, "Name", ""), GetElementName(pMap), StringComparison.OrdinalIgnoreCase) Then mv = n : Exit For
            Next
            If mv Is Nothing Then
                mv = mvs.AppendChild(m_doc.CreateElement("MapView"))
                mv.Attributes.Append(m_doc.CreateAttribute("Name")).Value = GetElementName(pMap)
            End If
            Dim apls As XmlNode = If(mv.SelectSingleNode("ApLayers"), mv.AppendChild(m_doc.CreateElement("ApLayers")))
            For Each l As ApLayer In layers
                Dim sName As String = If(l.pLayer IsNot Nothing, l.pLayer.Name, If(l.pTable IsNot Nothing, CType(l.pTable, ESRI.ArcGIS.Geodatabase.IDataset).Name, ""))
                If sName = "" Then Continue For
                Dim apl As XmlNode = Nothing
                For Each n As XmlNode In apls.SelectNodes("ApLayer")
                    If String.Equals(ApLayer.GetChild(n, "TagName", ""), l.TagName, StringComparison.OrdinalIgnoreCase) Then apl = n : Exit For
                Next
                If apl Is Nothing Then
                    apl = apls.AppendChild(m_doc.CreateElement("ApLayer"))
                    ApLayer.SetChild(apl, "TagName", l.TagName)
                End If
                ApLayer.SetChild(apl, "Name", sName)
            Next
        End Sub

        ''' <summary>The name the framework keeps a map under: the map's name.</summary>
        Public Function GetElementName(ByVal pMap As ESRI.ArcGIS.Carto.IMap) As String
            If pMap Is Nothing Then Return ""
            Return pMap.Name
        End Function

        ''' <summary>
        ''' The layer definition whose element sKeyName (TagName) equals sTagName, among the nodes
        ''' the XPath sSearch selects in the configuration; Nothing when none does.
        ''' </summary>
        Public Function GetApLayerByTagName(ByVal sTagName As String, ByVal sKeyName As String, ByVal sSearch As String) As ApLayer
            Dim nodes As XmlNodeList
            Try
                nodes = m_doc.SelectNodes(sSearch)
            Catch ex As System.Xml.XPath.XPathException
                Return Nothing
            End Try
            If String.IsNullOrEmpty(sKeyName) Then sKeyName = "TagName"
            For Each n As XmlNode In nodes
                If String.Equals(ApLayer.GetChild(n, sKeyName, ""), sTagName, StringComparison.OrdinalIgnoreCase) Then
                    Return ApLayer.FromNode(n)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Resolves the layer definitions against the focus map: shows the command's dialog (its own
        ''' ApForm, else the framework's) with the candidate layers of each input and the names of
        ''' the outputs; on OK the input processor matches the chosen layers and creates missing
        ''' outputs. Returns key "0" the resolved ApLayers (Nothing on failure or cancel) and key
        ''' "1" the ApError (Message "20000" when the user cancelled).
        ''' </summary>
        Public Function GetApLayersByCollection(ByVal pApLayers As ApLayers, ByVal dParams As dCollection) As dCollection
            Dim result As New dCollection()
            Dim processor As New ApInputProcessor(Me, pApLayers, dParams)
            Dim form As ApForm = TryCast(dParams.GetValue(ApConfigWork.K_UserForm), ApForm)
            Dim formParams As dCollection = TryCast(dParams.GetValue(ApConfigWork.K_UserFormdParams), dCollection)
            If formParams Is Nothing Then
                formParams = dParams
            Else
                ' The dialog's own parameters also carry the command's title, help and map.
                Dim values As Collection = dParams.ReturnValues
                Dim i As Integer = 1
                For Each key As String In dParams.ReturnKeys
                    If key <> ApConfigWork.K_UserForm AndAlso key <> ApConfigWork.K_UserFormdParams AndAlso formParams.GetValue(key) Is Nothing Then formParams.Add(values(i), key)
                    i += 1
                Next
            End If
            Dim ownForm As Boolean = form Is Nothing
            If ownForm Then form = New ApForm()
            Try
                Dim where As System.Drawing.Point = form.Init(formParams, Me, processor)
                If Not where.IsEmpty Then
                    form.StartPosition = FormStartPosition.Manual
                    form.Location = where
                End If
                If ownForm Then form.Text = dParams.GetValueString(ApConfigWork.K_Title, form.Text)
                processor.FillForm(form, ownForm)
                If Not form.BeforeDisplay(formParams) Then
                    result.Add(Nothing, "0")
                    result.Add(New ApError(ApConfigWork.ApErrors.apErrCancelled, ApError.DescriptionOf(ApConfigWork.ApErrors.apErrCancelled)), "1")
                    Return result
                End If
                form.bOk = False
                form.ShowDialog()
                form.BeforeUnload(formParams)
                If form.bOk Then
                    result.Add(processor.Result, "0")
                    result.Add(New ApError(ApConfigWork.ApErrors.apErrNone, ""), "1")
                Else
                    result.Add(Nothing, "0")
                    If processor.sErrMsg <> "" Then
                        result.Add(New ApError(ApConfigWork.ApErrors.apErrGetLayers, processor.sErrMsg), "1")
                    Else
                        result.Add(New ApError(ApConfigWork.ApErrors.apErrCancelled, ApError.DescriptionOf(ApConfigWork.ApErrors.apErrCancelled)), "1")
                    End If
                End If
            Finally
                If ownForm Then form.Dispose()
            End Try
            Return result
        End Function
    End Class

    ''' <summary>Helpers for text.</summary>
    Public Class ApUtilsSup
        ''' <summary>Splits s at the delimiter into parts (trimmed of nothing) and returns their count; "" gives 0.</summary>
        Public Function StringParser(ByVal s As String, ByVal sDelimiter As String, ByRef sParts As String()) As Integer
            If s Is Nothing OrElse s = "" Then
                sParts = New String() {""}
                Return 0
            End If
            sParts = s.Split(New String() {sDelimiter}, StringSplitOptions.None)
            Return sParts.Length
        End Function
    End Class

End Namespace
