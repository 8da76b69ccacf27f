' Shows a dialog that lists profiles from the ProfileDefinition table, filtered by their Processed
' value, and lets the user pick one or more of them. On load, Init rereads the configuration,
' opens the output geodatabase and adds the XSCutlines and BoundingPolygons layers to the focus
' map when they are missing. It also stores those feature classes and the profile table in
' GeoRasNetConfig for use elsewhere. The caller must set MyApp, and optionally the caption and
' help properties, before the form loads. On OK the form raises SelectedProfiles with a
' description-to-profile map, sets UserOK and hides itself so the caller can read Generalize and
' UserOK.
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Public Class frmProfileSelect

    Private GeoRasNetConfig As GeoRasNetConfig
    Private m_pUtils As New ApUtilsGen
    Private Const CB_SETDROPPEDWIDTH As Int32 = &H160

    '' add for ComboBox
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" ( _
        ByVal hWnd As Integer, _
        ByVal wMsg As Integer, _
        ByVal wParam As Integer, _
        ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' Raised only from cmdOK_Click, after m_colSelectedProfiles has been rebuilt; keys are profile
    ''' descriptions and values are the matching Profile field values.
    ''' </summary>
    Public Event SelectedProfiles(ByRef pDict As Hashtable)
    Private m_colSelectedProfiles As Hashtable
    ''' <summary>
    ''' Holds one Description-to-Profile entry for each row shown in lstProfiles; cmdOK_Click uses
    ''' it to map the list text back to profile values.
    ''' </summary>
    Private m_colDisplayedProfiles As Hashtable

    
    Private m_pApp As IApplication
    Private m_sHelpTopic As String
    Private m_sHelpFilename As String
    Private m_sCaption As String    

    ''' <summary>
    ''' Stays False until OK copies chkSmooth into it, even though Init checks the box by default.
    ''' </summary>
    Private m_bGeneralize As Boolean
    Private m_bAddLayers As Boolean
    ''' <summary>
    ''' True only after cmdOK_Click has raised the event without an exception; Cancel and errors set
    ''' it False.
    ''' </summary>
    Private m_ok As Boolean

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")

    End Sub


    Private Sub frmProfileSelect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Init()
    End Sub

    'function to initialize dialog
    'before popping it up
    Private Sub Init()
        Dim psXSFC As String
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        On Error GoTo errHandler
        ' Rereads the configuration on every load, so the Processed filter flags, geodatabase name
        ' and output folder used below reflect the current file.
        GeoRasNetConfig.initConfig("TelnoVik.xml", False, "Ap", 0, "")
        chkSmooth.Checked = True
        m_bGeneralize = False
        Me.Text = m_sCaption

        ' MyApp is a precondition: without it nothing is loaded and the list stays empty.
        If Not m_pApp Is Nothing Then
            Dim pMxDoc As IMxDocument
            pMxDoc = m_pApp.Document
            Dim pMap As ESRI.ArcGIS.Carto.IMap
            If Not pMxDoc Is Nothing Then
                pMap = pMxDoc.FocusMap
            Else
                MsgBox("Map document MxDoc not found, exiting", , Me.Text)
                Exit Sub
            End If

            If pMap Is Nothing Then
                MsgBox("Focus map not found", , "RAS Postprocessing")
                Exit Sub
            End If

            'initialize profile collection
            m_colSelectedProfiles = New Hashtable
            m_colDisplayedProfiles = New Hashtable

            Dim pWorkFeatureDS As ESRI.ArcGIS.Geodatabase.IFeatureDataset
            Dim pGeodatabase As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = MiscUtil.GetGeodatabase(GeoRasNetConfig.g_sGDBShortName, True, GeoRasNetConfig.g_sOutDirFullName)

            GeoRasNetConfig.g_pXSectionFC = pGeodatabase.OpenFeatureClass("XSCutlines")
            If GeoRasNetConfig.g_pXSectionFC Is Nothing Then
                MsgBox("XSCutLines layer at following path not found :" & vbLf & psXSFC, , "RAS Postprocessing")
                Me.Dispose()
                Exit Sub
            End If
            Dim pLayer As ESRI.ArcGIS.Carto.IFeatureLayer

            ' When no layer uses this dataset, a new one is added and pLayer is reset to Nothing,
            ' so the validity check below runs only for a layer that was already in the map.
            pLayer = m_pUtils.GetpLayerByDatasetName(pMap, "XSCutlines", "")

            If pLayer Is Nothing Then
                pLayer = New ESRI.ArcGIS.Carto.FeatureLayerClass
                pLayer.FeatureClass = GeoRasNetConfig.g_pXSectionFC
                pLayer.Name = GeoRasNetConfig.g_pXSectionFC.AliasName
                pMap.AddLayer(pLayer)
                pLayer = Nothing
            End If

            '' add for update
            If Not pLayer Is Nothing Then ' port from xs layer
                ' A layer that is no longer valid is removed and replaced by a fresh layer bound
                ' to the feature class just opened.
                If (pLayer.Valid = False) Then
                    pMap.DeleteLayer(pLayer)

                    pLayer = New ESRI.ArcGIS.Carto.FeatureLayerClass
                    pLayer.FeatureClass = GeoRasNetConfig.g_pXSectionFC
                    pLayer.Name = GeoRasNetConfig.g_pXSectionFC.AliasName
                    pMap.AddLayer(pLayer)
                    pLayer = Nothing

                End If

            End If

            ' Same steps as for XSCutlines: open the class, store it in the shared config, then
            ' make sure a valid layer for it is in the map.
            GeoRasNetConfig.g_pBoundaryFC = pGeodatabase.OpenFeatureClass("BoundingPolygons")
            If GeoRasNetConfig.g_pBoundaryFC Is Nothing Then
                MsgBox("Boundling Polygon layer at following path not found :" & vbLf & psXSFC, , "RAS Postprocessing")
                Me.Dispose()
                Exit Sub
            End If

            pLayer = m_pUtils.GetpLayerByDatasetName(pMap, "BoundingPolygons", "")

            If pLayer Is Nothing Then
                pLayer = New ESRI.ArcGIS.Carto.FeatureLayerClass
                pLayer.FeatureClass = GeoRasNetConfig.g_pBoundaryFC
                pLayer.Name = GeoRasNetConfig.g_pBoundaryFC.AliasName
                pMap.AddLayer(pLayer)
                pLayer = Nothing
            End If

            '' add for update
            If Not pLayer Is Nothing Then ' port from xs layer
                If (pLayer.Valid = False) Then
                    pMap.DeleteLayer(pLayer)

                    pLayer = New ESRI.ArcGIS.Carto.FeatureLayerClass
                    pLayer.FeatureClass = GeoRasNetConfig.g_pBoundaryFC
                    pLayer.Name = GeoRasNetConfig.g_pBoundaryFC.AliasName
                    pMap.AddLayer(pLayer)
                    pLayer = Nothing

                End If

            End If

            pWorkFeatureDS = GeoRasNetConfig.g_pXSectionFC.FeatureDataset

            Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
            ' The profile table is opened from the workspace of the dataset that holds XSCutlines,
            ' so it must live in the same geodatabase.
            pWorkspace = GeoRasNetConfig.g_pXSectionFC.FeatureDataset.Workspace
            If pWorkspace Is Nothing Then
                MsgBox("Workspace not found", , Me.Text)
                Exit Sub
            End If

            'get the profile table
            Dim pProfileTable As ESRI.ArcGIS.Geodatabase.ITable
            pProfileTable = pWorkspace.OpenTable("ProfileDefinition")
            If pProfileTable Is Nothing Then
                MsgBox("ProfileDefinition table " & "ProfileDefinition" & " not found", , Me.Text)
                Exit Sub
            End If
            GeoRasNetConfig.g_pProfileTable = pProfileTable

            Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
            pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
            ' g_velIceProfiles takes precedence: when True, only rows with Processed = 2 are
            ' listed. Otherwise g_bProfileProcessed chooses between every processed row (1, 2, …)
            ' and unprocessed rows (0).
            If GeoRasNetConfig.g_velIceProfiles = True Then
                pQueryFilter.WhereClause = "Processed = 2"
            Else
                If GeoRasNetConfig.g_bProfileProcessed Then
                    pQueryFilter.WhereClause = "Processed >= 1"
                Else
                    pQueryFilter.WhereClause = "Processed = 0"
                End If
            End If

            ' A non-recycling cursor is used, so each NextRow call returns its own row object.
            pCursor = GeoRasNetConfig.g_pProfileTable.Search(pQueryFilter, False)
            Dim pRow As ESRI.ArcGIS.Geodatabase.IRow

            'go through each profile and find out results.  Simultaneously,
            'build the collection of results for selection
            pRow = pCursor.NextRow
            ' Each row adds Description as the key and Profile as the value. A repeated
            ' Description makes Hashtable.Add throw; control jumps to errHandler, so the list
            ' stays only partly filled.
            Do Until pRow Is Nothing
                m_colDisplayedProfiles.Add(pRow.Value(GeoRasNetConfig.g_pProfileTable.Fields.FindField("Description")), _
                                        pRow.Value(GeoRasNetConfig.g_pProfileTable.Fields.FindField("Profile")))
                Me.lstProfiles.Items.Add(pRow.Value(GeoRasNetConfig.g_pProfileTable.Fields.FindField("Description")))
                pRow = pCursor.NextRow
            Loop
            ' Releases the cursor's COM object explicitly instead of waiting for garbage
            ' collection.
            If Not pCursor Is Nothing Then
                MiscUtil.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            pCursor = Nothing
            pQueryFilter = Nothing
            pRow = Nothing
            pWorkFeatureDS = Nothing
            pWorkspace = Nothing
        Else
            MsgBox("IApplication not found, exiting", , Me.Text)
            Exit Sub
        End If
' Also reached on normal completion, when Err.Number is 0 and no message appears. The cursor is
' released here in case an error interrupted the loop.
errHandler:
        If (Err.Number <> 0) Then
            MsgBox("Error in frmProfileSelect.Init" & _
                    vbLf & Err.Number & vbLf & Err.Description, , "RAS Postprocessing")
        End If
        If Not pCursor Is Nothing Then
            MiscUtil.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Drops both profile tables; the next Init builds new ones.
    ''' </summary>
    Private Sub Form_Unload(ByVal Cancel As Integer)
        m_colSelectedProfiles = Nothing
        m_colDisplayedProfiles = Nothing
    End Sub

    ''' <summary>
    ''' Must be set before the form is shown, because Init reads the map document through it.
    ''' </summary>
    Public Property MyApp() As IApplication


        Get

            MyApp = m_pApp

        End Get

        Set(ByVal Value As IApplication)

            m_pApp = Value
        End Set

    End Property

    Public Property FormCaption() As String

        Get

            FormCaption = m_sCaption

        End Get

        Set(ByVal Value As String)

            m_sCaption = Value

        End Set

    End Property

    Public Property FormHelpFilename() As String

        Get

            FormHelpFilename = m_sHelpFilename

        End Get

        Set(ByVal Value As String)

            m_sHelpFilename = Value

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

    'identify selected profiles
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' At least one profile is required; otherwise the form stays open and m_ok is
            ' unchanged.
            If Me.lstProfiles.SelectedItems.Count = 0 Then
                MsgBox("Select a profile!", , "TelnoVik")
                Exit Sub
            End If

            m_ok = True

            m_bGeneralize = chkSmooth.Checked

            'Identify selected profiles and raise event that these
            'have been selected
            Dim i As Integer
            Dim sProfileName As String
            ' Rebuilt from the current selection each time, using the list text as the key into
            ' m_colDisplayedProfiles. For example, selecting the items at indices 0 and 2 yields
            ' two entries whose values are those rows' Profile fields.
            m_colSelectedProfiles.Clear()
            For i = 0 To Me.lstProfiles.SelectedIndices.Count - 1
                sProfileName = Me.lstProfiles.Items(Me.lstProfiles.SelectedIndices.Item(i))
                m_colSelectedProfiles.Add(sProfileName, m_colDisplayedProfiles.Item(sProfileName))
            Next

            'send out an event according to these selections
            RaiseEvent SelectedProfiles(m_colSelectedProfiles)

            ' The form is hidden rather than disposed, so the caller can still read UserOK and
            ' Generalize.
            Me.Hide()
        Catch ex As Exception
            ' On any exception the form stays open and UserOK reports False.
            m_ok = False
            MsgBox("Error in frmProfileSelect.cmdOK_Click" & vbLf & ex.Message, , "RAS Postprocessing")
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            ' code copied from gwApp form in modWeaselApp
            'standard code for use with HTML system
            'displays the topic specified by the m_sHelpTopic
            'variable in the file specified by m_sHelpFilename
            If (m_sHelpFilename <> "") Then

                'for compatibility with old applications using WinHlp,
                'pass help to html file if .hlp file is specified
                'If m_sHelpTopic is <> "", assume it is an html file
                If InStr(UCase(m_sHelpFilename), ".HLP") > 0 Then
                    ' A file name containing .HLP is searched through WinHelp with m_sHelpTopic as
                    ' a partial keyword. Any other file is opened with its associated program
                    ' through ShellExecute.
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFilename, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    Call GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, "open", m_sHelpFilename, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If

            Else

                'If no help filename, then just display the helptopic
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Sets m_ok to False before disposing, so a cancelled dialog reports False through UserOK.
        m_ok = False
        Me.Dispose()
    End Sub
    'returns if smoothing is specified by the user
    Public Property Generalize() As Boolean

        Get

            ' Reflects chkSmooth only as it was at the last OK click; setting it from code does
            ' not change the checkbox.
            Generalize = m_bGeneralize

        End Get

        Set(ByVal Value As Boolean)

            m_bGeneralize = Value

        End Set
    End Property

    
    Public Property AddLayers() As Boolean

        Get

            AddLayers = m_bAddLayers

        End Get

        Set(ByVal Value As Boolean)

            m_bAddLayers = Value

        End Set
    End Property
    
    ''' <summary>
    ''' The caller checks this after the dialog closes to tell OK from Cancel or a failure.
    ''' </summary>
    Public Property UserOK() As Boolean

        Get

            UserOK = m_ok

        End Get

        Set(ByVal Value As Boolean)

            m_ok = Value

        End Set
    End Property

    Private Sub chkAddOutLayers_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAddOutLayers.CheckedChanged
        ' Drawing layers depends on adding output layers: unchecking clears and disables
        ' chkDrawLayers, and checking only re-enables it without ticking it.
        If chkAddOutLayers.Checked = False Then
            chkDrawLayers.Checked = False
            chkDrawLayers.Enabled = False
        End If
        If chkAddOutLayers.Checked = True Then
            chkDrawLayers.Enabled = True

        End If

    End Sub

End Class
