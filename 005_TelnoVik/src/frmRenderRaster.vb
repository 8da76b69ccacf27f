' Lets the user choose raster layers or datasets to symbolize and how to classify them. The caller
' sets AppMap before showing the form. On load, the combo is filled with the map's raster layer
' names, and selecting the first one fills the list with every other raster layer. The Add button
' can append dataset paths to that list. OK validates the input, gathers the selected list items
' into GridCollection and hides the form, so the caller can then read UserCancelled, NumOfClasses,
' NewRasterClassification, SourceRasterLayer and GridCollection.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.IO
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Geometry

Public Class frmRenderRaster
    Inherits System.Windows.Forms.Form

    Private m_pApUtilsGen As ESRI.APWR.ApFramework.ApUtilsGen

    Private m_pRivFL As IFeatureLayer
    Private m_pXSFL As IFeatureLayer
    Private m_pLocPtFL As IFeatureLayer
    Private m_pLocTileFL As IFeatureLayer
    Private m_pMap As IMap
    Private m_pApp As IApplication
    Private m_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument

    Private m_sTitle As String = "Flood Warning System"
    Private m_sHelpTopic As String
    Private m_sHelpFileName As String
    Private m_bUserCancelled As Boolean
    ''' <summary>
    ''' Filled by OK only, keyed 0, 1, 2… in the order of the selected list entries; each value is a
    ''' list item string, either a layer name or a dataset full name.
    ''' </summary>
    Private m_pGridCol As System.Collections.Hashtable
    Private m_sOutputLocation As String
    Private m_sAnalysisName As String

    'new variables
    Private m_iNumClasses As Integer
    Private m_bNewRasterClassification As Boolean
    Private m_sSourceRasterLayer As String

    ''' <summary>
    ''' Opens a catalog browser limited to raster datasets with multi-select, and appends each
    ''' chosen object's full path to the list after the layer names already there.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click

        Dim pGxDialog As IGxDialog
        Dim pFilter As IGxObjectFilter
        Dim pGXObj As IGxObject
        Dim vTestPath As String
        Dim pEnumGXObj As IEnumGxObject
        Dim pEnv As IEnvelope
        Dim pSelectionset As ISelectionSet
        Dim i As Integer

        Try


            'Set up the filter for the dialog
            pGxDialog = New GxDialog
            pFilter = New GxFilterRasterDatasets
            With pGxDialog
                .Title = "Add Raster Layer"
                .ObjectFilter = pFilter
                .ButtonCaption = "Select"
                .AllowMultiSelect = True
                .RememberLocation = True
                ' DoModalOpen returns True only when the user confirms, and fills the enumerator
                ' with the chosen objects.
                If .DoModalOpen(Me.Handle.ToInt64, pEnumGXObj) Then
                    ' Reset puts the enumerator before its first object, so the first Next returns
                    ' the first selection.
                    pEnumGXObj.Reset()
                    pGXObj = pEnumGXObj.Next
                    Do Until pGXObj Is Nothing
                        vTestPath = pGXObj.FullName
                        lstGrids.Items.Add(vTestPath)
                        pGXObj = pEnumGXObj.Next
                    Loop

                End If
            End With


        Catch ex As Exception

            MsgBox("Error in frmPostSetup::cmdTIN_Click..." & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "DEBUG")

        Finally
            pEnumGXObj = Nothing
            pGXObj = Nothing
            pFilter = Nothing
            pGxDialog = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Removes every selected list entry.
    ''' </summary>
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        Dim item As String
        Dim index As Integer

        If lstGrids.SelectedIndices.Count = 0 Then
            Exit Sub
        End If

        ' Walks the selected indices from last to first, so each removal leaves the lower indices
        ' still to be removed unchanged. With 1 and 3 selected, 3 goes first and 1 is still valid;
        ' forward order would remove 1 and then hit the item that was at 4.
        For index = lstGrids.SelectedIndices.Count - 1 To 0 Step -1
            item = lstGrids.SelectedIndices(index)
            lstGrids.Items.RemoveAt(item)
        Next

    End Sub


    ''' <summary>
    ''' Validates the inputs, then records the selected list entries and hides the form; any failed
    ''' check shows a message and leaves the form open.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim XSCutLinesFC As String
        Dim pDSName As IDataset
        Dim pFWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim p2DLines As IFeatureLayer
        Dim p2DFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim p2DLineFld As Integer
        Dim pTab As ITable
        Dim i As Integer
        Dim vMsgBox As MsgBoxResult
        Dim pFields As IFields
        Dim sFld As String
        Dim pInPoints As IFeatureLayer
        Dim pIDs As IIdentify
        Dim p2DOutput As IFeatureLayer
        Try

            m_bUserCancelled = False

            Dim grdOutput As String
            Dim val As Integer
            Dim index As Integer


            ' Parsed only when the text is numeric. CInt rounds, so "2.5" gives 2 and "3.7" gives
            ' 4.
            If IsNumeric(txtNumClasses.Text) Then m_iNumClasses = CInt(txtNumClasses.Text)

            If radNewSymbology.Checked = True Then
                m_bNewRasterClassification = True
            Else
                m_bNewRasterClassification = False
                ' Copying symbology needs a source layer, so an empty combo text stops here.
                If cboGrids.Text.Length = 0 Then
                    MsgBox("Select a raster layer to assign symbology", vbOKOnly, m_sTitle)
                    Exit Sub
                Else
                    m_sSourceRasterLayer = cboGrids.Text
                End If
            End If

            ' Rechecks the raw text, because a non-numeric entry leaves m_iNumClasses at its
            ' previous value; "0" passes IsNumeric but is rejected by the next test.
            If IsNumeric(txtNumClasses.Text) = False Then
                MsgBox("Number of classes are invalid!", vbOKOnly, m_sTitle)
                Exit Sub

            ElseIf m_iNumClasses <= 0 Then
                MsgBox("Check number of classes entered!", vbOKOnly, m_sTitle)
                Exit Sub
            End If

            If lstGrids.Items.Count = 0 Then
            End If

            ' A new table on each OK, so entries from an earlier confirmation do not carry over.
            m_pGridCol = New System.Collections.Hashtable()


            ' Only selected entries are collected; if nothing is selected, the table is empty.
            For val = 0 To lstGrids.SelectedIndices.Count - 1
                index = lstGrids.SelectedIndices(val)
                m_pGridCol.Add(val, lstGrids.Items(index))
            Next


            ' Hidden rather than closed, so the caller can still read the properties.
            Me.Hide()

        Catch ex As Exception

            MsgBox("Number of classes are invalid!" & vbLf & ex.Message, MsgBoxStyle.Critical, m_sTitle)

        Finally


        End Try

    End Sub

    ''' <summary>
    ''' Hides the form and marks it cancelled.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Hide()
        m_bUserCancelled = True
    End Sub

    Public Property UserCancelled() As Boolean
        Get
            UserCancelled = m_bUserCancelled
        End Get
        Set(ByVal bUserCancelled As Boolean)
            m_bUserCancelled = bUserCancelled
        End Set
    End Property

    Public Property GridCollection() As System.Collections.Hashtable
        Get
            Return m_pGridCol
        End Get
        Set(ByVal pGridCol As System.Collections.Hashtable)
            m_pGridCol = pGridCol

        End Set
    End Property

    ''' <summary>
    ''' Any exception from a malformed path is treated as "not a directory".
    ''' </summary>
    Private Function IsDirectory(ByVal strOutDirName As String) As Boolean
        Try

            Return New System.IO.DirectoryInfo(strOutDirName).Exists
        Catch
            Return False
        End Try
    End Function
    
    Private Sub txtNumClasses_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

        Catch ex As Exception

        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Set from the text box only on OK, and only when the text is numeric.
    ''' </summary>
    Public Property NumOfClasses() As Integer
        Get
            Return m_iNumClasses
        End Get
        Set(ByVal iNumClasses As Integer)
            m_iNumClasses = iNumClasses
        End Set
    End Property


    Private Sub txtNumClasses_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Protected Overrides Sub OnDeactivate(ByVal e As System.EventArgs)
        If Not m_bUserCancelled Then Exit Sub

        m_bUserCancelled = True
    End Sub

    ''' <summary>
    ''' The cancelled flag starts True, so closing the form any way other than OK reads as
    ''' cancelled; OK resets it.
    ''' </summary>
    Private Sub frmRenderRaster_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon()

        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent

        m_bUserCancelled = True
        PopulateFormControls()

    End Sub

    ''' <summary>
    ''' Needs AppMap to be set before the form loads; with no map, both controls stay empty.
    ''' </summary>
    Private Sub PopulateFormControls()

        Dim i As Short
        Dim lyr As ILayer
        Dim eGeomType As esriGeometryType

        Try

            If m_pMap Is Nothing Then Exit Sub
            AddLayers2ComboBox(cboGrids, m_pMap)

            ' Selecting the first layer raises SelectedIndexChanged, which fills lstGrids.
            If cboGrids.Items.Count > 0 Then cboGrids.SelectedIndex = 0

        Catch ex As Exception

            MsgBox("Failed to add layers to pull downs", vbOKOnly, m_sTitle)
        End Try
    End Sub
    ''' <summary>
    ''' Lists the names of the map's top-level raster layers; a raster inside a group layer is not
    ''' reached, because the group layer itself is not an IRasterLayer. Duplicate names are added
    ''' once per layer.
    ''' </summary>
    Private Sub AddLayers2ComboBox(ByRef pCombobox As System.Windows.Forms.ComboBox, ByRef pMap As ESRI.ArcGIS.Carto.IMap)

        Dim i As Short
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer

        Try
            pCombobox.Items.Clear()

            For i = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(i)
                If TypeOf pLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                    pCombobox.Items.Add(pMap.Layer(i).Name)
                End If
            Next

        Catch ex As Exception

            MsgBox("Failed to add layers." & vbLf & ex.ToString, MsgBoxStyle.Critical, m_sTitle)

        Finally

            ' Only the reference from the last loop pass is still held here.
            If Not pLayer Is Nothing Then
                MiscUtil.ReleaseComObject(pLayer)
                pLayer = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Refills the list with every top-level raster layer except the one named in the combo.
    ''' Clearing first also drops any dataset paths that were added through the Add button.
    ''' </summary>
    Private Sub AddLayers2ListBox(ByRef pListbox As System.Windows.Forms.ListBox, ByRef pMap As ESRI.ArcGIS.Carto.IMap)

        Dim i As Short
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer

        Try
            pListbox.Items.Clear()

            For i = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(i)
                If TypeOf pLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                    ' UCase makes the match case-insensitive, so "Depth" and "DEPTH" are both
                    ' treated as the source layer.
                    If UCase(pLayer.Name) <> UCase(cboGrids.Text) Then 'only add layers other than the source layer
                        pListbox.Items.Add(pMap.Layer(i).Name)
                    End If
                End If
            Next

        Catch ex As Exception

            MsgBox("Failed to add layers." & vbLf & ex.ToString, MsgBoxStyle.Critical, m_sTitle)

        Finally

            If Not pLayer Is Nothing Then
                MiscUtil.ReleaseComObject(pLayer)
                pLayer = Nothing
            End If
        End Try
    End Sub
    Public Property NewRasterClassification() As Boolean
        Get
            Return m_bNewRasterClassification
        End Get
        Set(ByVal bNewRasterClassification As Boolean)
            m_bNewRasterClassification = bNewRasterClassification
        End Set
    End Property

    ''' <summary>
    ''' Updated by OK only when copying symbology is chosen; otherwise it keeps whatever it held
    ''' before.
    ''' </summary>
    Public Property SourceRasterLayer() As String
        Get
            Return m_sSourceRasterLayer
        End Get
        Set(ByVal RasterLayer As String)
            m_sSourceRasterLayer = RasterLayer
        End Set
    End Property


    Public Property AppMap() As IMap
        Get
            Return m_pMap
        End Get
        Set(ByVal pMap As IMap)
            m_pMap = pMap
        End Set
    End Property


    ''' <summary>
    ''' Rebuilds the list whenever the source layer changes, so the source never appears among the
    ''' targets.
    ''' </summary>
    Private Sub cboGrids_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboGrids.SelectedIndexChanged
        AddLayers2ListBox(lstGrids, m_pMap)
    End Sub
End Class
