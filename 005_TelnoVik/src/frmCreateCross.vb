' Dialog for creating cross sections in ArcMap: the user picks input layers, an interval and a
' width, and confirms or cancels. Picking a layer in either combo box looks the layer up by name
' in the focus map and shows its coordinate unit beside the matching text box. OK first checks the
' output names, then hands the form to the input processor, and hides the form only when that
' returns 0. Init must run first to attach the processor and read the help and title settings, and
' GetApp must be set before any combo selection, since both handlers read the document from it.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports MiscFunc = ESRI.APWR.GISXDE.MiscFunc

Public Class frmCreateCross
    Inherits ApForm

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Private m_sHelpTopic As String, m_sHelpFileName As String
    ''' <summary>
    ''' Shared by FormCancelled and UserCancelled, so setting either property changes the other.
    ''' </summary>
    Private m_bCancelled As Boolean 'user cancelled
    Private m_cApLayers As ApLayers 'input layer collection

    Private m_pMap As IMap
    Private m_pApp As IApplication

    ''' <summary>
    ''' Set True at the start of every OK click, even when validation then fails, so it only records
    ''' that OK was pressed.
    ''' </summary>
    Private m_bOK As Boolean

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Try
            ' Clears the processor's error message so a cancelled run leaves no stale error
            ' behind.
            pProcessor.sErrMsg = ""

            bOk = False
            Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean

    End Function
    Public Property FormOK() As Boolean
        Set(ByVal Value As Boolean)
            m_bOK = Value
        End Set
        Get
            Return m_bOK
        End Get
    End Property

    Private Sub ApUserForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ' These settings are applied when the form loads, after Init; the fixed caption here
        ' replaces any title that Init set if Init ran before the first show.
        Icon = MiscUtil.GetRASIcon()
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        txtInter.Text = ""
        txtWidth.Text = ""
        Text = "Create Cross Sections"

    End Sub

    ''' <summary>
    ''' Accepts every parameter set unconditionally, so display is never blocked here.
    ''' </summary>
    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean

        Return True

    End Function

    Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs) Handles cmdOK.Click
        Dim lStartTime As Long = Now.Ticks
        Dim ierror As Integer, bNamesOK As Boolean
        m_bOK = True
        Try
            ' If the output names are rejected, the click ends with the form still visible, so the
            ' user can correct the names and press OK again.
            bNamesOK = pProcessor.OutputNamesOK(TxtOutputs)
            If bNamesOK = False Then
                Exit Sub
            End If
            ' The whole form is passed in so the processor can read the chosen layers and text box
            ' values itself; a return of 0 means success, and any other value keeps the dialog
            ' open.
            ierror = pProcessor.InputProcessor(Me)

            If (ierror = 0) Then
                bOk = True
                Hide()

            Else
                bOk = False
                Exit Sub
            End If


        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try


    End Sub

    Public Property FormHelpFile() As String
        Set(ByVal Value As String)
            m_sHelpFileName = Value
        End Set
        Get
            Return m_sHelpFileName
        End Get
    End Property

    Public Property FormHelpTopic() As String
        Set(ByVal Value As String)
            m_sHelpTopic = Value
        End Set
        Get
            Return m_sHelpTopic
        End Get
    End Property
    Public Property FormCancelled() As Boolean
        Set(ByVal Value As Boolean)
            m_bCancelled = Value
        End Set
        Get
            Return m_bCancelled
        End Get
    End Property

    Private Sub cmdHelp_Click(sender As System.Object, e As System.EventArgs) Handles cmdHelp.Click
        Try

            ' Any path containing ".HLP", in any letter case, is opened as WinHelp with the topic
            ' as a partial keyword; any other file is handed to the shell to open. Without a help
            ' file, the topic text itself is shown in a message box.
            If m_sHelpFileName <> "" Then
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64()), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64()), "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If

        Catch ex As Exception

        End Try
    End Sub
    'properties
    Public Property UserCancelled() As Boolean
        Get
            Return m_bCancelled
        End Get
        Set(ByVal Value As Boolean)
            m_bCancelled = Value
        End Set
    End Property

    Public Property LayerCollection() As ApLayers
        Set(ByVal Value As ApLayers)
            m_cApLayers = Value
        End Set
        Get
            Return m_cApLayers
        End Get
    End Property
    Public Property GetApp() As IApplication
        Get
            Return m_pApp
        End Get
        Set(ByVal Value As IApplication)
            m_pApp = Value
        End Set
    End Property
    'Pass the input layer name, then return the ILayer of the input layer
    Public Function GetLayerFromMapByName(ByVal pMap As IMap, ByRef LayerName As String, Optional ByVal bCaseSensitive As Boolean = False) As ILayer
        ' Returns the first top-level map layer whose name matches, or Nothing when none does.
        ' Because LayerName is ByRef, the caller's variable is upper-cased when the search is
        ' case-insensitive: a local "Rivers" comes back as "RIVERS".
        Dim lIndex As Integer
        Dim pLayer As ILayer
        Dim pTempLayer As ILayer = Nothing
        Dim sNewLayerName As String
        Dim pMapLayers As IEnumLayer
        If bCaseSensitive = False Then LayerName = UCase(LayerName) 'convert to UPPER CASE
        ' Only layers reached through the map's Layer index are compared, so layers inside group
        ' layers are not searched.
        For lIndex = 0 To pMap.LayerCount - 1
            pLayer = pMap.Layer(lIndex)
            sNewLayerName = pLayer.Name
            If bCaseSensitive = False Then
                sNewLayerName = UCase(sNewLayerName)
            End If
            ' With duplicate names, Exit For keeps the lowest index.
            If sNewLayerName = LayerName Then
                pTempLayer = pLayer
                Exit For
            End If
        Next lIndex
        GetLayerFromMapByName = pTempLayer
        pTempLayer = Nothing
        pLayer = Nothing
    End Function
    ''' <summary>
    ''' Maps an ArcObjects unit name to a display label, for example "Foot_US" gives "Feet (US)". An
    ''' unlisted name such as "Millimeter" matches no Case and reaches Exit Function without a
    ''' return value, so the result is Nothing. VB treats that as equal to "", so the callers'
    ''' empty-string test catches it and they fall back to the raw unit name.
    ''' </summary>
    Private Function GetFriendlyUnitNames(ByVal sUnit As String) As String

        On Error GoTo GetUnitError

        Select Case sUnit
            Case "Meter" : Return "Meters"
            Case "Foot" : Return "Feet (SI)"
            Case "Foot_US" : Return "Feet (US)"
            Case "Foot_Clarke" : Return "Feet (Clarke)"
            Case "Fathom" : Return "Fathoms"
            Case "Nautical_Mile" : Return "Nautical Miles"
            Case "Meter_German" : Return "Meters (German) "
            Case "Chain_US" : Return "Chains (US)"
            Case "Link_US" : Return "Links (US)"
            Case "Mile_US" : Return "Miles (US)"
            Case "Kilometer" : Return "Kilometers"
            Case "Yard_Clarke" : Return "Yards (Clarke)"
            Case "Chain_Clarke" : Return "Chains (Clarke)"
            Case "Link_Clarke" : Return "Links (Clarke)"
            Case "Yard_Sears" : Return "Yards (Sears)"
            Case "Foot_Sears" : Return "Feet (Sears)"
            Case "Chain_Sears" : Return "Chains (Sears)"
            Case "Link_Sears" : Return "Links (Sears)"
            Case "Yard_Benoit_1895_A" : Return "Yards (Benoit 1895A)"
            Case "Foot_Benoit_1895_A" : Return "Feet (Benoit 1895A)"
            Case "Chain_Benoit_1895_A" : Return "Chains (Benoit 1895A)"
            Case "Link_Benoit_1895_A" : Return "Links (Benoit 1895A)"
            Case "Yard_Benoit_1895_B" : Return "Yards (Benoit 1895B)"
            Case "Foot_Benoit_1895_B" : Return "Feet (Benoit 1895B) "
            Case "Chain_Benoit_1895_B" : Return "Chains (Benoit 1895B)"
            Case "Link_Benoit_1895_B" : Return "Links (Benoit 1895B)"
            Case "Foot_1865" : Return "Feet (1865)"
            Case "Foot_Indian" : Return "Feet (Indian)"
            Case "Foot_Indian_1937" : Return "Feet (Indian Adj. 1937)"
            Case "Foot_Indian_1962" : Return "Feet (Indian Adj. 1962)"
            Case "Foot_Indian_1975" : Return "Feet (Indian Adj. 1975)"
            Case "Yard_Indian" : Return "Yards (Indian)"
            Case "Yard_Indian_1937" : Return "Yards (Indian Adj. 1937)"
            Case "Yard_Indian_1962" : Return "Yards (Indian Adj. 1962)"
            Case "Yard_Indian_1975" : Return "Yards (Indian Adj. 1975)"
            Case "Statute_Mile" : Return "Miles (Statute)"
            Case "Foot_Gold_Coast" : Return "Feet (Gold Coast)"
            Case "Radian" : Return "Radians"
            Case "Degree" : Return "Decimal Degrees"
            Case "Minute" : Return "Minutes"
            Case "Second" : Return "Seconds"
            Case "Grad" : Return "Grads"
            Case "Gon" : Return "Gons"
            Case "Microradian" : Return "Microradians"
            Case "Minute_Centesimal" : Return "Centesimal Minutes"
            Case "Second_Centesimal" : Return "Centesimal Seconds"
            Case "Mil_6400" : Return "Mil (1/6400 circle)"
        End Select
        Exit Function

