' Collects the inputs for extracting Manning's n. The value can come either from a numeric field
' on the chosen feature layer or from a Manning table matched through a string land-use field.
' Choosing a layer in the first input combo rebuilds the numeric-field and land-use-field lists
' from that layer's fields. The two option buttons switch which of those controls are enabled. OK
' validates the chosen option and the output names, then passes the form to the processor stored
' by Init, hiding the form with bOk set to True only when processing succeeds.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto

Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.ArcGISCommun
Imports ESRI.APWR.ApFramework

Public Class frmXSManning
    Inherits ESRI.APWR.ApFramework.ApForm

    ''' <summary>
    ''' Read by cmdHelp, which shows this text in a message box when no help file name is set.
    ''' </summary>
    Public m_sHelpTopic As String
    Public m_sHelpFileName As String

    ''' <summary>
    ''' Clears the processor's error message and sets bOk False so the caller sees a cancel; Hide
    ''' keeps the form instance alive rather than disposing it.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            Me.pProcessor.sErrMsg = ""
            Me.bOk = False
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' The body is empty, so this always returns the Boolean default, False.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean

    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent

        ' Starts in field mode; the CheckedChanged handler enables cboFields and disables the
        ' table and land-use controls.
        optLandUseField.Checked = True
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Both lists are cleared first so fields from a previously chosen layer never remain; any
    ''' exception, such as a layer name that does not resolve, is reported by the Catch.
    ''' </summary>
    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        Try
            Dim pField As IField
            Dim pFields As IFields
            Dim pFeatLayer As IFeatureLayer
            Dim pFeatCls As IFeatureClass
            Dim iCounter As Integer

            cboFields.Items.Clear()
            cboLanduseField.Items.Clear()

            'Get the input dataset
            Dim sItem As String
            sItem = Me.CboInputs(0).Text

            ' The layer is looked up in the current map by the text shown in the first input
            ' combo.
            pFeatLayer = ApConfigWork.pApProgMgr.pUtils.GetpFeatureLayer(ApConfigWork.pApProgMgr.pMap, sItem, False)

            pFeatCls = pFeatLayer.FeatureClass
            pFields = pFeatCls.Fields
            For iCounter = 0 To pFields.FieldCount - 1
                pField = pFields.Field(iCounter)


                ' Only Double and Single fields can hold Manning values; the geodatabase geometry
                ' fields Shape_Length and Shape_Area are numeric too, so they are excluded by
                ' name.
                If pField.Type = esriFieldType.esriFieldTypeDouble Or pField.Type = esriFieldType.esriFieldTypeSingle Then
                    If pField.Name <> "Shape_Length" And pField.Name <> "Shape_Area" Then
                        cboFields.Items.Add(pField.Name)
                    End If

                End If

                'add landuse item if any
                If pField.Type = esriFieldType.esriFieldTypeString Then
                    ' Every string field is offered as a land-use field, independent of the
                    ' numeric check above.
                    cboLanduseField.Items.Add(pField.Name)
                End If

            Next
            ' The first numeric field, if any is listed, becomes the default selection.
            If cboFields.Items.Count > 0 Then
                cboFields.Text = cboFields.Items.Item(0)
            End If

            'if landuse layer is changed, then refesh land use field combobox
            If GeoRasNetConfig.g_sLUFieldName IsNot Nothing Then
                If cboLanduseField.Items.Contains(GeoRasNetConfig.g_sLUFieldName) Then
                    cboLanduseField.Text = GeoRasNetConfig.g_sLUFieldName
                End If

            Else
                cboLanduseField.Text = ""
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub


    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lTimer As Long = System.DateTime.Now.Ticks
        Dim iStatus As Integer
        Dim isOK As Boolean

        Try
            'check manning option
            If optLandUseField.Checked Then
                ' The literal text "Null" is treated the same as an empty selection.
                If Trim(cboFields.Text) = "Null" Or Trim(cboFields.Text) = "" Then
                    MsgBox("Manning field is invalid.", MsgBoxStyle.Information, "Extract Manning N")
                    Exit Sub
                End If
            End If

            ' Table mode needs both a Manning table and a land-use field to join on; the
            ' field-mode combo is not checked here.
            If optLUManTab.Checked Then
                If Trim(cboApInput2.Text) = "Null" Or Trim(cboApInput2.Text) = "" Then
                    MsgBox("Manning table is invalid.", MsgBoxStyle.Information, "Extract Manning N")
                    Exit Sub
                End If

                If cboLanduseField.Text.Trim.Length = 0 Then
                    MsgBox("Select a landuse field!", MsgBoxStyle.Information, "Extract Manning N")
                    Exit Sub
                End If
            End If

            'Check user specified output dataset names
            isOK = Me.pProcessor.OutputNamesOK(Me.TxtOutputs)

            ' Invalid output names stop here with the form still open for correction.
            If isOK = False Then Exit Sub

            'Process the user inputs
            iStatus = Me.pProcessor.InputProcessor(Me)
            ' A status of 0 means success; any other value leaves the form open with bOk False.
            If iStatus = 0 Then
                Me.bOk = True
                Me.Hide()
            Else
                Me.bOk = False
                Exit Sub
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType().ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try

    End Sub

    Public Property FormHelpTopic() As String
        Get
            Return m_sHelpTopic
        End Get
        Set(ByVal Value As String)
            m_sHelpTopic = Value
        End Set
    End Property
    Public Property FormHelpFileName() As String
        Get
            Return m_sHelpFileName
        End Get
        Set(ByVal Value As String)
            m_sHelpFileName = Value
        End Set
    End Property


    ''' <summary>
    ''' The two option handlers keep the field-mode and table-mode controls mutually exclusive.
    ''' </summary>
    Private Sub optLandUseField_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optLandUseField.CheckedChanged
        cboFields.Enabled = True
        cboApInput2.Enabled = False
        cboLanduseField.Enabled = False
    End Sub

    Private Sub optLUManTab_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optLUManTab.CheckedChanged
        cboFields.Enabled = False
        cboApInput2.Enabled = True
        cboLanduseField.Enabled = True
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If m_sHelpFileName <> "" Then
                ' A name containing .HLP, in any case, goes to a WinHelp partial-key search on the
                ' topic; any other file is opened through the shell's default association.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    ' Redirect to appropiate help file
                    Dim iRetCode As Integer
                    iRetCode = GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                ' With no help file configured, the topic string itself is the only help shown.
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Stores the form parameters, processor and program manager, then reads help settings and the
    ''' title from the parameters.
    ''' </summary>
    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        If Not pApProgMgr Is Nothing Then
            ' Bit value 4 of the debug level enables the Init trace line.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType().ToString() & ", in Init()")
            End If
        End If

        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim CurPos As System.Drawing.Point

        Dim sAppTitle As String
        sAppTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' A missing or empty title falls back to "Select input layers".
        sAppTitle = IIf(sAppTitle = "", "Select input layers", sAppTitle)


        Me.Text = sAppTitle

        ' CurPos is never assigned, so the returned point is the default (0, 0).
        Return CurPos

    End Function

End Class
