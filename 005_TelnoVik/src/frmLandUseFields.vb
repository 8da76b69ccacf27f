' A dialog for choosing an input feature layer and one of its text fields, which hands validation
' to a shared input processor. Init stores the form parameters, processor and program manager, and
' sets the help values and the title. Choosing a layer refills the field list. OK checks the
' output names and then runs the processor. Only when the processor returns zero is bOk set and
' the form hidden, so the caller can read the result from the still-live form. Cancel clears bOk
' and the processor's error text before hiding.
Imports ESRI.APWR
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Catalog
Public Class frmLandUseFields
    Inherits ESRI.APWR.ApFramework.ApForm
     Public m_sHelpTopic As String
    Public m_sHelpFileName As String

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The output-name check runs first. If it fails, the handler returns with the form still open
    ''' and bOk unchanged, so the user can correct the names.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStartTicks As Long
        Dim rc As Integer
        Dim bResult As Boolean
        lStartTicks = Date.Now.Ticks()
        Try
            'check output names
            bResult = Me.pProcessor.OutputNamesOK(Me.TxtOutputs)
            If bResult = False Then Return

            'Do input processing. check inputs and make additional adjustments ,etc..

            rc = Me.pProcessor.InputProcessor(Me)
            ' A return code of zero is the only success value. Hide rather than Close keeps the
            ' form object alive for whoever displayed it.
            If rc = 0 Then
                Me.bOk = True
                Me.Hide()
            Else
                Me.bOk = False
                Return
            End If
        Catch ex As Exception
            ' Any exception is reported with the form's type name and the full exception text, and
            ' bOk keeps whatever value it had.
            ApFramework.ApConfigBasic.ShowMsg(Me.GetType().ToString() & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Clearing the processor's message means no earlier error text is left behind once the
            ' dialog is cancelled.
            Me.pProcessor.sErrMsg = ""
            Me.bOk = False
            Me.Hide()
        Catch ex As Exception
            ApFramework.ApConfigBasic.ShowMsg(Me.GetType().ToString() & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' With no body, this override returns False, the default Boolean.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ApFramework.dCollection = Nothing) As Boolean
    End Function

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ApFramework.dCollection) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the field list from the layer named in the first input combo. Only string-typed
    ''' fields are listed, and any string field named Shape_Length or Shape_Area is skipped.
    ''' </summary>
    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        Try
            cboFields.Items.Clear()
            Dim sTable As String = Me.CboInputs(0).Text
            Dim pMap As ESRI.ArcGIS.Carto.IMap = ApFramework.ApConfigWork.pApProgMgr.pMap
            Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer = ApFramework.ApConfigWork.pApProgMgr.pUtils.GetpFeatureLayer(pMap, sTable, False)
            ' Any exception from here on, including from the layer lookup, is swallowed by the
            ' empty Catch and leaves the field list cleared.
            Dim pFc As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFLayer.FeatureClass
            Dim i As Integer
            Dim len As Integer = pFc.Fields.FieldCount
            If len > 0 Then
                For i = 0 To len - 1
                    If pFc.Fields.Field(i).Type = esriFieldType.esriFieldTypeString Then
                        If pFc.Fields.Field(i).Name <> "Shape_Length" And pFc.Fields.Field(i).Name <> "Shape_Area" Then
                            cboFields.Items.Add(pFc.Fields.Field(i).Name)
                        End If
                    End If
                Next
            End If
            ' If no string field was added, setting index 0 on the empty list throws, and the
            ' empty Catch swallows it.
            cboFields.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cboApInput2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFields.SelectedIndexChanged

    End Sub

    Private Sub txtApOutput1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtApOutput1.TextChanged

    End Sub

    Public Property FormHelpTopic() As String
        Get
            Return m_sHelpTopic
        End Get
        Set(ByVal value As String)
            m_sHelpTopic = value
        End Set
    End Property

    Public Property FormHelpFileName() As String
        Get
            Return m_sHelpFileName
        End Get
        Set(ByVal value As String)
            m_sHelpFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Removes the maximize and minimize buttons and centres the form on its parent.
    ''' </summary>
    Private Sub frmLandUseFields_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>
    ''' A help file name containing .HLP, in any case, triggers a WinHelp partial-key search for the
    ''' topic. Any other file name is shell-opened. With no file name, the topic text is shown in a
    ''' message box. Errors are ignored.
    ''' </summary>
    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If Me.m_sHelpFileName <> "" Then
                If InStr(UCase(Me.m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, Me.m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, Me.m_sHelpTopic)
                Else
                    Dim lRes As Integer = GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, "open", Me.m_sHelpFileName, 1, 1, GeoRasNetConfig.SW_NORMAL)
                End If
            Else
                MsgBox(Me.m_sHelpTopic)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Init has no Return statement, so it yields the default Point, which is (0,0).
    ''' </summary>
    Public Overrides Function Init(ByVal dUserFormParams As ApFramework.dCollection, ByVal pApProgMgrIn As ApFramework.ApProgworkMgr, ByVal pProcessorIn As ApFramework.ApInputProcessor) As System.Drawing.Point
        Me.dFormParams = dUserFormParams
        Me.m_pProcessor = pProcessorIn
        Me.m_pApProgMgr = pApProgMgrIn
        If Not (Me.pApProgMgr Is Nothing) Then
            ' Bit 4 of the debug level turns on logging. For example, level 5 (binary 101) And 4
            ' gives 4, so it logs, while level 3 And 4 gives 0, so it does not.
            If (ApFramework.ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApFramework.ApConfigBasic.write2Log(Me.GetType().ToString() & ", in Init()")
            End If
        End If

        Me.sHelpTopic = dUserFormParams.GetValueString(ApFramework.ApConfigWork.K_HelpTopic, "") ' set public properties
        Me.sHelpFileName = dUserFormParams.GetValueString(ApFramework.ApConfigWork.K_HelpFileName, "") ' set public properties

        Dim pPoint As System.Drawing.Point

        Dim sTitle As String = dUserFormParams.GetValueString(ApFramework.ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to the default caption.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

    End Function

End Class
