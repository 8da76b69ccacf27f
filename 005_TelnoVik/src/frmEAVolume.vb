' Collects a slice count and a slice factor for a storage-area volume step, then hands the form to
' the input processor. Init runs first and stores the form parameters, the processor, the program
' manager, the help settings and the title. Load and BeforeDisplay fill the slice count and name
' the terrain input TIN or GRID from shared globals. OK checks the input, writes the values to
' globals and to the RASPreProcessSetup XML config node, checks the output names, then runs the
' processor. OK and Cancel set bOk to record the outcome and hide the form rather than close it.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.APWR.ApFramework
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.Framework
Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesFile

Public Class frmEAVolume
    Inherits ApForm

    Public m_sHelpFileName As String
    Public m_sHelpTopic As String
    ''' <summary>
    ''' Slider value in tenths. It stays 0.0 until OK is pressed or the SliceFactor property is set.
    ''' </summary>
    Private m_SliceFactor As Double = 0.0
    ''' <summary>
    ''' One tooltip instance, shared by both slider handlers so each update replaces the text.
    ''' </summary>
    Private pToolTip As New ToolTip

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim lOutputLayerCnt As Integer
        Dim lTicks0 As Long
        Dim sErr As String
        Dim i As Integer
        Dim bNamesOK As Boolean
        lTicks0 = DateTime.Now.Ticks
        Dim ParamNode As Xml.XmlNode
        Try
            Dim bInputOK As Boolean
            bInputOK = True

            If Not IsNumeric(Me.txtSliceCount.Text) Then
                bInputOK = False
                MsgBox("Error, slice count is not a number")
                Exit Sub
            End If

            ' A value can pass IsNumeric and still be a decimal: "2.5" becomes 2 through CInt's
            ' banker's rounding. A value too large for Integer throws and is reported by the Catch
            ' below.
            If CInt(Me.txtSliceCount.Text) <= 0 Then
                bInputOK = False
                MsgBox("Error, slice count is not valid")
                Exit Sub
            End If

            ' For example, slider value 7 gives 0.7, which is also copied to the storage-area
            ' global.
            m_SliceFactor = sliderSliceFactor.Value * 0.1
            g_sliceFactor4StorageArea = m_SliceFactor

            If Not IsNumeric(Me.txtSliceCount.Text) Then
                bInputOK = False
                MsgBox("Error, slice count is not a number")
                Exit Sub
            End If

            g_StorageAreaElevCheckbox = False
            ' Only the checkbox state reaches the global; the False set just above is overwritten.
            g_StorageAreaElevCheckbox = chkUserElev.Checked


            With ApConfigWork.pApProgMgr.XMLMgr

                Dim parentNode As Xml.XmlNode
                Dim pNode As Xml.XmlNode
                Dim sVal As String
                Dim sParamName As String

                If Trim(Me.txtSliceCount.Text) = "" Then

                Else
                    ' Sets the global slice count and persists it: an existing SliceCount param
                    ' node is updated, otherwise a new element is appended under the
                    ' RASPreProcessSetup function node.
                    GeoRasNetConfig.g_iSliceCount = CInt(Me.txtSliceCount.Text)
                    sVal = Me.txtSliceCount.Text
                    pNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup", "SliceCount", "", "")
                    If Not pNode Is Nothing Then
                        pNode.InnerText = sVal
                    Else
                        parentNode = ApConfigWork.pApProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup", "")
                        sParamName = "SliceCount"
                        pNode = .CreateNode(sParamName, Nothing, Xml.XmlNodeType.Element, Nothing)
                        pNode.InnerText = sVal
                        parentNode.AppendChild(pNode)
                    End If
                End If
            End With

            ' When the names fail this check, nothing else happens here: the form stays open and
            ' bOk is left unchanged.
            bNamesOK = pProcessor.OutputNamesOK(Me.TxtOutputs)
            If bNamesOK Then

                ' The form hides with bOk True only when the processor returns 0. An error (-1) or
                ' any output count leaves the form open with bOk False.
                lOutputLayerCnt = pProcessor.InputProcessor(Me)
                '-1 error, otherwise return output layer count, 0 no output, no error
                If lOutputLayerCnt = 0 Then
                    bOk = True
                    Me.Hide()
                Else
                    bOk = False
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            ' Any exception, including a failed conversion or a missing parent config node, is
            ' shown with the form's type name and the form stays open.
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)

        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Clears the processor message so a caller checking it after Cancel sees no stale
            ' error.
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ESRI.APWR.ApFramework.dCollection = Nothing) As Boolean

    End Function
    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Icon = MiscUtil.GetRASIcon()

        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = Windows.Forms.FormStartPosition.CenterParent

        MiscUtil.GetPreProTerrainOptions()

        ' A zero count is treated as unset and defaults to 10 before it is shown.
        If GeoRasNetConfig.g_iSliceCount = 0 Then GeoRasNetConfig.g_iSliceCount = 10
        Me.txtSliceCount.Text = GeoRasNetConfig.g_iSliceCount

        If GeoRasNetConfig.g_bIsTINPrePro Then
            Me.lblApInput2.Text = "Terrain TIN"
        Else
            Me.lblApInput2.Text = "Terrain GRID"
        End If

    End Sub

    ''' <summary>
    ''' Relabels the terrain input on every display, since the TIN/GRID flag is global and can
    ''' change between showings. It always allows the display.
    ''' </summary>
    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.APWR.ApFramework.dCollection) As Boolean

        If GeoRasNetConfig.g_bIsTINPrePro Then
            Me.lblApInput2.Text = "Terrain TIN"
        Else
            Me.lblApInput2.Text = "Terrain GRID"
        End If

        Return True

    End Function


    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Reads SliceCount from the XML config. It returns 10 when the node is missing, empty or
    ''' non-numeric, or when any error jumps to L0. The numeric test uses the raw text, but the
    ''' conversion uses the trimmed text.
    ''' </summary>
    Private Function GetSliceCount() As Integer
        On Error GoTo L0
        Dim ParamNode As Xml.XmlNode
        Dim sVal As String

        ParamNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup", "SliceCount", "", "")
        If Not ParamNode Is Nothing Then
            sVal = Trim(ParamNode.InnerText)
            If Len(ParamNode.InnerText) > 0 And IsNumeric(ParamNode.InnerText) Then
                Return CInt(sVal)
            Else
                Return 10

            End If

        Else
            Return 10
        End If
L0:

        Return 10

    End Function


    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If m_sHelpFileName <> "" Then

                ' The .HLP test ignores case. Those files open with a WinHelp partial-key search
                ' on the topic; any other file is opened by the shell. With no file name, only the
                ' topic text is shown. Errors here are silently ignored.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception

        End Try

    End Sub
    Public Property SliceFactor() As Double
        Get
            Return m_SliceFactor
        End Get
        Set(value As Double)
            m_SliceFactor = value
        End Set
    End Property

    Private Sub btnSliceFactor_Click(sender As Object, e As EventArgs) Handles btnSliceFactor.Click
        ' Shown modally and disposed once closed, so each click creates a fresh dialog.
        Dim sliceHelp = New frmSliceHelp()
        sliceHelp.ShowDialog()
        sliceHelp.Dispose()

    End Sub

    Private Sub sliderSliceFactor_MouseMove(sender As Object, e As MouseEventArgs) Handles sliderSliceFactor.MouseMove
        Try
            ' Uses the same tenths scaling as OK, so the tooltip previews the factor that will be
            ' saved.
            pToolTip.SetToolTip(Me.sliderSliceFactor, sliderSliceFactor.Value * 0.1)
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
    End Sub

    Private Sub sliderSliceFactor_Move(sender As Object, e As EventArgs) Handles sliderSliceFactor.Move
        Try
            pToolTip.SetToolTip(Me.sliderSliceFactor, sliderSliceFactor.Value * 0.1)
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As dCollection,
        ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point

        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' Logging happens only when bit 4 of the debug level is set.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then ApConfigBasic.write2Log(Me.GetType.ToString + ", in Init()")
        End If

        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        Dim p As New System.Drawing.Point
        Dim sTitle As String
        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty title falls back to "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        ' Returns a default Point (0,0); no position is computed.
        Return p
    End Function
End Class
