' A dialog that sets how GeoRAS preprocessing reads terrain: TIN or DEM, one surface or tiles, and
' whether symbology is updated. On load it reads IsTerrainTiled and IsTIN from the
' RASPreProcessSetup function node of the framework's configuration XML. It copies them into the
' shared GeoRasNetConfig flags and this form's fields, then checks the matching radio buttons. The
' radio handlers show, hide, enable or disable the three input combo boxes. On OK the choices go
' back into the shared flags and the XML, output names are checked, and the processor runs; the
' form hides only when that run returns 0.
Imports ESRI.APWR.ApFramework
Imports System.Windows
Imports ESRI.APWR.GISXDE.ArcGISCommun.ESRIUtils
Imports System.Windows.Forms
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Convert
Imports System.Environment
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Xml
Partial Public Class frmPreProLayerSetup
    Inherits ESRI.APWR.ApFramework.ApForm

#Region "Variables_and_default_settings"
    ''' <summary>
    ''' Help topic, used by cmdHelp as the WinHelp partial key, or shown in a message box when no
    ''' help file is set.
    ''' </summary>
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Help file path; a name containing ".HLP" in any case goes to WinHelp, and any other file is
    ''' opened through the shell.
    ''' </summary>
    Private m_sHelpFileName As String
    ''' <summary>
    ''' True when terrain is a TIN; set by the optTIN and optDEM handlers and by the IsTerrainTIN
    ''' setter.
    ''' </summary>
    Private m_IsTIN As Boolean
    ''' <summary>
    ''' True for tiled terrain; set by the optTiled and optSingle handlers and by the IsTerrainTiled
    ''' setter.
    ''' </summary>
    Private m_bIsTiled As Boolean
    ''' <summary>
    ''' Symbology choice, copied from chkSymbology when OK is pressed and exposed through
    ''' SetSymbology.
    ''' </summary>
    Private m_bUpdateSym As Boolean
#End Region

