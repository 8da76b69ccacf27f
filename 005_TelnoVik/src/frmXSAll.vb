Imports ESRI.APWR.ApFramework

''' <summary>
''' This dialog collects the five input layers and the output profile name for the cross-section
''' workflow, then hands them to the input processor.
''' </summary>
Public Class frmXSAll
    Inherits ESRI.APWR.ApFramework.ApForm

    ''' <summary>
    ''' cmdHelp_Click reads these two fields. An empty file name makes it show the topic text in a
    ''' message box.
    ''' </summary>
    Public m_sHelpFileName As String
    Public m_sHelpTopic As String

    Private Sub lblApInput2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblApInput2.Click
    End Sub
    ''' <summary>
    ''' This runs on Load alongside ApUserForm_Load. Both set the same values, so their order does
    ''' not matter.
    ''' </summary>
    Private Sub frmXSAll_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        '*****************************************************************************************************
        'Name:				frmXSAll_Load
        'Description:		Form initialization
        'Arguments:			Name                 Type                 IO         Description
        '					------------------	----------------		----------	--------------------------
        '						sender				Object			I		Form
        '						e					EventArgs		I       Event argument
        '*****************************************************************************************************
    End Sub

    ''' <summary>
    ''' This handles the Flowpaths label, lblApInput3, and does nothing.
    ''' </summary>
    Private Sub lblApInput1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblApInput3.Click
    End Sub


    Private Sub cboApInput2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput2.SelectedIndexChanged
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        '******************************************************************************************************
        'Name:				cmdCancel_Click
        'Description:		Cancel button click event
        '                   
        'Arguments:			Name                 Type                 IO         Description
        '					------------------	----------------		----------	--------------------------
        '						sender				object			I		Form button
        '						e					EventArgs		I       Event argument 
        '*******************************************************************************************************
        Try
            ' Clearing the message and setting bOk False lets the caller tell a cancel from an
            ' accepted run. Hide keeps the form object and its field values alive.
            pProcessor.sErrMsg = ""
            bOk = False
            Me.Hide()
            Exit Sub

        Catch ex As Exception
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returning Nothing from a Boolean function gives False.
    ''' </summary>
    Public Overrides Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean
        '****************************************************************************************************
        'Name:				BeforeUnload
        'Description:		Nothing to do before the form is unloaded
        ' Returns:			False
        '*****************************************************************************************************
        Return Nothing
    End Function

    Private Sub ApUserForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = MiscUtil.GetRASIcon
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>
    ''' The default output name is the cutline layer name plus 3D, so "XSCutLines" gives
    ''' "XSCutLines3D". With no layer selected the name is just "3D".
    ''' </summary>
    Public Overrides Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
        '*******************************************************************************
        'Name:				BeforeDisplay 
        'Description:		Default value for the output textbox
        '                   
        'Arguments:			Name                 Type                 IO         Description
        '					------------------	----------------		----------	--------------------------
        '						dFormParams			dcollection			I/O			form parameters
        ' Returns:			Success				bool				
        '*******************************************************************************
        txtApOutput1.Text = cboApInput4.Text + "3D"
        Return True
    End Function

    ''' <summary>
    ''' This handles cboApInput4, the XS Cutlines list, despite its name. Each new cutline choice
    ''' overwrites any name the user typed for the output.
    ''' </summary>
    Private Sub cboApInput1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApInput4.SelectedIndexChanged
        '******************************************************************************************************
        'Name:				cboApInput1_SelectedIndexChanged
        'Description:		XSCutLines drop down list; uses XSCutLines layer name
        '                   
        'Arguments:			Name                 Type                 IO         Description
        '					------------------	----------------		----------	--------------------------
        '						cboApInput4			ComboBox			I		    XS CutLines layer
        '*******************************************************************************************************
        txtApOutput1.Text = cboApInput4.Text + "3D"
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        '******************************************************************************************************
        'Name:				cmdOK_Click
        'Description:	    Input processor
        '                   Calls Input Processor and hides form or raises error                  
        'Arguments:			Name                 Type                 IO         Description
        '					------------------	----------------		----------	--------------------------
        '						pProcessor			ApInputProcessor	I/O			processor object
        '                       sender              Object              I           Form control
        '                       e                   Object              I           Event argument
        '******************************************************************************************************
        Dim lStartTicks As Long = DateTime.Now.Ticks
        Dim iret As Integer
        Dim bret As Boolean
        Try
            ' If the output names are rejected, the form stays open and bOk is left as it was.
            bret = pProcessor.OutputNamesOK(TxtOutputs)
            If Not bret Then Exit Sub
            iret = pProcessor.InputProcessor(Me)
            ' A processor return of 0 means the inputs were accepted. Any other code keeps the
            ' form open with bOk False so the user can correct the choices.
            Select Case iret
                Case 0
                    Me.bOk = True
                    Me.Hide()
                Case Else
                    Me.bOk = False
                    Exit Sub
            End Select
            Exit Sub
        Catch ex As Exception
            ' On an exception the form stays open and bOk is not changed.
            ApConfigBasic.ShowMsg(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
            Exit Sub
        End Try
        Exit Sub
    End Sub
    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Try
            If m_sHelpFileName <> ("") Then
                If InStr(UCase(m_sHelpFileName), ".HLP") > 0 Then
                    ' Any file name containing .HLP, in any letter case, goes to WinHelp with the
                    ' topic as the search key. Every other file is opened by the shell with its
                    ' default program, and the topic is not used.
                    GeoRasNetConfig.WinHelpSearch(CInt(Me.Handle.ToInt64), m_sHelpFileName, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    GeoRasNetConfig.ShellExecute(CInt(Me.Handle.ToInt64), "open", m_sHelpFileName, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
                Exit Sub
            End If
            ' With no help file name, the topic text itself is shown as the help.
            MsgBox(m_sHelpTopic)
            Exit Sub
        Catch ex As Exception
            ' Help errors are dropped without any message, so the dialog stays usable.
            Exit Sub
        End Try
    End Sub
    Public Overrides Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As System.Drawing.Point
        '***********************************************************************************
        'Name:				Init 
        'Description:		form Initialization 
        '                   Set Keys from dFormParams: Title, HelpFileName, HelpTopic
        '                   Set form caption
        'Arguments:			Name                 Type                 IO         Description
        '					------------------	----------------		----------	--------------------------
        '						dUserFormParams     dcollection         I               set collection values to form         
        '                       pApProgMgrIn        ApProgworkMgr       I/O             Set reference to pApProgMgr          
        '                       pProcessorIn        ApInputProcessor    I/O             pProcessor is set here        
        '                       pApPos              Point               O               Label Position of this form
        '************************************************************************************
        dFormParams = dUserFormParams
        m_pProcessor = pProcessorIn
        m_pApProgMgr = pApProgMgrIn
        'form debug
        If Not pApProgMgr Is Nothing Then
            ' Bit 4 of the debug level turns on form logging. It is checked only when pApProgMgr
            ' is set.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then ApConfigBasic.write2Log(Me.GetType.ToString & ", in Init()")
        End If

        ''For show help topic
        sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
        sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")

        ' get form caption from the form parameters
        Dim pApPos As Point
        Dim sTitle As String = ""
        sTitle = dUserFormParams.GetValueString(ApConfigWork.K_Title, "")
        'Default form caption when no title is given
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)
        Me.Text = sTitle
        ' pApPos is never assigned, so the returned point is (0,0).
        Return pApPos
    End Function

End Class
