' Collects the input layers and options for updating cross-section cutline elevations from
' bathymetry points, then passes the form to the shared input processor. Init stores the
' parameters and processor and sets the title and help. Load fills the interpolation choices.
' Choosing a point layer fills the list of numeric elevation fields. OK checks the inputs in a
' fixed order and runs the processor. The form is hidden rather than closed, so the caller can
' still read FormOK, Map and BathymetryElevationField. Map must be assigned before any layer
' lookup, because both lookups search m_map.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports System.Windows.Forms

Public Class frmXSUpdateElev

    Inherits ESRI.APWR.ApFramework.ApForm

    ''' <summary>
    ''' A name containing ".HLP" in any case is opened through WinHelp with the topic; any other
    ''' non-empty name is shell-opened; an empty name shows the topic text in a message box.
    ''' </summary>
    Public m_sHelpFileName As String

    ''' <summary>
    ''' Set True only when the processor returns 0 from OK; Cancel clears it.
    ''' </summary>
    Private m_OK As Boolean

    ''' <summary>
    ''' Read by the layer lookups in cmdOK_Click and cboApInput2_SelectedIndexChanged, so it must be
    ''' assigned through Map beforehand.
    ''' </summary>
    Private m_map As IMap = Nothing
    Private m_mxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
    Private m_app As ESRI.ArcGIS.Framework.IApplication = Nothing

    Public m_sHelpTopic As String

    Private m_elevationField As String = ""

    Public Property FormOK() As Boolean
        Get
            Return m_OK
        End Get
        Set(ByVal v As Boolean)
            m_OK = v
        End Set
    End Property

    ''' <summary>
    ''' Clears the processor error text and both result flags, then hides the form so the caller
    ''' sees a cancelled result.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Try

            Me.pProcessor.sErrMsg = ""
            bOk = False
            m_OK = False
            Me.Hide()

        Catch ex As Exception
            ESRI.APWR.ApFramework.ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString, MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' <summary>
    ''' The body is empty, so the function returns the Boolean default, False.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ESRI.APWR.ApFramework.dCollection = Nothing) As Boolean

    End Function

    Private Sub ApUserForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Icon = MiscUtil.GetRASIcon

        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent

        ' Clearing first keeps a repeated Load from adding the four choices twice.
        cboInterpolation.Items.Clear()
        cboInterpolation.Items.Add("Left")
        cboInterpolation.Items.Add("Channel")
        cboInterpolation.Items.Add("Right")
        cboInterpolation.Items.Add("All")

        ' Index 1 preselects "Channel".
        cboInterpolation.SelectedIndex = 1

    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.APWR.ApFramework.dCollection) As Boolean

        ' Suggests an output name from the input name; for example, "XS1" gives "XS1Updated".
        txtApOutput1.Text = cboApInput1.Text & "Updated"

        Return True

    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged

        ' Same rule as BeforeDisplay, so any output name the user typed is replaced whenever the
        ' input layer changes.
        txtApOutput1.Text = cboApInput1.Text & "Updated"

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim lTimer As Long = Now.Ticks
        Dim i As Integer

        Try

            '*** Check the input and output names
            If Me.pProcessor.OutputNamesOK(Me.TxtOutputs) = False Then
                Exit Sub
            End If

            ' "NULL" in any case, an empty string or only spaces all count as no selection; each
            ' failed check shows a message and exits with m_OK unchanged.
            If cboApInput1.Text.ToUpper = "NULL" OrElse cboApInput1.Text.Trim.Length = 0 Then
                MsgBox("Select XS Cutline Profiles layer!", , "TelnoVik")
                Exit Sub
            End If

            If cboApInput2.Text.ToUpper = "NULL" OrElse cboApInput2.Text.Trim.Length = 0 Then
                MsgBox("Select Bathymetry Points layer!", , "TelnoVik")
                Exit Sub
            End If

            ' Only the length is tested, so a field name made of spaces passes.
            If cboElevationField.Text.Length = 0 Then
                MsgBox("Select a field for elevation for Bathymetry Points!", , "TelnoVik")
                Exit Sub
            End If

            ' The two extent layers are required only in bathymetry mode.
            If radBathymetry.Checked = True Then

                If cboApInput3.Text.ToUpper = "NULL" OrElse cboApInput3.Text.Trim.Length = 0 Then
                    MsgBox("Select Bathymetry Extent layer!", , "TelnoVik")
                    Exit Sub
                End If
                If cboApInput4.Text.ToUpper = "NULL" OrElse cboApInput4.Text.Trim.Length = 0 Then
                    MsgBox("Select XS Extent layer!", , "TelnoVik")
                    Exit Sub
                End If

            End If

            ' Bank mode requires the layer for whichever bank option is checked, plus a numeric
            ' snap tolerance.
            If radBanks.Checked = True Then
                If radBankLine.Checked = True Then
                    If cboApInput5.Text.ToUpper = "NULL" OrElse cboApInput5.Text.Trim.Length = 0 Then
                        MsgBox("Select Bank Lines layer!", , "TelnoVik")
                        Exit Sub
                    End If
                End If

                If radBankPoints.Checked = True Then
                    If cboApInput6.Text.ToUpper = "NULL" OrElse cboApInput6.Text.Trim.Length = 0 Then
                        MsgBox("Select Bank Points layer!", , "TelnoVik")
                        Exit Sub
                    End If
                End If
                ' IsNumeric accepts any numeric text, for example "0.5" or "-2".
                If IsNumeric(txtSnapTol.Text) = False Then
                    MsgBox("Enter a valid tolerance value!", , "TelnoVik")
                    Exit Sub
                End If

            End If

            Dim sOutput As String = txtApOutput1.Text
            If sOutput Is Nothing OrElse sOutput.Trim.Length = 0 Then
                MsgBox("Enter a valid output XS Cutlines layer name!", , "TelnoVik")
                Exit Sub
            End If

            Dim pFC As IFeatureLayer
            ' Only the cutline layer is looked up in the map here; the other inputs are checked by
            ' name alone.
            pFC = MiscUtil.GetLayerFromMap(m_map, cboApInput1.Text, esriDatasetType.esriDTFeatureClass)
            If pFC Is Nothing OrElse pFC.Valid = False Then
                MsgBox("Input XS Cutline Profiles layer does not exist!", , "TelnoVik")
                Exit Sub
            End If

            ' The processor receives the whole form; a return of 0 hides the form as a success,
            ' and any other value leaves it open for correction.
            i = pProcessor.InputProcessor(Me)

            If i = 0 Then
                bOk = True
                Me.Hide()
            Else
                bOk = False
                Exit Sub
            End If

            ' Reached only on the success path, after the form is hidden.
            m_OK = True

        Catch ex As Exception
            ESRI.APWR.ApFramework.ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString, MsgBoxStyle.OkOnly)
        End Try

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click

        Try

            If m_sHelpFileName <> "" Then
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    ' Otherwise same as F1 : help file + topic
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    ' Launch editor or browser with help file
                    Dim processID As Integer = GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If

            Else
                MsgBox(m_sHelpTopic)

            End If

        Catch ex As Exception

        End Try

    End Sub


    Public Property Map() As IMap
        Get
            Return m_map
        End Get
        Set(ByVal value As IMap)
            m_map = value
        End Set
    End Property


    Private Sub radBanks_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radBanks.CheckedChanged
        ' Bank mode enables the bank inputs, the tolerance and the interpolation choice, and
        ' disables the two extent inputs.
        Me.cboApInput3.Enabled = False
        Me.cboApInput4.Enabled = False
        Me.cboApInput5.Enabled = True
        Me.cboApInput6.Enabled = True
        Me.cboInterpolation.Enabled = True
        Me.txtSnapTol.Enabled = True
        Me.radBankLine.Enabled = True
        Me.radBankPoints.Enabled = True

    End Sub

    Private Sub radBathymetry_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radBathymetry.CheckedChanged
        ' Bathymetry mode does the reverse of radBanks_CheckedChanged.
        Me.cboApInput5.Enabled = False
        Me.cboApInput6.Enabled = False
        Me.cboInterpolation.Enabled = False
        Me.txtSnapTol.Enabled = False
        Me.radBankLine.Enabled = False
        Me.radBankPoints.Enabled = False
        Me.cboApInput3.Enabled = True
        Me.cboApInput4.Enabled = True

    End Sub


    Private Sub cboApInput2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput2.SelectedIndexChanged

        Try
            Dim sPtLayerName As String
            Dim pPtFL As IFeatureLayer
            Dim pPtFC As IFeatureClass
            Dim i As Integer

            ' An empty name leaves the previous field list in place.
            If cboApInput2.Text.Length = 0 Then Exit Sub

            pPtFL = MiscUtil.GetFeatureLayerFromMap(m_map, cboApInput2.Text)
            If pPtFL Is Nothing OrElse pPtFL.Valid = False Then
                MsgBox("Failed to get a valid bathymetry point layer!", , "TelnoVik")
                Exit Sub
            End If

            Dim bElevField As Boolean = False
            Dim sElevField As String = ""
            Dim sField As String

            pPtFC = pPtFL.FeatureClass

            cboElevationField.Items.Clear()
            ' Only integer, small integer, double and single fields are listed. For example,
            ' fields Depth (double), "Elevation" (double) and Name (string) give the list Depth
            ' and Elevation, with Elevation preselected because the name test ignores case.
            For i = 0 To pPtFC.Fields.FieldCount - 1
                If pPtFC.Fields.Field(i).Type = esriFieldType.esriFieldTypeInteger Or pPtFC.Fields.Field(i).Type = esriFieldType.esriFieldTypeSmallInteger Or _
                    pPtFC.Fields.Field(i).Type = esriFieldType.esriFieldTypeDouble Or pPtFC.Fields.Field(i).Type = esriFieldType.esriFieldTypeSingle Then
                    sField = pPtFC.Fields.Field(i).Name
                    If sField.ToUpper = "ELEVATION" Then
                        bElevField = True
                        sElevField = sField
                    End If
                    cboElevationField.Items.Add(sField)
                End If
            Next
            If bElevField = True Then
                cboElevationField.Text = sElevField
            End If

        Catch ex As Exception
            ESRI.APWR.ApFramework.ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString, MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' <summary>
    ''' The getter returns the stored name; the setter ignores its argument and copies the current
    ''' combo text.
    ''' </summary>
    Public Property BathymetryElevationField() As String
        Get
            Return m_elevationField
        End Get
        Set(ByVal value As String)
            m_elevationField = cboElevationField.Text
        End Set
    End Property

    Public Overrides Function Init(ByVal dUserFormParams As ESRI.APWR.ApFramework.dCollection, ByVal pApProgMgrIn As ESRI.APWR.ApFramework.ApProgworkMgr, ByVal pProcessorIn As ESRI.APWR.ApFramework.ApInputProcessor) As System.Drawing.Point

        ' The processor and manager references are kept in the base-class fields that pProcessor
        ' and pApProgMgr read.
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not Me.pApProgMgr Is Nothing Then
            ' Bit value 4 of the debug level turns on Init logging.
            If (ESRI.APWR.ApFramework.ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ESRI.APWR.ApFramework.ApConfigBasic.write2Log(Me.GetType.ToString + ", in Init()")
            End If
        End If

        sHelpTopic = dUserFormParams.GetValueString(ESRI.APWR.ApFramework.ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ESRI.APWR.ApFramework.ApConfigWork.K_HelpFileName, "")

        Dim pt As System.Drawing.Point
        Dim sTitle As String = dUserFormParams.GetValueString(ESRI.APWR.ApFramework.ApConfigWork.K_Title, "")
        ' An empty configured title falls back to "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        ' pt is never assigned, so the returned location is the default Point (0, 0).
        Return pt

    End Function


End Class