#Region "Event_procedures"
    ''' <summary>
    ''' Settings are saved to the XML before output names are checked, so a rejected name still
    ''' leaves the new tiled and TIN choices in the configuration.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        'Continue processing with the layer adjustments

        Dim lRetCode As Integer
        Dim bIsOK As Boolean
        Dim lStart As Long
        lStart = Date.Now.Ticks

        Try

            'Return what type of symbolization the user wants
            If chkSymbology.Checked = True Then
                m_bUpdateSym = True
            Else
                m_bUpdateSym = False
            End If

            'Flow path terrain is single or tiled?
            GeoRasNetConfig.g_bIsTiledPrePro = optTiled.Checked
            'TIN or DEM terrain data
            GeoRasNetConfig.g_bIsTINPrePro = optTIN.Checked

            'Update config file. pApProgMgr.XMLMgr add or modify XmlNode of "RASPreProcessSetup"
            Dim pxmlMgr As ApXmlMgr = pApProgMgr.XMLMgr
            Dim pxmlFncNode As XmlNode
            Dim pxmlParamNode As XmlNode
            Dim sNodeValue As String

            'update "RASPreProcessSetup" / IsTerrainTiles
            If GeoRasNetConfig.g_bIsTiledPrePro Then
                sNodeValue = "True"
            Else
                sNodeValue = "False"
            End If
            ' GetFunctionParamNode gives Nothing when the parameter is absent; then a new child is
            ' created and appended under the RASPreProcessSetup node. The value is stored as the
            ' text "True" or "False".
            pxmlParamNode = pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "RASPreProcessSetup", "IsTerrainTiled")
            If Not pxmlParamNode Is Nothing Then
                pxmlParamNode.InnerText = sNodeValue
            Else
                pxmlFncNode = pApProgMgr.GetFunctionNode(ApConfig.ConfigNodeName, "RASPreProcessSetup")
                pxmlParamNode = pxmlMgr.CreateNode("IsTerrainTiled")
                pxmlParamNode.InnerText = sNodeValue
                pxmlFncNode.AppendChild(pxmlParamNode)
            End If

            'update "RASPreProcessSetup" / IsTIN
            If GeoRasNetConfig.g_bIsTINPrePro Then
                sNodeValue = "True"
            Else
                sNodeValue = "False"
            End If
            pxmlParamNode = pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "RASPreProcessSetup", "IsTIN")
            If Not pxmlParamNode Is Nothing Then
                pxmlParamNode.InnerText = sNodeValue
            Else
                pxmlFncNode = pApProgMgr.GetFunctionNode(ApConfig.ConfigNodeName, "RASPreProcessSetup")
                pxmlParamNode = pxmlMgr.CreateNode("IsTIN")
                pxmlParamNode.InnerText = sNodeValue
                pxmlFncNode.AppendChild(pxmlParamNode)
            End If

            'Check that the output names are compliant to eGIS standards
            bIsOK = pProcessor.OutputNamesOK(TxtOutputs)

            ' With bad names the form stays open and bOk keeps its previous value.
            If Not bIsOK Then
                Exit Sub
            End If

            'Now call the main processing sub
            lRetCode = pProcessor.InputProcessor(Me)
            ' A return code of 0 means success. Hide keeps the form object alive, so the caller
            ' can still read bOk and the properties afterwards.
            If lRetCode = 0 Then
                bOk = True
                Hide()

            Else

                bOk = False
                Exit Sub
            End If

        Catch ex As Exception
            ' Any error is reported with the form's type name and the full exception text.
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, False)
        End Try

    End Sub

    ''' <summary>
    ''' The processor's error message is cleared so the caller sees a cancelled run with no leftover
    ''' error text.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        'End processing
        Try
            pProcessor.sErrMsg = ""
            bOk = False
            Hide()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' The body is empty, so the function returns the Boolean default, False.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ESRI.APWR.ApFramework.dCollection = Nothing) As Boolean

    End Function

    ''' <summary>
    ''' Loads the saved terrain settings and sets up the radio buttons and combo boxes to match
    ''' them.
    ''' </summary>
    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'May need to be loaded initially in sub initialization

        Try
            'Give this form the same icon and behavior as ArcMap
            Me.Icon = MiscUtil.GetRASIcon
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent

            Me.TabControl1.SelectedIndex = 0

            Dim pxmlMgr As ApXmlMgr = pApProgMgr.XMLMgr
            Dim pxmlParamNode As XmlNode = Nothing
            Dim sNodeValue As String

            pxmlParamNode = pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "RASPreProcessSetup", "IsTerrainTiled")
            If Not pxmlParamNode Is Nothing Then
                sNodeValue = pxmlParamNode.InnerText
            Else
                ' A missing parameter node counts as "False".
                sNodeValue = "False"
            End If
            ' The text is trimmed and upper-cased before comparing, so " true " gives True, while
            ' "1" or "yes" gives False.
            If UCase(Trim(sNodeValue)) = "TRUE" Then
                GeoRasNetConfig.g_bIsTiledPrePro = True
            Else
                GeoRasNetConfig.g_bIsTiledPrePro = False
            End If

            pxmlParamNode = pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "RASPreProcessSetup", "IsTIN")
            If Not pxmlParamNode Is Nothing Then
                sNodeValue = pxmlParamNode.InnerText
            Else
                sNodeValue = "False"
            End If
            If UCase(Trim(sNodeValue)) = "TRUE" Then
                GeoRasNetConfig.g_bIsTINPrePro = True
            Else
                GeoRasNetConfig.g_bIsTINPrePro = False
            End If

            m_IsTIN = GeoRasNetConfig.g_bIsTINPrePro
            m_bIsTiled = GeoRasNetConfig.g_bIsTiledPrePro

            'Terrain data initial setting
            m_IsTIN = GeoRasNetConfig.g_bIsTINPrePro
            m_bIsTiled = GeoRasNetConfig.g_bIsTiledPrePro
            ' Setting Checked raises CheckedChanged only when the value changes. The handlers are
            ' therefore also called directly, so the combo box states are applied even if the
            ' button was already checked.
            If m_IsTIN = True Then
                optTIN.Checked = True
                optTIN_CheckedChanged(sender, e)
            Else
                optDEM.Checked = True
                optDEM_CheckedChanged(sender, e)
            End If

            If m_bIsTiled = True Then
                optTiled.Checked = True
                optTiled_CheckedChanged(sender, e)
            Else
                optSingle_CheckedChanged(sender, e)
                optSingle.Checked = True
            End If

        Catch ex As Exception
            ' Load errors go only to debug output, and the controls keep their designer state.
            Debug.Print(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Sets a fixed title. When this runs after Init, it replaces the caption Init took from the
    ''' form parameters.
    ''' </summary>
    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.APWR.ApFramework.dCollection) As Boolean
        'Sets the dialog title
        Me.Text = "Layer Setup for GARNEMEX-RAS PreProcessing"

        Return True
    End Function

    Public Property FormHelpFile() As String
        Get
            Return m_sHelpFileName
        End Get
        Set(ByVal Value As String)
            m_sHelpFileName = Value
        End Set
    End Property

    Public Property FormHelpTopic() As String
        Get
            Return m_sHelpTopic
        End Get
        Set(ByVal Value As String)
            m_sHelpTopic = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter also checks the matching radio button. That raises its CheckedChanged handler,
    ''' which updates the combo boxes.
    ''' </summary>
    Public Property IsTerrainTIN() As Boolean
        Get
            Return m_IsTIN
        End Get
        Set(ByVal Value As Boolean)
            m_IsTIN = Value
            If m_IsTIN Then
                optTIN.Checked = True
            Else
                optDEM.Checked = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' As with IsTerrainTIN, checking the button raises the handler that enables or disables the
    ''' combo boxes for single or tiled terrain.
    ''' </summary>
    Public Property IsTerrainTiled() As Boolean
        Get
            Return m_bIsTiled
        End Get
        Set(ByVal Value As Boolean)
            m_bIsTiled = Value
            If m_bIsTiled Then
                optTiled.Checked = True
            Else
                optSingle.Checked = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' A plain accessor; cmdOK_Click overwrites the value from the checkbox.
    ''' </summary>
    Public Property SetSymbology() As Boolean
        Get
            Return m_bUpdateSym
        End Get
        Set(ByVal Value As Boolean)
            m_bUpdateSym = Value
        End Set
    End Property

    ''' <summary>
    ''' For TIN terrain only cboApInput1 is visible and enabled. BringToFront places it above
    ''' cboApInput2.
    ''' </summary>
    Private Sub optTIN_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optTIN.CheckedChanged

        Try
            m_IsTIN = True
            cboApInput2.Enabled = False
            cboApInput2.Visible = False
            cboApInput1.Enabled = True
            cboApInput1.Visible = True
            cboApInput1.BringToFront()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' For DEM terrain this mirrors the TIN handler: cboApInput2 is shown and brought to front, and
    ''' cboApInput1 is hidden.
    ''' </summary>
    Private Sub optDEM_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDEM.CheckedChanged

        Try
            m_IsTIN = False
            cboApInput1.Visible = False
            cboApInput1.Enabled = False
            cboApInput2.Enabled = True
            cboApInput2.Visible = True
            cboApInput2.BringToFront()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Single terrain disables the tile input cboApInput3 and re-enables both terrain combos and
    ''' the TIN/DEM choice. Which terrain combo is visible is still set by the TIN/DEM handlers.
    ''' </summary>
    Private Sub optSingle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optSingle.CheckedChanged

        Try
            m_bIsTiled = False
            cboApInput3.Enabled = False
            cboApInput1.Enabled = True
            cboApInput2.Enabled = True
            optTIN.Enabled = True
            optDEM.Enabled = True
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Tiled terrain enables only cboApInput3 and locks the TIN/DEM choice. That choice is still
    ''' saved as IsTIN when OK is pressed.
    ''' </summary>
    Private Sub optTiled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optTiled.CheckedChanged

        Try
            m_bIsTiled = True
            cboApInput3.Enabled = True
            cboApInput1.Enabled = False
            cboApInput2.Enabled = False
            optTIN.Enabled = False
            optDEM.Enabled = False
        Catch ex As Exception
        End Try

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        'Open the correct help file and navigate to the correct topic
        Try
            ' Without a help file, the topic text itself is shown in a message box.
            If m_sHelpFileName <> "" Then

                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then

                    ' Any path containing ".HLP" uses a WinHelp partial-key search for the topic;
                    ' other files are opened with the shell "open" verb.
                    GeoRasNetConfig.WinHelpSearch(Me.Handle.ToInt64, m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else

                    Dim lResult As Integer

                    lResult = GeoRasNetConfig.ShellExecute(Me.Handle.ToInt64, "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If

            Else
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Stores the form parameters, processor and program manager, and takes the help settings and
    ''' caption from the parameters.
    ''' </summary>
    Public Overloads Overrides Function Init(ByVal dUserFormParams As ESRI.APWR.ApFramework.dCollection, ByVal pApProgMgrIn As ESRI.APWR.ApFramework.ApProgworkMgr, ByVal pProcessorIn As ESRI.APWR.ApFramework.ApInputProcessor) As System.Drawing.Point

        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' Bit 4 of the debug level turns on logging of the Init call.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
            End If
        End If

        'Get the help topic and file name from the registry
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")


        Dim pFormLocation As System.Drawing.Point

        Dim sFormCaption As String
        sFormCaption = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")

        ' An empty or missing title falls back to "Select input layers".
        sFormCaption = IIf(sFormCaption = "", "Select input layers", sFormCaption)
        Me.Text = sFormCaption

        ' pFormLocation is never assigned, so the function returns the default Point (0, 0).
        Return pFormLocation

    End Function
#End Region

End Class
