' Dialog that lets the user pick an input layer and names the output after it by appending "3D".
' Init stores the parameter collection, processor and program manager, then reads the help
' settings and the caption. OK checks the output names and then hands this form to the processor's
' InputProcessor. A zero result sets bOk True and hides the form. Cancel clears the processor's
' error message and sets bOk False. Hiding rather than closing keeps the form and bOk readable by
' whoever showed it.
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem.UnitConverter
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.APWR.ApFramework
Imports ESRI.APWR.GISXDE
Imports ESRI.APWR.GISXDE.UtilFunctions
Imports ESRI.APWR.GISXDE.Utils


Partial Public Class frmXSElev

    Inherits ESRI.APWR.ApFramework.ApForm
    'implementation
    Public m_sHelpFileName As String  ' full filename with extension i.e.(c:\data\sample.doc)
    Public m_sHelpTopic As String  ' help keyword for wild card search in help

    ''' <summary>
    ''' Clearing sErrMsg stops a message left over from an earlier OK attempt from reaching the
    ''' caller after a cancel.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Try
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString(), MsgBoxStyle.OkOnly, "", False, -1L)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' The body is empty, so the function returns False, the default value for a Boolean.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As ESRI.APWR.ApFramework.dCollection = Nothing) As Boolean

    End Function

    Private Sub ApUserForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Without minimize or maximize buttons, the form behaves as a fixed dialog centered on its
        ' parent.
        Me.Icon = MiscUtil.GetRASIcon()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent


    End Sub

    Public Overrides Function BeforeDisplay(ByVal dFormParams As ESRI.APWR.ApFramework.dCollection) As Boolean

        ' This sets the default output name, for example an input of "terrain" gives "terrain3D";
        ' the SelectedIndexChanged handler repeats it whenever the choice changes.
        txtApOutput1.Text = cboApInput1.Text & "3D"
        Return True

    End Function

    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput1.SelectedIndexChanged
        txtApOutput1.Text = cboApInput1.Text & "3D"
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim ticks As Long = System.DateTime.Now.Ticks
        Dim check As Integer
        Try
            Dim bOutputNamesOK As Boolean
            ' If the names are rejected, the form stays open and bOk keeps its previous value.
            bOutputNamesOK = pProcessor.OutputNamesOK(TxtOutputs)
            If bOutputNamesOK = False Then
                Exit Sub
            End If

            ' Only a zero return counts as success; any other value leaves the dialog open with
            ' bOk False so the user can correct the inputs.
            check = pProcessor.InputProcessor(Me)
            If check = 0 Then
                bOk = True
                Me.Hide()
            Else
                bOk = False
            End If
        Catch ex As Exception
            ' The message shows the form's type name and the full exception text, and the dialog
            ' stays open.
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString(), MsgBoxStyle.OkOnly, "", False, -1L)
            Exit Sub
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click

        Dim iResult As Integer
        Try

            If m_sHelpFileName <> "" Then
                ' The test ignores case, so "Guide.hlp" opens through a WinHelp partial-key search
                ' on the topic. Any other file type is opened by the shell with its associated
                ' application.
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    'call win help api function
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    iResult = GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), _
                                           "open", _
                                           m_sHelpFileName, _
                                           1, _
                                           1, _
                                           WindowShow.SW_SHOWNORMAL)
                End If
            Else
                ' With no help file set, the topic string is shown in a message box.
                MsgBox(m_sHelpTopic) 'help file has not been set, display available topics
            End If

        Catch ex As Exception
            'general error
        End Try

    End Sub

    Public Overrides Function Init(ByVal dUserFormParams As ESRI.APWR.ApFramework.dCollection, _
                                ByVal pApProgMgrIn As ApProgworkMgr, _
                                ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point

        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn

        If Not pApProgMgr Is Nothing Then
            ' This is a bitmask test, so a level of 6 (binary 110) includes bit 4 and logs the
            ' entry, while a level of 3 does not.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log(Me.GetType.ToString() + ", in Init()")
            End If
        End If

        'help file and the active topic
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
        ' pPoint is never assigned, so Init returns a Point with X and Y both zero.
        Dim pPoint As System.Drawing.Point

        'set the form caption 
        Dim sTitle As String
        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        ' An empty or missing title falls back to "Select input layers".
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle

        'just use defualt locaiton at this time
        Return pPoint

    End Function


End Class
