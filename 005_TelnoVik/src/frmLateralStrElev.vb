' Runs a dialog that derives an output name by appending "3D" to the selected input text, then
' passes the form to the input processor. Init stores the form parameters, processor and program
' manager, and sets the help topic and title. OK first checks the output names, then runs the
' processor, and hides the form only on success. Both buttons report the outcome through bOk, and
' any exception is shown in a message box.
Imports ESRI.APWR.ApFramework
Imports ESRI.ArcGIS.esriSystem

Public Class frmLateralStrElev
    Inherits ApForm

    ''' <summary>
    ''' Clears the processor's error message and sets bOk to False before hiding, so a cancel never
    ''' reports success.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            pProcessor.sErrMsg = ""
            bOk = False
            Hide()
        Catch ex As Exception
            Call ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' The empty body returns the default value False.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean
    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        ' Selecting "Laterals" gives an output of "Laterals3D". The same rule runs again whenever
        ' the selection changes.
        txtApOutput1.Text = cboApInput1.Text & "3D"
        Return True   'make sure to return "True", otherwise the form won't show up.
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        txtApOutput1.Text = cboApInput1.Text & "3D"
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim tickStart As Long = Date.Now.Ticks
        Dim iRetCode As Integer
        Dim bNamesOK As Boolean

        Try
            'Check if all the outputs are missing.  See if the user would like to overwrite them.
            bNamesOK = pProcessor.OutputNamesOK(TxtOutputs)
            ' On a rejected name the form stays open and bOk is left unchanged.
            If Not bNamesOK Then
                Exit Sub
            End If

            iRetCode = pProcessor.InputProcessor(Me)

            ' Only a return code of zero counts as success. Any other code keeps the form open
            ' with bOk False.
            If iRetCode = 0 Then
                bOk = True
                Hide()
            Else
                bOk = False
                Exit Sub
            End If

        Catch ex As Exception
            Call ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As Point
        dFormParams = dUserFormParams

        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        ' Logs only when a manager is supplied and bit 4 of the debug level is set.
        If Not (pApProgMgr Is Nothing) Then
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If


        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim loc As System.Drawing.Point

        Dim sTitle As String = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to the default text.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        ' loc is never assigned, so the default Point (0,0) is returned.
        Return loc
    End Function

End Class
