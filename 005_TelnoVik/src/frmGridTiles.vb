' Collects the inputs for a tiling run and validates them before the dialog is hidden: a tile
' layer, a TIN, raster or terrain source, an output folder and new directory name, and a cell size
' when grids are made from a terrain. The constructor takes the application, document and focus
' map from GeoRasNetConfig before the controls are built, and Load fills the pull-downs from that
' map. Choosing a source sets m_IsTerrain and enables or disables the output options, and
' ValidateInputs later reads that flag. OK copies the selections into fields and validates them,
' and the properties expose those values and the cancel flag.
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.APWR.ApFramework
Imports System.Runtime.InteropServices


Public Class frmGridTiles

    Sub New()

        MyBase.New()

        ' The map references are set before InitializeComponent so that PopulateFormControls, run
        ' on Load, can find the focus map.
        m_pApp = GeoRasNetConfig.g_pApp
        m_pMxDoc = m_pApp.Document
        m_pMap = m_pMxDoc.FocusMap

        Call InitializeComponent()

    End Sub

    Private m_pApUtilsGen As New ApUtilsGen
    Private m_pRivFL As IFeatureLayer
    Private m_pXSFL As IFeatureLayer
    Private m_pLocPtFL As IFeatureLayer
    Private m_pLocTileFL As IFeatureLayer
    Private m_pMap As IMap
    Private m_pApp As IApplication
    Private m_pMxDoc As IMxDocument
    ''' <summary>
    ''' Caption for most message boxes shown by this form.
    ''' </summary>
    Private m_sTitle As String = "Flood Warning System"
    Private m_sHelpTopic As String
    Private m_sHelpFileName As String
    Private m_bUserCancelled As Boolean
    Private m_pGridCol As Hashtable
    Private m_sOutputLocation As String
    Private m_sAnalysisName As String
    Private m_sLocationTile As String
    Dim IsDone As Boolean
    ''' <summary>
    ''' Set only when the selected source is a terrain layer; ValidateInputs reads it to decide
    ''' whether a cell size is required.
    ''' </summary>
    Dim m_IsTerrain As Boolean
    Private Sub PopulateFormControls()

        Try
            ' With no focus map both pull-downs stay empty, so validation later rejects a missing
            ' tile layer.
            If m_pMap Is Nothing Then Exit Sub

            Call MiscUtil.AddLayers2ComboBox(esriGeometryType.esriGeometryPolygon, Me.cboLocTiles, m_pMap)

            'If the combo box has contents select the first item.
            If Me.cboLocTiles.Items.Count > 0 Then
                Me.cboLocTiles.SelectedIndex = 0
            End If

            'Add raster and tin layers to Input dem pull down.
            Dim i As Short
            Dim pLyr As ILayer

            With m_pMap

                ' Walks the map's top-level layers by index and keeps only TIN, raster and terrain
                ' layers as possible sources.
                For i = 0 To m_pMap.LayerCount - 1

                    pLyr = .Layer(i)

                    If TypeOf pLyr Is ITinLayer Or TypeOf pLyr Is IRasterLayer Or TypeOf pLyr Is ITerrainLayer Then
                        Me.cboTerrain.Items.Add(pLyr.Name)
                    End If

                Next i

                'If the combo box has contents select the first item.
                If Me.cboTerrain.Items.Count > 0 Then
                    ' Setting the index raises SelectedIndexChanged, which sets the output options
                    ' and m_IsTerrain for the first source.
                    Me.cboTerrain.SelectedIndex = 0
                End If

            End With

        Catch ex As Exception
            ' Any failure while filling either combo ends here with one message, which can leave
            ' the later list unfilled.
            MsgBox("Failed to add layers to pull downs", MsgBoxStyle.OkOnly, m_sTitle)
        End Try

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim filename As String
        Dim index As Integer

        Me.m_bUserCancelled = False

        ' The text is copied before validation because ValidateInputs checks these fields, not the
        ' controls.
        Me.m_sLocationTile = Me.cboLocTiles.Text
        Me.m_sOutputLocation = Me.txtLocation.Text

        'validate
        If (ValidateInputs() = False) Then
            ' A failed check keeps the form open and marks it cancelled until a later OK passes.
            Me.m_bUserCancelled = True
            Exit Sub
        End If

        ' The form is hidden, not closed, so its fields and properties still hold the chosen
        ' values.
        Me.Hide()

    End Sub

    Public Property OutputLocation() As String
        Get
            Return Me.m_sOutputLocation
        End Get
        Set(ByVal value As String)
            Me.m_sOutputLocation = value
        End Set
    End Property


    Public Property LocationTile() As String
        Get
            Return Me.m_sLocationTile
        End Get
        Set(ByVal value As String)
            Me.m_sLocationTile = value
        End Set
    End Property
    Public Property GridCollection() As Hashtable
        Get
            Return Me.m_pGridCol
        End Get
        Set(ByVal value As Hashtable)
            Me.m_pGridCol = value
        End Set
    End Property

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Hide()
        ' Cancelling leaves the fields as last copied, so callers should check UserCancelled
        ' before using them.
        Me.m_bUserCancelled = True
    End Sub

    Public Property UserCancelled() As Boolean
        Get
            Return Me.m_bUserCancelled
        End Get
        Set(ByVal value As Boolean)
            Me.m_bUserCancelled = value
        End Set
    End Property

    Private Sub btnGrid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGrid.Click

        Dim g As String

        Dim myGxDialog As IGxDialog
        Dim myGxObjectFilter As IGxObjectFilter
        Dim myGxObject As IGxObject
        Dim myEnumGxObj As IEnumGxObject

        Try
            'create a new GxDialog
            myGxDialog = New GxDialog

            'set the filter - only containers will be selectable in the dialog
            myGxObjectFilter = New GxFilterContainers

            'set some properties
            With myGxDialog
                ' The container filter means only folders and similar containers can be picked.
                .ObjectFilter = myGxObjectFilter
                .ButtonCaption = "Open"
                .Title = "Select Directory"
                'open the dialog, with this form's window handle as parent to make it modal
                If .DoModalOpen(Me.Handle.ToInt64, myEnumGxObj) Then
                    myEnumGxObj.Reset()
                    ' Only the first selected object is used.
                    myGxObject = myEnumGxObj.Next

                    g = myGxObject.FullName()
                    ' The catalog name is accepted only if it is an existing folder on disk, which
                    ' rejects containers such as geodatabases that are not folders.
                    If (IsDirectory(g) = True) Then
                        'Success
                        Me.txtLocation.Text = g
                        With Me
                            .m_sOutputLocation = g
                        End With
                    Else
                        'failed
                        Me.txtLocation.Text = ""
                        MsgBox("Location is invalid!", , m_sTitle)
                    End If
                End If
            End With
            ' The tooltip mirrors the text box, so a long path can be read in full; it is also
            ' updated when the text is cleared.
            Me.ToolTip1.SetToolTip(txtLocation, txtLocation.Text)
        Catch ex As Exception
            MsgBox("Failed to get terrain location", , m_sTitle)
        Finally
            ' COM references from the dialog are released whether or not the browse succeeded.
            myEnumGxObj = Nothing
            myGxObject = Nothing
            myGxObjectFilter = Nothing
            myGxDialog = Nothing
        End Try

    End Sub

    Private Function IsDirectory(ByVal strOutDirName As String) As Boolean

        Try

            Dim chkRes As Boolean = True
            Dim oDirInfo As DirectoryInfo
            ' DirectoryInfo throws on a malformed path, which the Catch turns into False.
            oDirInfo = New DirectoryInfo(strOutDirName)

            If oDirInfo.Exists = False Then
                chkRes = False
            End If

            Return chkRes

        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub frmGridTiles_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call PopulateFormControls()

        ' The form starts as cancelled, so it only reads as not cancelled after OK passes
        ' validation.
        m_bUserCancelled = True

    End Sub

    Private Function ValidateInputs() As Boolean

        Try

            ' The function returns True unless a check below returns False first; each check shows
            ' its own message.
            ValidateInputs = True

            'Check if Terrain tile layer is selected
            If m_sLocationTile.Length = 0 Then
                MsgBox("Select a terrain tile layer!", , m_sTitle)
                Return False
            End If

            'Check if output path is selected
            If m_sOutputLocation.Length = 0 Then
                MsgBox("Enter output path!", , m_sTitle)
                Return False
            End If

            'Check if output Directory name is entered
            If txtDirName.Text.Length = 0 Then
                MsgBox("Enter output directory name!", , m_sTitle)
                Return False
            End If

            'Check if Directory already exists
            Dim dirExistChk As String = Me.txtLocation.Text
            Dim svcTileChk As String = Me.txtDirName.Text

            ' For example, a location of C:\out and a name of tiles gives C:\out\tiles, which must
            ' not already exist.
            dirExistChk = System.IO.Path.Combine(dirExistChk, svcTileChk)

            If IO.Directory.Exists(dirExistChk) = True Then
                MsgBox("Directory already exists at: " & Chr(10) & dirExistChk & Chr(10) & "Enter a new directory name!", , "TelnoVik")
                Return False
            End If

            'Check if the Terrain is selected and the output is grids

            If m_IsTerrain = True Then

                ' A cell size is needed only when a terrain layer is the source and grid output is
                ' chosen; TIN and raster sources skip this check.
                If radGrid.Checked = True Then

                    ' IsNumeric accepts values such as 10 or 2.5 and rejects empty or non-numeric
                    ' text.
                    If IsNumeric(txtCellSize.Text) = False Then
                        MsgBox("Enter a cell size for grids!", , "TelnoVik")
                        Return False
                    End If

                End If

            End If
        Catch ex As Exception
            ' Any exception during validation counts as invalid input.
            Return False
        End Try

    End Function

    Private Sub frmGridTiles_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate

        If (m_bUserCancelled = True) Then

            m_bUserCancelled = True
        End If

    End Sub

    Private Sub cboTerrain_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTerrain.SelectedIndexChanged


        Try

            Dim apGenUtils As New ApUtilsGen
            Dim pLyr As ILayer

            ' The layer is looked up by the name shown in the combo.
            pLyr = apGenUtils.GetpLayerByName(m_pMap, cboTerrain.Text, False)

            ' Only terrain layers can be output as either TIN or grid, so the choice and cell size
            ' are enabled only for them.
            If TypeOf pLyr Is ITerrainLayer Then
                radTin.Enabled = True
                radGrid.Enabled = True
                txtCellSize.Enabled = True
                m_IsTerrain = True
            ElseIf (TypeOf pLyr Is ITinLayer Or TypeOf pLyr Is IRasterLayer) Then
                radTin.Enabled = False
                radGrid.Enabled = False
                txtCellSize.Enabled = False
                m_IsTerrain = False
            End If

            ' The radio state is applied after the layer-type branch, so the cell size box follows
            ' whichever output type is checked.
            If radGrid.Checked = True Then
                txtCellSize.Enabled = True
            End If

            If radTin.Checked = True Then
                txtCellSize.Enabled = False
            End If

            apGenUtils = Nothing
            pLyr = Nothing

        Catch ex As Exception

        End Try

    End Sub

    Private Sub radGrid_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radGrid.CheckedChanged
        ' A cell size applies only to grid output, so the box is enabled when the grid option
        ' changes.
        txtCellSize.Enabled = True
    End Sub

    Private Sub radTin_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radTin.CheckedChanged
        ' TIN output has no cell size, so the box is disabled.
        txtCellSize.Enabled = False
    End Sub
End Class
