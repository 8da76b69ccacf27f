Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

''' <summary>
''' The handlers New attaches to Load and the three browse buttons, written as frmCopyAnalysis
''' (made from this form) has them.
''' </summary>
Partial Public Class frmPostSetup

    ''' <summary>
    ''' Lists the configured analyses and preselects the saved SelectedAnalysis by a case-insensitive
    ''' name match, which fills the fields through SelectedIndexChanged before NewAnalysis runs.
    ''' </summary>
    Private Sub frmPostSetup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim pAnalysesNode As Xml.XmlNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "Analyses", "", "")
            ' Zero means no cell size has been set yet; 20 map units is the default of this form.
            If GeoRasNetConfig.g_cellSize = 0 Then
                GeoRasNetConfig.g_cellSize = 20
            End If
            comboAnalysis.Items.Clear()
            ' If the Analyses node is missing, this loop throws and the empty Catch skips the rest.
            For Each pNode As Xml.XmlNode In pAnalysesNode.ChildNodes
                comboAnalysis.Items.Add(pNode.Attributes.GetNamedItem("Name").Value)
            Next
            If comboAnalysis.Items.Count > 0 Then
                Dim pSelectedAnalysis As Xml.XmlNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPostProcessSetup", "SelectedAnalysis", "", "")
                If pSelectedAnalysis IsNot Nothing Then
                    For iIndex As Integer = 0 To comboAnalysis.Items.Count - 1
                        If UCase(comboAnalysis.Items(iIndex)) = UCase(pSelectedAnalysis.InnerText) Then
                            comboAnalysis.SelectedIndex = iIndex
                            Exit For
                        End If
                    Next
                End If
            End If
            optTIN_Click()
            NewAnalysis()
        Catch
        End Try
    End Sub

    Private Sub cmdTIN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim pDiag As IGxDialog
        Dim pFilt As IGxObjectFilter
        Dim pGxObject As IGxObject
        Dim pEnumGx As IEnumGxObject
        Dim sFullName As String
        Try
            pDiag = New GxDialog
            If optTIN.Checked Then
                pFilt = New GxFilterTINDatasets
            Else
                pFilt = New GxFilterRasterDatasets
            End If
            With pDiag
                .ObjectFilter = pFilt
                .ButtonCaption = "Open"
                .Title = IIf(optTIN.Checked, "Select TIN", "Select GRID")
                If (.DoModalOpen(Me.Handle.ToInt64, pEnumGx)) Then
                    pEnumGx.Reset()
                    pGxObject = pEnumGx.Next()
                    sFullName = pGxObject.FullName & "\" & pDiag.Name
                    txtTINName.Text = MiscUtil.Left(sFullName, Len(sFullName) - 1)
                End If
            End With
            ' A GRID carries its own cell size; a TIN or an empty path resets it to 20.
            If optDEM.Checked AndAlso Len(Trim(txtTINName.Text)) > 0 Then
                txtCellSize.Text = CStr(MiscUtil.GetGridCellSize(txtTINName.Text))
            Else
                txtCellSize.Text = "20"
            End If
        Catch ex As Exception
            MsgBox("Error in frmPostSetup::cmdTIN_Click..." & vbCrLf & Err.Description, , "DEBUG")
        End Try
    End Sub

    Private Sub cmdTiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim pDiag As IGxDialog
        Dim pEnumGx As IEnumGxObject
        Dim sFullName As String
        Try
            pDiag = New GxDialog
            pDiag.ObjectFilter = New GxFilterFeatureClasses
            pDiag.ButtonCaption = "Open"
            pDiag.Title = "Select DTM Tiles Layer"
            If (pDiag.DoModalOpen(Me.Handle.ToInt64, pEnumGx)) Then
                pEnumGx.Reset()
                sFullName = pEnumGx.Next().FullName & "\" & pDiag.Name
                txtFCName.Text = MiscUtil.Left(sFullName, Len(sFullName) - 1)
            End If
        Catch
            MessageBox.Show("Error in Layer Setup!", "TelnoVik")
        End Try
    End Sub

    ''' <summary>
    ''' The output folder of a new analysis is the chosen folder plus the analysis name, so each
    ''' analysis gets its own subfolder and a name is required first.
    ''' </summary>
    Private Sub cmdOutDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim pDiag As IGxDialog
        Dim pEnumGx As IEnumGxObject
        Try
            If OptNewAnalysis.Checked AndAlso Trim(txtNewAnalysisDesc.Text) = "" Then
                MsgBox("Enter a name for analysis.", , "RAS Post Processing Layer Setup")
                Exit Sub
            End If
            pDiag = New GxDialog
            pDiag.ObjectFilter = New GxFilterContainers
            pDiag.ButtonCaption = "Open"
            pDiag.Title = "Select Directory"
            If (pDiag.DoModalOpen(Me.Handle.ToInt64, pEnumGx)) Then
                pEnumGx.Reset()
                txtOutDirName.Text = MiscUtil.FixDirectoryName(pEnumGx.Next().FullName) & txtNewAnalysisDesc.Text
            End If
        Catch
            MsgBox("Error in Layer Setup!", , "DEBUG")
        End Try
    End Sub
End Class
