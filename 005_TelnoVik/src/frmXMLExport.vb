' A Windows Forms dialog that exports a geodatabase to RAS files in one of two ways, chosen by a
' radio button when OK is clicked. Both ways run the same pipeline first. That pipeline writes a
' patched copy of the control file to the temp folder, lets the GISXDE exporter dump the
' geodatabase to an intermediate "…1.xml" file, and transforms that dump with an XSL file from the
' assembly folder. The New export stops at the transformed XML. The Classic export reads the
' transformed XML back and rewrites it as keyword-structured SDF text. Progress from both the
' exporter and the form goes through the AddMessage overloads into a grid and a status box.
Imports System.Windows.Forms
Imports System.IO
Imports System.Xml
Imports System.Data

Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.Config
Imports ESRI.APWR.GISXDE.Utils

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' The caller sets the map, document, application and help properties before showing the form. The
''' Classic export reads the map's spatial reference, and the tag-name lookup needs the document.
''' </summary>
Public Class frmXMLExport
    Public m_sHelpFileName As String
    Public m_sHelpTopic As String

    ''' <summary>
    ''' Classifies a configuration XML by its root content. Only GetXmlDataFormat produces these
    ''' values.
    ''' </summary>
    Private Enum DataFormatType
        Georas
        GxDE
        unknown
    End Enum
    Private m_DataFormat As DataFormatType = DataFormatType.unknown

    ''' <summary>
    ''' Set through FormDocument. When it is Nothing, GetXMLNodeByTagName returns Nothing without
    ''' searching.
    ''' </summary>
    Private pMxDoc As IMxDocument
    Private m_Map As IMap
    Private m_pApp As IApplication

    ''' <summary>
    ''' Configuration helper used for the initial config load, for writing the patched export
    ''' control file, and for the WinHelp and ShellExecute calls behind the Help button.
    ''' </summary>
    Private GeoRasNetConfig As GeoRasNetConfig
    ''' <summary>
    ''' Reset to False each time the form loads and exposed through the OK property. No export path
    ''' in this class sets it.
    ''' </summary>
    Private m_OK As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        ' The Load handler is attached by hand rather than with Handles. It runs after the config
        ' has been initialised.
        AddHandler Load, AddressOf frmXMLExport_Load
    End Sub

    ''' <summary>
    ''' The Classic export: the geometry the New export gathers (its RAS geometry XML and the exporter's
    ''' dump, made beside the file and removed afterwards) written as the RAS GIS import text (spatial data format)
    ''' to the file named in txtFileName: header (units of the map's coordinates, counts), stream
    ''' network (end points, then the reaches: IDs, end nodes, centre line), cross sections (river,
    ''' reach, station, node name, bank positions, reach lengths, n values, levee, ineffective and
    ''' blocked positions, cut line, and the surface line where the points carry elevations), then
    ''' bridges/culverts, inline and lateral structures, storage areas (polygon, elevation-volume)
    ''' and storage-area connections, each of these sections where there is something to write.
    ''' </summary>
    Private Function ExportRasData_Classic() As Boolean
        ' Trim keeps stray spaces typed around the path out of the directory and file names
        ' derived below.
        Dim sExportFile As String = Trim(txtFileName.Text)
        Dim sOutputDir As String = System.IO.Path.GetDirectoryName(sExportFile)
        ' For an export file "C:\out\river.sdf" the transformed XML becomes
        ' "C:\out\river_RAS.xml". The exporter then writes its raw dump as "river_RAS1.xml", and
        ' both files are deleted once the text file is written.
        Dim sXmlName As String = System.IO.Path.GetFileNameWithoutExtension(sExportFile) & "_RAS.xml"
        Dim sdllPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        ' The shared pipeline must succeed first, because every value written below is read from
        ' the XML it produces. It reports its own failures, so this only returns False.
        If Not ExportGDB2ESRIXML(sdllPath, sOutputDir, sXmlName) Then Return False

        Try
            Dim pDoc As New XmlDocument
            pDoc.Load(System.IO.Path.Combine(sOutputDir, sXmlName))
            ' The reach and cross-section lists are taken up front because their counts go into
            ' the header before either section is written.
            Dim pReaches As XmlNodeList = pDoc.SelectNodes("/GIS2RAS/StreamNetwork/Reach")
            Dim pSections As XmlNodeList = pDoc.SelectNodes("/GIS2RAS/CrossSections/CrossSection")
            ' Units as the map's projected coordinates are measured: feet give US customary units.
            Dim pPCS As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem = TryCast(m_Map.SpatialReference, ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem)
            Using sw As New StreamWriter(sExportFile, False)
                sw.WriteLine("BEGIN HEADER:")
                ' A unit named, for example, "Foot_US" or "Foot" gives US CUSTOMARY, while "Meter"
                ' gives METRIC. The test is a plain prefix match on the unit name.
                sw.WriteLine("  UNITS: " & If(pPCS IsNot Nothing AndAlso pPCS.CoordinateUnit.Name.StartsWith("Foot"), "US CUSTOMARY", "METRIC"))
                sw.WriteLine("  NUMBER OF REACHES: " & pReaches.Count)
                sw.WriteLine("  NUMBER OF CROSS-SECTIONS: " & pSections.Count)
                sw.WriteLine("END HEADER:")
                sw.WriteLine()
                sw.WriteLine("BEGIN STREAM NETWORK:")
                ' Each end point goes out as one line "x, y, z, nodeID". A missing attribute
                ' leaves an empty field between the commas.
                For Each pEnd As XmlElement In pDoc.SelectNodes("/GIS2RAS/StreamNetwork/EndPoint")
                    sw.WriteLine("  ENDPOINT: " & pEnd.GetAttribute("X") & ", " & pEnd.GetAttribute("Y") & ", " & pEnd.GetAttribute("Z") & ", " & pEnd.GetAttribute("NodeID"))
                Next
                For Each pReach As XmlElement In pReaches
                    sw.WriteLine("  REACH:")
                    sw.WriteLine("    STREAM ID: " & pReach.GetAttribute("StreamID"))
                    sw.WriteLine("    REACH ID: " & pReach.GetAttribute("ReachID"))
                    sw.WriteLine("    FROM POINT: " & pReach.GetAttribute("FromNode"))
                    sw.WriteLine("    TO POINT: " & pReach.GetAttribute("ToNode"))
                    sw.WriteLine("    CENTERLINE:")
                    ' Passing True writes Z for each centre-line point that has one, so a reach of
                    ' 2D points gives "x, y" lines.
                    WriteSDFPoints(sw, pReach.SelectNodes("CenterLine/Point"), True)
                    sw.WriteLine("  END:")
                Next
                sw.WriteLine("END STREAM NETWORK:")
                sw.WriteLine()
                sw.WriteLine("BEGIN CROSS-SECTIONS:")
                For Each pSection As XmlElement In pSections
                    ' Bank positions and reach lengths are optional child elements. When an
                    ' element is absent, its line is left out rather than written empty.
                    Dim pBanks As XmlElement = pSection.SelectSingleNode("BankPositions")
                    Dim pLengths As XmlElement = pSection.SelectSingleNode("ReachLengths")
                    sw.WriteLine("  CROSS-SECTION:")
                    ' Attributes that are empty or missing are skipped. A section with no NodeName
                    ' therefore has no NODE NAME line.
                    WriteSDFRecords(sw, pSection, "STREAM ID", "StreamID", "REACH ID", "ReachID", "STATION", "Station", "NODE NAME", "NodeName")
                    If Not pBanks Is Nothing Then sw.WriteLine("    BANK POSITIONS: " & pBanks.GetAttribute("LeftBank") & ", " & pBanks.GetAttribute("RightBank"))
                    If Not pLengths Is Nothing Then sw.WriteLine("    REACH LENGTHS: " & pLengths.GetAttribute("LeftOverbank") & ", " & pLengths.GetAttribute("Channel") & ", " & pLengths.GetAttribute("RightOverbank"))
                    ' Each of these blocks is written only when the section has rows, and without
                    ' an END line because the bEnd argument is False. For example, two NValue rows
                    ' give "NVALUES:" followed by lines such as "0, 0.035" and "0.4, 0.05".
                    WriteSDFRows(sw, "NVALUES", False, pSection.SelectNodes("NValues/NValue"), "Fraction", "N_Value")
                    WriteSDFRows(sw, "LEVEE POSITIONS", False, pSection.SelectNodes("LeveePositions/LeveePosition"), "Lev2DID", "Fraction", "Elevation")
                    WriteSDFRows(sw, "INEFFECTIVE POSITIONS", False, pSection.SelectNodes("IneffectivePositions/IneffectivePosition"), "IA2DID", "BegFrac", "EndFrac", "Elevation")
                    WriteSDFRows(sw, "BLOCKED POSITIONS", False, pSection.SelectNodes("BlockedPositions/BlockedPosition"), "BO2DID", "BegFrac", "EndFrac", "Elevation")
                    ' The cut line header is written even when the element has no CutLine points,
                    ' and the surface line follows only when the first cut-line point carries a Z.
                    WriteSDFLines(sw, pSection)
                    sw.WriteLine("  END:")
                Next
                sw.WriteLine("END CROSS-SECTIONS:")
                ' The three structure kinds share one writer. Each section is left out entirely
                ' when the XML holds none of that kind.
                WriteSDFStructures(sw, pDoc.SelectNodes("/GIS2RAS/Bridges/Bridge"), "BRIDGE/CULVERTS", "BRIDGE/CULVERT")
                WriteSDFStructures(sw, pDoc.SelectNodes("/GIS2RAS/InlineStructures/InlineStructure"), "INLINE STRUCTURES", "INLINE STRUCTURES")
                WriteSDFStructures(sw, pDoc.SelectNodes("/GIS2RAS/LateralStructures/LateralStructure"), "LATERAL STRUCTURES", "LATERAL STRUCTURES")
                Dim pAreas As XmlNodeList = pDoc.SelectNodes("/GIS2RAS/StorageAreas/StorageArea")
                ' The storage-area block, including its leading blank line, appears only when at
                ' least one storage area exists. Unlike the cross-section rows, its polygon and
                ' elevation-volume blocks close with "END:".
                If pAreas.Count > 0 Then
                    sw.WriteLine()
                    sw.WriteLine("BEGIN STORAGE AREAS:")
                    For Each pArea As XmlElement In pAreas
                        sw.WriteLine("  SA ID: " & pArea.GetAttribute("HydroID"))
                        WriteSDFRows(sw, "POLYGON", True, pArea.SelectNodes("Polygon/Point"), "X", "Y")
                        WriteSDFRows(sw, "ELEVATION-VOLUME", True, pArea.SelectNodes("ElevationVolume/Value"), "Elevation", "Volume")
                    Next
                    sw.WriteLine("END STORAGE AREAS:")
                End If
                Dim pConns As XmlNodeList = pDoc.SelectNodes("/GIS2RAS/SAConnections/SAConnection")
                ' Connections use the same record and line writers as structures, with their own
                ' attribute names (HydroID, USSA, DSSA).
                If pConns.Count > 0 Then
                    sw.WriteLine()
                    sw.WriteLine("BEGIN SA CONNECTIONS:")
                    For Each pConn As XmlElement In pConns
                        sw.WriteLine("  SA CONNECTION:")
                        WriteSDFRecords(sw, pConn, "SACONNID", "HydroID", "USSA", "USSA", "DSSA", "DSSA", "NODE NAME", "NodeName", "TOP WIDTH", "TopWidth")
                        WriteSDFLines(sw, pConn)
                        sw.WriteLine("  END:")
                    Next
                    sw.WriteLine("END SA CONNECTIONS:")
                End If
            End Using
            ' Both helper XML files are deleted only after the Using block has closed the text
            ' file. If anything above throws, control jumps to the Catch and the two XML files
            ' stay on disk.
            File.Delete(System.IO.Path.Combine(sOutputDir, sXmlName))
            File.Delete(System.IO.Path.Combine(sOutputDir, System.IO.Path.GetFileNameWithoutExtension(sXmlName) & "1.xml"))
            AddMessage("RAS GIS import file created: " & sExportFile)
            Return True
        Catch ex As Exception
            MsgBox("Failed to create RAS GIS import file!" & vbLf & ex.Message, vbOKOnly, "TelnoVik")
            AddMessage("Failed to create RAS GIS import file! " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One section of structures (bridges/culverts, inline or lateral structures), where there are
    ''' any: each with its river, reach, station, node name, distance to the upstream cross section,
    ''' top width, cut line and surface line.
    ''' </summary>
    Private Sub WriteSDFStructures(ByVal sw As StreamWriter, ByVal pItems As XmlNodeList, ByVal sSection As String, ByVal sItem As String)
        ' An empty list writes nothing, not even the blank separator line, so the text has no
        ' empty BEGIN/END pairs.
        If pItems.Count = 0 Then Return
        sw.WriteLine()
        sw.WriteLine("BEGIN " & sSection & ":")
        For Each pItem As XmlElement In pItems
            sw.WriteLine("  " & sItem & ":")
            ' Structures read their river, reach and station from RiverCode, ReachCode and
            ' ProfileM, not from the StreamID, ReachID and Station attributes used by cross
            ' sections.
            WriteSDFRecords(sw, pItem, "STREAM ID", "RiverCode", "REACH ID", "ReachCode", "STATION", "ProfileM", "NODE NAME", "NodeName", "US DISTANCE", "USDistance", "TOP WIDTH", "TopWidth")
            WriteSDFLines(sw, pItem)
            sw.WriteLine("  END:")
        Next
        sw.WriteLine("END " & sSection & ":")
    End Sub

    ''' <summary>
    ''' "KEYWORD: value" for each pair of keyword and attribute, where the element has a value.
    ''' </summary>
    Private Sub WriteSDFRecords(ByVal sw As StreamWriter, ByVal pItem As XmlElement, ByVal ParamArray sPairs() As String)
        ' The arguments after pItem alternate output keyword and attribute name, so the list is
        ' read two at a time. The keyword sits at i and the attribute at i + 1, which means the
        ' count must be even.
        For i As Integer = 0 To sPairs.Length - 1 Step 2
            ' GetAttribute returns an empty string for a missing attribute, so missing and empty
            ' values are treated alike and both are skipped.
            If pItem.GetAttribute(sPairs(i + 1)) <> "" Then sw.WriteLine("    " & sPairs(i) & ": " & pItem.GetAttribute(sPairs(i + 1)))
        Next
    End Sub

    ''' <summary>
    ''' The keyword and a line of the attributes' values per row, closed by "END:" where bEnd is set;
    ''' nothing when there are no rows.
    ''' </summary>
    Private Sub WriteSDFRows(ByVal sw As StreamWriter, ByVal sKeyword As String, ByVal bEnd As Boolean, ByVal pRows As XmlNodeList, ByVal ParamArray sAttributes() As String)
        ' With no rows, even the keyword line is left out.
        If pRows.Count = 0 Then Return
        sw.WriteLine("    " & sKeyword & ":")
        For Each pRow As XmlElement In pRows
            ' One line per row, with the values in the order the attribute names were passed. A
            ' row missing an attribute writes an empty field, as in "0.2, , 101.5".
            sw.WriteLine("      " & String.Join(", ", sAttributes.Select(Function(a) pRow.GetAttribute(a))))
        Next
        ' Only the storage-area blocks pass True. The cross-section blocks rely on the section's
        ' own closing "END:".
        If bEnd Then sw.WriteLine("    END:")
    End Sub

    ''' <summary>
    ''' The cut line of the element's CutLine points, and the surface line where they carry elevations.
    ''' </summary>
    Private Sub WriteSDFLines(ByVal sw As StreamWriter, ByVal pItem As XmlElement)
        ' Only direct CutLine/Point children of the element are read, in document order.
        Dim pPoints As XmlNodeList = pItem.SelectNodes("CutLine/Point")
        sw.WriteLine("    CUT LINE:")
        WriteSDFPoints(sw, pPoints, False)
        ' Only the first point decides whether a surface line is written. Each later point still
        ' gets its Z only if it has one, through WriteSDFPoints.
        If pPoints.Count > 0 AndAlso CType(pPoints(0), XmlElement).HasAttribute("Z") Then
            sw.WriteLine("    SURFACE LINE:")
            WriteSDFPoints(sw, pPoints, True)
        End If
    End Sub

    ''' <summary>
    ''' One "x, y" (or "x, y, z" where the point carries Z and bZ is set) line per point.
    ''' </summary>
    Private Sub WriteSDFPoints(ByVal sw As StreamWriter, ByVal pPoints As XmlNodeList, ByVal bZ As Boolean)
        ' Each point's coordinates are written as stored in the XML, with no reformatting.
        For Each pPoint As XmlElement In pPoints
            Dim sLine As String = "      " & pPoint.GetAttribute("X") & ", " & pPoint.GetAttribute("Y")
            ' Both conditions must hold. The cut line passes False, so it is always written as 2D
            ' even when the points carry Z.
            If bZ AndAlso pPoint.HasAttribute("Z") Then sLine = sLine & ", " & pPoint.GetAttribute("Z")
            sw.WriteLine(sLine)
        Next
    End Sub

    ''' <summary>
    ''' The New export: the geodatabase goes through ExportGDB2ESRIXML to the file named in
    ''' txtFileName, with the control file and transform read from this assembly's folder.
    ''' </summary>
    Private Function ExportRasData_Updated() As Boolean
        ' Unlike the Classic export, the user's file itself receives the transformed XML, and no
        ' text file is produced.
        Dim sExportFile As String = Trim(txtFileName.Text)
        Dim sdllPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        ' The exporter's raw dump is written beside the output under the name with its last four
        ' characters replaced by "1.xml". It is not deleted on this path.
        Return ExportGDB2ESRIXML(sdllPath, System.IO.Path.GetDirectoryName(sExportFile), System.IO.Path.GetFileName(sExportFile))
    End Function

    Private Sub frmXMLExport_Load(ByVal sender As Object, ByVal e As EventArgs)
        ' Each time the form loads, the reported OK state starts out False.
        m_OK = False
        Me.Icon = MiscUtil.GetRASIcon()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        ' CenterParent applies only when the form is shown with an owner.
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    End Sub

    ''' <summary>
    ''' The next generation of RAS SDF export 
    ''' </summary>
    ''' <param name="sdllPath">Assembly path to read NewRasControl.xml control file and Xsl 
    ''' transformation template</param>
    ''' <param name="sOutputDir">Output directory for exported RAS SDF XML file</param>
    ''' <param name="sExportXml">Output file name for RAS SDF XML file.</param>
    ''' <returns>Return true if successfully exported RAS XML file, otherwise, return False</returns>
    ''' <remarks></remarks>
    Private Function ExportGDB2ESRIXML(ByVal sdllPath As String, ByVal sOutputDir As String _
                , ByVal sExportXml As String) As Boolean
        ' These are declared outside the Try so that the Finally can delete the temp files on any
        ' exit path.
        Dim sError As String = Nothing
        Dim _TempFile As String = Nothing
        Dim _UpdatedControlFile As String = Nothing

        Try
            Dim _XDECaption As String = "Export RAS Data"
            ' This config node name is substituted into the copy of the control file. The same
            ' call builds the XPath in GetXMLNodeByTagName.
            Dim _ConfigNodeName As String = ApConfig.ConfigNodeName("")

            Dim _ControlFilePath As String = _
                System.IO.Path.Combine(sdllPath, "NewRasControl.xml")

            'Check require control file
            If Not File.Exists(_ControlFilePath) Then
                MsgBox(_ControlFilePath & " does not exist!", vbOKOnly, _XDECaption)
                Return False
            End If

            '(1) create GDB exporter
            Dim _gdxde As New GXDE
            Dim _exporter As Exporter.GDEExporter = _gdxde.newGDEExporter
            ' Each change to the exporter's message collection is mirrored into the grid as it
            ' happens (see Messages_Changed).
            AddHandler _exporter.Messages.Changed, AddressOf Messages_Changed
            AddMessage("Export control file: " & _ControlFilePath)

            'Create a duplicate control file with the ConfigNode name substituted
            _TempFile = System.IO.Path.GetTempFileName
            _UpdatedControlFile = _
                System.IO.Path.Combine(System.IO.Path.GetTempPath(), _
                    System.IO.Path.GetFileNameWithoutExtension(_TempFile) _
                    & ".xml")
            AddMessage("Updated control file: " & _UpdatedControlFile)

            ' The patched control file is written to the temp path, and the file shipped in the
            ' assembly folder is left unchanged. A False return ends the export before the
            ' exporter is configured.
            If Not GeoRasNetConfig.UpdateExportControlConfig(_ControlFilePath, _
                                            _UpdatedControlFile, _ConfigNodeName, _
                                            sError, GxDEMsgsDGV) Then
                AddMessage("Failed to update control file at " & _UpdatedControlFile)
                MsgBox("Failed to update control file!" & vbLf & _ControlFilePath, _
                        vbOKOnly, _XDECaption)
                Return False
            End If
            AddMessage("Updated control file created: " & _UpdatedControlFile)

            '(2) set GDB exporter control file
            _exporter.LoadConfigurationPath(_UpdatedControlFile)
            AddMessage("Updated control file loaded to exporter: " & _UpdatedControlFile)

            '(3) invoke GDB to XML export
            Dim _IntermediateXmlFile As String = _
                IO.Path.Combine(sOutputDir, _
                sExportXml.Substring(0, sExportXml.Length - 4) & "1.xml")
            ' Any dump left from an earlier run is removed before a new one is written.
            If System.IO.File.Exists(_IntermediateXmlFile) Then
                System.IO.File.Delete(_IntermediateXmlFile)
            End If

            AddMessage("Intermediate XML file name is: " & _IntermediateXmlFile)

            '(3.3) export GDB to ESRI XML
            Dim _bExportSucceed As Boolean
            Dim _exportStream As System.IO.FileStream = Nothing
            ' The stream is opened without sharing so that nothing else touches the dump while the
            ' exporter writes it.
            _exportStream = New FileStream(_IntermediateXmlFile, FileMode.Create _
                                           , FileAccess.ReadWrite, FileShare.None)

            Try
                AddMessage("Creating export workspace")
                ' The export workspaces are prepared before the export, which writes through them.
                GxDEWSExportUtil.PrepareGxdeWorkspaces(_exporter.GDEWSExports)
                AddMessage("Export workspace created")

                _bExportSucceed = _exporter.Export(_exportStream)
            Finally
                ' The stream is closed even if the export throws, so the XSL step below can open
                ' the dump file.
                _exportStream.Close()
            End Try

            ' On failure, each exporter message of the message, warning or error type is shown in
            ' its own message box, one after another, before returning False.
            If Not _bExportSucceed Then
                With _exporter.Messages
                    Dim Msg As GISXDE.Message.GDEMsg
                    Dim i As Integer
                    For i = 0 To .Count - 1
                        Msg = .Item(i)
                        If Msg.Type = GISXDE.Message.GDEMessageType.gdemtMessage Then
                            MsgBox(Msg.Message, vbOKOnly, _XDECaption)
                        ElseIf Msg.Type = GISXDE.Message.GDEMessageType.gdemtWarning Then
                            MsgBox(Msg.Message, vbOKOnly, _XDECaption)
                        ElseIf Msg.Type = GISXDE.Message.GDEMessageType.gdemtError Then
                            MsgBox(Msg.Message, vbOKOnly, _XDECaption)
                        End If
                    Next
                End With
                Return False
            End If

            '(3.4) Invoke Xsl translation from ESRI XML to Old Ras XML
            'Invoke Xsl conversion to field renaming transformation
            Dim _XslFile1 As String = "NewDump2OldDump.xsl"
            _XslFile1 = System.IO.Path.Combine(sdllPath, _XslFile1)

            If Not System.IO.File.Exists(_XslFile1) Then
                MsgBox("Failed to find transform file at:" & vbLf & _
                        _XslFile1, vbOKOnly, "TelnoVik")
                AddMessage("Failed to find transform file at: " & _XslFile1)
                Return False
            End If

            'Output file
            Dim _IntermediateRasOutputXml As String = Path.Combine(sOutputDir, sExportXml)
            If System.IO.File.Exists(_IntermediateRasOutputXml) Then
                System.IO.File.Delete(_IntermediateRasOutputXml)
            End If

            ' The transform reads the raw dump and writes the transformed XML that the Classic
            ' export parses.
            _exporter.Transform(_XslFile1, _IntermediateXmlFile, _IntermediateRasOutputXml)
            AddMessage("Intermediate XML created : " & _IntermediateRasOutputXml)

            If Not System.IO.File.Exists(_IntermediateRasOutputXml) Then
                MsgBox("Failed to create intermediate RAS XML file!", vbOKOnly, "TelnoVik")
                Return False
            End If

            Return True
        Catch ex As Exception
            MsgBox("Failed to create intermediate ESRI XML file!" + ex.Message, vbOKOnly, "TelnoVik")
            AddMessage("Failed to create intermediate ESRI XML file! " + ex.Message)
            Return False
        Finally
            ' File.Delete does not throw for a file that does not exist. These deletes therefore
            ' also run safely when the failure came before the patched file was written.
            If _TempFile IsNot Nothing Then File.Delete(_TempFile)
            If _UpdatedControlFile IsNot Nothing Then File.Delete(_UpdatedControlFile)
        End Try
    End Function

    ''' <summary>
    ''' Returns Georas when the root element is RAS2GIS, GxDE when a WorkspaceDefinition element
    ''' appears anywhere, and unknown otherwise. The Georas check runs first.
    ''' </summary>
    Private Function GetXmlDataFormat(ByVal XmlUri As String) As DataFormatType
        Try
            Dim xmlDoc As New Xml.XPath.XPathDocument(System.Xml.XmlReader.Create(XmlUri))
            Dim xmlNavigator As Xml.XPath.XPathNavigator
            Dim xmlNodeIterator As Xml.XPath.XPathNodeIterator
            Dim xmlExpression As Xml.XPath.XPathExpression
            xmlNavigator = xmlDoc.CreateNavigator()
            ' An absolute path, so it matches only a RAS2GIS root element and not a nested one.
            xmlExpression = xmlNavigator.Compile("/RAS2GIS")
            xmlNodeIterator = xmlNavigator.Select(xmlExpression)
            If xmlNodeIterator.MoveNext Then
                Return DataFormatType.Georas
            Else
                ' The "//" descendant search looks at the whole document, so a WorkspaceDefinition
                ' at any depth qualifies.
                xmlExpression = xmlNavigator.Compile("//WorkspaceDefinition")
                xmlNodeIterator = xmlNavigator.Select(xmlExpression)
                If xmlNodeIterator.MoveNext Then
                    Return DataFormatType.GxDE
                Else
                    Return DataFormatType.unknown
                End If
            End If
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.ToString, "Wrong RAS Configuration XML!")
            Return DataFormatType.unknown
        End Try
    End Function

    ''' <summary>
    ''' Runs for each message change the exporter raises during the export. It forwards the changed
    ''' item to the GDEMsg overload of AddMessage.
    ''' </summary>
    Private Sub Messages_Changed(ByVal sender As Object, ByVal e As GISXDE.Message.GDEMsgChangeEventArgs)

        Dim _Msg As GISXDE.Message.GDEMsg = e.ChangedItem

        'Add this message to msg table
        AddMessage(_Msg)
        ' The export runs inside the OK click handler. DoEvents lets pending window messages be
        ' processed so that the grid and status box repaint during a long export.
        Application.DoEvents()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a row of time, message type and text to the grid, and also shows the text in the status
    ''' box.
    ''' </summary>
    Private Sub AddMessage(ByVal Msg As GISXDE.Message.GDEMsg)
        Dim Row As New DataGridViewRow
        Dim Cell As New DataGridViewTextBoxCell
        Cell.Value = Now.ToShortTimeString()
        Row.Cells.Add(Cell)
        Cell = New DataGridViewTextBoxCell
        Cell.Value = Msg.Type.ToString
        Row.Cells.Add(Cell)
        Cell = New DataGridViewTextBoxCell
        Cell.Value = Msg.Message
        Row.Cells.Add(Cell)
        GxDEMsgsDGV.Rows.Add(Row)
        Dim index As Integer
        ' This scrolls so that the first visible row sits five rows above the new one, which keeps
        ' recent history in view. For row 8 the grid shows from row 3; for rows 0 to 5 the new row
        ' itself is scrolled to the top.
        If Row.Index > 5 Then
            index = Row.Index - 5
        Else
            index = Row.Index
        End If
        GxDEMsgsDGV.FirstDisplayedScrollingRowIndex = index
        ' Update forces an immediate repaint, because the export keeps the UI thread busy.
        GxDEMsgsDGV.Update()

        statusTxt.Text = Msg.Message
        statusTxt.Update()
    End Sub

    ''' <summary>
    ''' For the form's own progress text, which has no exporter message type. It scrolls and
    ''' repaints the same way as the GDEMsg overload.
    ''' </summary>
    Private Sub AddMessage(ByVal Msg As String)
        Dim Row As New DataGridViewRow
        Dim Cell As New DataGridViewTextBoxCell
        Cell.Value = Now.ToShortTimeString()
        Row.Cells.Add(Cell)
        Cell = New DataGridViewTextBoxCell
        ' A fixed type label is used for all of the form's own messages.
        Cell.Value = "Informative"
        Row.Cells.Add(Cell)
        Cell = New DataGridViewTextBoxCell
        Cell.Value = Msg
        Row.Cells.Add(Cell)
        GxDEMsgsDGV.Rows.Add(Row)
        Dim index As Integer
        If Row.Index > 5 Then
            index = Row.Index - 5
        Else
            index = Row.Index
        End If
        GxDEMsgsDGV.FirstDisplayedScrollingRowIndex = index
        GxDEMsgsDGV.Update()

        statusTxt.Text = Msg
        statusTxt.Update()
    End Sub

    ''' <summary>
    ''' Searches the ApLayer entries configured for the focused map view and returns the first whose
    ''' TagName attribute matches sTagName, ignoring case. It returns Nothing when there is no
    ''' match, no document, or an error.
    ''' </summary>
    Public Function GetXMLNodeByTagName(ByVal oXMLDom As XmlDocument, ByVal sTagName As String) As XmlNode
        ' Any error, including an ApLayer node without a TagName attribute, jumps to the label
        ' that returns Nothing and ends the search.
        On Error GoTo L0
        GetXMLNodeByTagName = Nothing
        Dim oNodeList As XmlNodeList
        Dim oNode As XmlNode

        Dim sTagNameLocal As String
        Dim sXPath As String
        Dim sFocusedMapViewName As String

        Dim sMapViewsXPath As String

        If pMxDoc Is Nothing Then
            Return Nothing
        End If

        ' The XPath is built from the focused map's element name, so the search covers only that
        ' view's layers.
        sFocusedMapViewName = ApConfigWork.pApProgMgr.GetElementName(pMxDoc.FocusMap)

        ' For config node "Ap" and view "Main", the path would be
        ' "//FrameworkConfig/Ap/MapViews/Main/ApLayers/ApLayer".
        sMapViewsXPath = "//FrameworkConfig/" & ApConfig.ConfigNodeName("") & "/MapViews/" & sFocusedMapViewName & "/ApLayers/ApLayer"

        If Trim(sMapViewsXPath) <> "" Then
            sXPath = sMapViewsXPath
            ' A trailing "/" is trimmed from the path before SelectNodes runs.
            sXPath = IIf(MiscUtil.Right(sXPath, 1) = "/", _
                                    MiscUtil.Left(sXPath, Len(sXPath) - 1), _
                                    sXPath)
        Else
            Exit Function
        End If


        oNodeList = oXMLDom.SelectNodes(sXPath)

        If Not oNodeList Is Nothing Then
            For Each oNode In oNodeList
                'Get the Tag Name value
                sTagNameLocal = UCase(oNode.Attributes.GetNamedItem("TagName").InnerText)
                If UCase(sTagNameLocal) = UCase(sTagName) Then
                    GetXMLNodeByTagName = oNode
                    Exit For
                End If
            Next
        End If
        Exit Function
' This is reached only through On Error.
L0:
        Return Nothing
    End Function
    ''' <summary>
    ''' Each call returns a new, empty XmlDocument.
    ''' </summary>
    Private Function CreateDOM() As XmlDocument
        Dim oXMLDom As New XmlDocument
        Return oXMLDom
    End Function
    Private Function CreateDOMNet() As XmlDocument
        Dim oXMLDom As New XmlDocument
        Return oXMLDom
    End Function
    ''' <summary>
    ''' The ArcMap application handed in by the caller. It is only stored and returned here.
    ''' </summary>
    Public Property FormApplication() As IApplication
        Get
            Return Me.m_pApp
        End Get
        Set(ByVal app As IApplication)
            Me.m_pApp = app
        End Set
    End Property

    ''' <summary>
    ''' The map document that GetXMLNodeByTagName uses to find the focused map.
    ''' </summary>
    Public Property FormDocument() As IMxDocument
        Get
            FormDocument = pMxDoc
        End Get
        Set(ByVal Value As IMxDocument)
            pMxDoc = Value
        End Set
    End Property

    ''' <summary>
    ''' The map whose projected coordinate unit sets UNITS in the Classic export. It must be set
    ''' before that export runs.
    ''' </summary>
    Public Property FormMap() As IMap
        Get
            FormMap = m_Map
        End Get
        Set(ByVal Value As IMap)
            m_Map = Value
        End Set
    End Property
    ''' <summary>
    ''' A path containing ".HLP" opens WinHelp on the topic, any other path is opened with
    ''' ShellExecute, and an empty path makes Help show the topic text instead.
    ''' </summary>
    Public Property FormHelpFile() As String
        Get
            FormHelpFile = m_sHelpFileName

        End Get
        Set(ByVal Value As String)
            m_sHelpFileName = Value
        End Set
    End Property

    Public Property FormHelpTopic() As String
        Get
            FormHelpTopic = m_sHelpTopic

        End Get
        Set(ByVal Value As String)
            m_sHelpTopic = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the state that Load resets to False. Callers can also set it.
    ''' </summary>
    Public Property OK() As Boolean
        Get
            OK = m_OK

        End Get
        Set(ByVal Value As Boolean)
            m_OK = Value
        End Set
    End Property
    ''' <summary>
    ''' The chosen path is only copied into the text box. Both exports read it from there when OK is
    ''' clicked.
    ''' </summary>
    Private Sub cmdFileLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFileLocation.Click
        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            txtFileName.Text = SaveFileDialog1.FileName
        End If

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If m_sHelpFileName <> "" Then
                ' The extension test is a case-insensitive substring search, so ".hlp" anywhere in
                ' the path selects WinHelp with a partial-key search on the topic.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    Call GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    Dim RetVal As Integer
                    RetVal = GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                ' With no help file configured, the topic string itself is shown as the help.
                MsgBox(Me.m_sHelpTopic)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs one export of the chosen kind and reports the outcome in the status box. Each export
    ''' routine already shows its own error dialogs.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim bExportflag As Boolean

        Try

            ' OK is disabled to block a second click during the export. It is re-enabled only when
            ' the name check fails, so after an export the user can only close the form.
            cmdOK.Enabled = False

            ' Only emptiness is checked here. A name made only of spaces passes, and the exports
            ' then work with the trimmed, empty path.
            If txtFileName.Text.Length = 0 Then
                MsgBox("Enter a name", vbOKOnly, "TelnoVik")
                cmdOK.Enabled = True
                Exit Sub
            End If
            bExportflag = False
            cmdCancel.Enabled = False
            ' The Classic radio button selects the SDF text output, and any other choice takes the
            ' New XML-only export.
            If radClassic.Checked Then
                bExportflag = ExportRasData_Classic()
            Else
                bExportflag = ExportRasData_Updated()
            End If
            ' The status text reflects only the Boolean returned by the export. Detailed errors
            ' were already shown by the export routine.
            If bExportflag Then
                statusTxt.Text = "Geodatabase exported to RAS SDF file!"
                statusTxt.Update()

            Else
                statusTxt.Text = "Failed to export geodatabase to RAS SDF file!"
                statusTxt.Update()

            End If

        Catch ex As Exception
            statusTxt.Text = "Failed to export geodatabase to RAS SDF file!"
            statusTxt.Update()
            MsgBox("Failed to export geodatabase to RAS SDF file!" & vbLf & ex.Message, vbOKOnly, "TelnoVik")
            Exit Sub

        Finally
            cmdCancel.Enabled = True
            cmdCancel.Text = "Close"
        End Try


    End Sub

    ''' <summary>
    ''' Dispose releases the form and its controls, which closes the dialog.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dispose()


    End Sub
End Class
