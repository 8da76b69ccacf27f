' Collects a terrain slice count, a slice factor and an elevation checkbox choice before a
' storage-area run, and hands the form to the input processor. On load the slice count comes from
' the shared global, with 10 as the default, and the terrain label reads TIN or GRID. Init stores
' the parameter collection, processor and program manager and sets the title. OK validates the
' count, writes the settings to globals and the XML configuration, checks output names, then runs
' the processor and hides the form only when it succeeds. Cancel clears the processor's error
' message and hides the form, and bOk records which outcome occurred.
Imports System.Xml
Imports ESRI.APWR.ApFramework

Public Class frmAllStorArea
    'Slice factor.. new for 2.1 release

    Public m_sHelpFileName As String
    Public m_sHelpTopic As String
    ''' <summary>
    ''' Set on OK from the slider value times 0.1, so a slider at 7 gives 0.7. It is also exposed
    ''' through SliceFactor.
    ''' </summary>
    Private m_SliceFactor As Double = 0
    Private pToolTip As New ToolTip

    ''' <summary>
    ''' Each failing step returns early and leaves the form shown: validation, then settings, then
    ''' output names, then the processor.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStartTime As Long
        lStartTime = DateTime.Now.Ticks
        Dim iRet As Integer

        Try
            Dim bValid As Boolean = True
            ' IsNumeric accepts values such as "2.5", which CInt then rounds. A number too large
            ' for an Integer throws and is reported by the Catch below.
            If Not IsNumeric(txtSliceCount.Text()) Then
                bValid = False
                MsgBox("Error, slice count is not a number")
                Return
            End If
            ' Rejects zero and negative counts such as "0" or "-3".
            If CInt(txtSliceCount.Text()) <= 0 Then
                bValid = False
                MsgBox("Error, slice count is not valid")
                Return
            End If

            'New for 2.1, Get Slice Factor and pass it to the storage area 
            'tool in GeoRasStorAreaFunction.vb

            m_SliceFactor = sliderSliceFactor.Value * 0.1
            g_sliceFactor4StorageArea = m_SliceFactor


            ' The checkbox state is copied to the shared global on every OK.
            g_StorageAreaElevCheckbox = False
            g_StorageAreaElevCheckbox = chkUserElev.Checked

            Dim pApXmlMgr As ApXmlMgr = ApConfigWork.pApProgMgr.XMLMgr
            Dim pFuncsParamNode As XmlNode
            Dim pFuncNode As XmlNode
            Dim pSegNode As XmlNode
            Dim sNdName As String
            Dim pdParamCol As dCollection
            Dim pNdType As XmlNodeType
            Dim pXMLDOMDoc As XmlDocument
            Dim sTmp As String
            Dim bRet As Boolean

            If Trim(txtSliceCount.Text()) <> "" Then
                g_iSliceCount = CInt(txtSliceCount.Text())
                sTmp = txtSliceCount.Text()
                ' If a SliceCount parameter already exists under RASPreProcessSetup, its text is
                ' overwritten. Otherwise a new SliceCount element is created and appended to that
                ' function's node.
                pFuncsParamNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), _
                                                        "RASPreProcessSetup", "SliceCount", "", "")
                If Not pFuncsParamNode Is Nothing Then
                    pFuncsParamNode.InnerText = sTmp
                Else
                    pFuncNode = ApConfigWork.pApProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup", "")
                    pFuncsParamNode = pApXmlMgr.CreateNode("SliceCount", Nothing, XmlNodeType.Element, Nothing)
                    pFuncsParamNode.InnerText = sTmp
                    pFuncNode.AppendChild(pFuncsParamNode)
                End If
            End If

            ' When the output names are rejected, the form stays open and the processor is not
            ' run.
            bRet = pProcessor.OutputNamesOK(TxtOutputs())
            If Not bRet Then Return

            ' A return of zero means the processor succeeded, and only then is the form hidden
            ' with bOk True.
            iRet = pProcessor.InputProcessor(Me)
            If iRet = 0 Then
                bOk = True
                Me.Hide()
            Else
                bOk = False
                Return
            End If

        Catch ex As Exception
            ShowMsg(Me.GetType.ToString & ", " & ex.ToString(), MsgBoxStyle.OkOnly, "", False, -1)
        End Try
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()
        Catch ex As Exception
            ShowMsg(Me.GetType.ToString & ", " & ex.ToString(), MsgBoxStyle.OkOnly, "", False, -1)
        End Try
    End Sub
    ''' <summary>
    ''' The body is empty, so this returns the default value False.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean
    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Icon = MiscUtil.GetRASIcon
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Call GetPreProTerrainOptions()
        ' A global count of zero means nothing has been set yet, so 10 is used.
        If g_iSliceCount = 0 Then g_iSliceCount = 10
        txtSliceCount.Text = g_iSliceCount
        If GeoRasNetConfig.g_bIsTINPrePro Then
            lblApInput2.Text = "Terrain TIN"
        Else
            lblApInput2.Text = "Terrain GRID"
        End If
    End Sub
    ''' <summary>
    ''' Sets the label again on each display, so it follows the current TIN or GRID flag. It always
    ''' allows the display by returning True.
    ''' </summary>
    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        If GeoRasNetConfig.g_bIsTINPrePro Then
            lblApInput2.Text = "Terrain TIN"
        Else
            lblApInput2.Text = "Terrain GRID"
        End If
        Return True
    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Reads the stored SliceCount from the configuration. It returns 10 when the node is missing,
    ''' empty or non-numeric, and on any error it jumps to L0 and keeps the value set so far. For
    ''' example, "  12 " is trimmed and gives 12.
    ''' </summary>
    Private Function GetSliceCount() As Integer

        Dim pNode As XmlNode
        Dim sTmp As String
        GetSliceCount = 10
        On Error GoTo L0

        pNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "RASPreProcessSetup", "SliceCount", "", "")
        If Not pNode Is Nothing Then
            sTmp = Trim(pNode.InnerText)
            If Len(pNode.InnerText) > 0 And IsNumeric(pNode.InnerText) Then
                GetSliceCount = CInt(sTmp)
            Else
                Return 10
            End If
        Else
            Return 10
        End If