GetUnitError:
        Return ""
    End Function

    Private Sub cboApInput2_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboApInput2.SelectedIndexChanged
        ' Assigning the found ILayer to an IFeatureLayer throws when the layer is not a feature
        ' layer; the empty Catch below absorbs that and leaves the label unchanged.
        Dim pLayer As IFeatureLayer
        Dim pFeatCls As IFeatureClass
        Dim pSpatRef2 As ISpatialReference2
        Dim pGeoDs As IGeoDataset
        Dim pGCS As IGeographicCoordinateSystem
        Dim pPCS As IProjectedCoordinateSystem
        Dim pUnknown As IUnknownCoordinateSystem
        Try
            Dim LayerNm As String
            Dim pMxDoc As IMxDocument
            ' The focus map is fetched again on each selection, so a change of active data frame
            ' is picked up.
            pMxDoc = m_pApp.Document
            m_pMap = pMxDoc.FocusMap

            LayerNm = cboApInput2.Text
            ' LayerNm is a local copy, so the upper-casing done by the lookup does not change the
            ' combo box text.
            pLayer = GetLayerFromMapByName(m_pMap, LayerNm)

            ' When no layer matches, the label keeps whatever it showed for the previous choice.
            If Not pLayer Is Nothing Then
                If pLayer.Valid Then
                    pFeatCls = pLayer.FeatureClass

                    pGeoDs = pFeatCls

                    pSpatRef2 = pGeoDs.SpatialReference

                    Dim sUnitNm As String = ""

                    ' Geographic and projected references are tested separately because each
                    ' exposes its unit through its own interface; any other kind of reference,
                    ' such as an unknown coordinate system, blanks the label.
                    If TypeOf pSpatRef2 Is IGeographicCoordinateSystem Then
                        pGCS = pSpatRef2

                        sUnitNm = GetFriendlyUnitNames(pGCS.CoordinateUnit.Name)

                        If sUnitNm = "" Then
                            sUnitNm = pGCS.CoordinateUnit.Name
                        End If

                        ' The layer picked in the second combo drives the unit label for the
                        ' interval.
                        Me.lblInterval.Text = sUnitNm
                    ElseIf TypeOf pSpatRef2 Is IProjectedCoordinateSystem Then
                        pPCS = pSpatRef2

                        sUnitNm = GetFriendlyUnitNames(pPCS.CoordinateUnit.Name)

                        If sUnitNm = "" Then
                            sUnitNm = pPCS.CoordinateUnit.Name
                        End If

                        Me.lblInterval.Text = sUnitNm
                    Else
                        Me.lblInterval.Text = ""
                    End If
                Else
                    Exit Sub
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup as the second combo's handler, but its result goes to the width label.
    ''' </summary>
    Private Sub cboApInput1_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        Dim pLayer As IFeatureLayer
        Dim pFeatCls As IFeatureClass
        Dim pSpatRef2 As ISpatialReference2
        Dim pGeoDs As IGeoDataset
        Dim pGCS As IGeographicCoordinateSystem
        Dim pPCS As IProjectedCoordinateSystem
        Dim pUnknown As IUnknownCoordinateSystem
        Try
            Dim LayerNm As String
            Dim pMxDoc As IMxDocument
            pMxDoc = m_pApp.Document
            ' Needs GetApp to be set; if it is Nothing, the exception is caught silently and no
            ' label changes.
            m_pMap = pMxDoc.FocusMap

            LayerNm = cboApInput1.Text
            pLayer = GetLayerFromMapByName(m_pMap, LayerNm)

            If Not pLayer Is Nothing Then
                If pLayer.Valid Then
                    pFeatCls = pLayer.FeatureClass

                    pGeoDs = pFeatCls

                    pSpatRef2 = pGeoDs.SpatialReference

                    Dim sUnitNm As String = ""

                    If TypeOf pSpatRef2 Is IGeographicCoordinateSystem Then
                        pGCS = pSpatRef2

                        sUnitNm = GetFriendlyUnitNames(pGCS.CoordinateUnit.Name)

                        If sUnitNm = "" Then
                            sUnitNm = pGCS.CoordinateUnit.Name
                        End If

                        ' A projected layer in meters shows "Meters" here; a geographic layer in
                        ' degrees shows "Decimal Degrees".
                        Me.lblWidth.Text = sUnitNm
                    ElseIf TypeOf pSpatRef2 Is IProjectedCoordinateSystem Then
                        pPCS = pSpatRef2

                        sUnitNm = GetFriendlyUnitNames(pPCS.CoordinateUnit.Name)

                        If sUnitNm = "" Then
                            sUnitNm = pPCS.CoordinateUnit.Name
                        End If

                        Me.lblWidth.Text = sUnitNm
                    Else
                        Me.lblWidth.Text = ""
                    End If
                Else
                    Exit Sub
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Must run before the form is used, since the OK and Cancel handlers rely on the processor
    ''' stored here.
    ''' </summary>
    Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' Logging happens only when bit 4 of the debug level is set; for example, levels 4, 5
            ' and 12 log, while 3 and 8 do not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then ApConfigBasic.write2Log(Me.GetType().ToString + ", in Init()")
        End If

        ' Missing keys fall back to "", which makes the help button show the topic text instead of
        ' opening a file.
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        Dim myLocation As System.Drawing.Point

        Dim sTitle As String
        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title becomes "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        'Return the location of the form
        Return myLocation
    End Function
End Class
