' A dialog collects an input selection from a combo box and names the output after it by appending
' "3D". Init must run first: it stores the parameter collection and processor, reads help
' settings, and sets the title. OK validates the output names, then hands the whole form to the
' processor. The result is reported through bOK before the form hides. Cancel also hides the form,
' but with bOK False and the error message cleared.
Imports ESRI.APWR
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.APWR.GISXDE.Utils

Public Class frmLateralStrAll
    'Ap input and output parameters and Values
    'Note in Display sub select item for combobox will be loaded

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Try
            pProcessor.sErrMsg = ""
            ' False tells the caller the dialog was dismissed, and Hide keeps the form object
            ' alive so the flag can still be read.
            bOK = False
            Me.Hide()
            Exit Sub
        Catch ex As Exception
            Call ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString())
        End Try
    End Sub

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean

    End Function

    Private Sub ApUserForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = GetRASIcon()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        ' The output name is derived from the current selection, so an input of "Roads" gives
        ' "Roads3D".
        txtApOutput1.Text = cboApInput1.Text & "3D"
        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboApInput1.SelectedIndexChanged
        ' This keeps the output name in step with each new selection.
        txtApOutput1.Text = cboApInput1.Text & "3D"
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Const methodName As String = "cmdOK_Click"
        Dim lStartTicks As Long = DateTime.Now.Ticks
        Dim iRet As Integer
        Dim bRet As Boolean

        Try
            ' If the names fail the check, the form stays open and bOK is left unchanged.
            bRet = pProcessor.OutputNamesOK(TxtOutputs)
            If Not bRet Then
                Return
            End If
            iRet = pProcessor.InputProcessor(Me)
            ' Only a return code of 0 counts as success; any other code keeps the form open with
            ' bOK False.
            If iRet = 0 Then
                bOK = True
                Me.Hide()
            Else
                bOK = False
                Exit Sub
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString + ", " + ex.ToString())
        End Try
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        Const methodName As String = "Init"
        Dim sTitle As String
        Dim resultPoint As System.Drawing.Point
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' This tests bit 4 of the debug level, so a level of 5 (binary 101) logs and a level
            ' of 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", " & "in Init()")
            End If
        End If

        ' get help information
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to the default caption.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle
        Return resultPoint
    End Function


End Class