L0:
    End Function

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Dim Res As Integer

        Try
            ' A file name containing .HLP opens WinHelp with a partial-key search on the topic.
            ' Any other file is opened through ShellExecute, and an empty file name shows the
            ' topic text in a message box. Exceptions here are ignored.
            If Not m_sHelpFileName = "" Then
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    Call GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    Res = GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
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
        Set(ByVal Value As Double)
            m_SliceFactor = Value
        End Set
    End Property

    Private Sub btnSliceFactor_Click(sender As Object, e As EventArgs) Handles btnSliceFactor.Click
        Dim frm As New frmSliceHelp
        frm.ShowDialog()
    End Sub

    Private Sub sliderSliceFactor_MouseMove(sender As Object, e As Windows.Forms.MouseEventArgs) Handles sliderSliceFactor.MouseMove
        Try
            ' Shows the factor on the same scale used on OK, so a slider value of 5 shows 0.5.
            pToolTip.SetToolTip(sliderSliceFactor, (sliderSliceFactor.Value * 0.1))
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub sliderSliceFactor_Move(sender As Object, e As EventArgs) Handles sliderSliceFactor.Move
        Try
            pToolTip.SetToolTip(sliderSliceFactor, (sliderSliceFactor.Value * 0.1))
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Reads the help topic, help file name and title from the parameter collection. An empty title
    ''' becomes "Select input layers". The returned Point is always a new, unset Point.
    ''' </summary>
    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, _
                            ByVal pProcessorIn As ApInputProcessor) As Drawing.Point

        Dim pt As New Point

        dFormParams = dUserFormParams

        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' Tests the bit with value 4, so a debug level of 6 logs and a level of 3 does not.
            If (ProgDebugLevel And 4) = 4 Then
                write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")


        Dim sTitle As String
        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)

        Me.Text = sTitle

        Return pt
    End Function

End Class
