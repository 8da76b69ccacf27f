' Stand-in for the ArcHydro framework (ESRI.APWR.ApFramework): ApForm, the base of the commands'
' dialogs, and ApInputProcessor, which matches the layers chosen in a dialog with the map and
' creates the missing outputs. Only the members the project calls.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace ESRI.APWR.ApFramework

    ''' <summary>
    ''' A command's dialog: combo boxes cboApInput1..n for the input layers (CboInputs(0..n-1)) and
    ''' text boxes txtApOutput1..m for the output names (TxtOutputs), in the order of the layer
    ''' definitions. Used as is, it makes those controls itself.
    ''' </summary>
    Public Class ApForm
        Inherits Form

        ''' <summary>Set by the dialog when OK was accepted.</summary>
        Public bOk As Boolean
        ''' <summary>The parameters the dialog was given.</summary>
        Public dFormParams As dCollection
        Public m_pApProgMgr As ApProgworkMgr
        Public m_pProcessor As ApInputProcessor
        Public sHelpFileName As String = ""
        Public sHelpTopic As String = ""

        Private m_ownInputs As List(Of ComboBox)
        Private m_ownOutputs As List(Of TextBox)

        Public ReadOnly Property pApProgMgr As ApProgworkMgr
            Get
                Return m_pApProgMgr
            End Get
        End Property

        Public ReadOnly Property pProcessor As ApInputProcessor
            Get
                Return m_pProcessor
            End Get
        End Property

        Public Shared ReadOnly Property ProgDebugLevel As Integer
            Get
                Return ApConfigBasic.ProgDebugLevel
            End Get
        End Property

        Public Shared Function ShowMsg(ByVal sMsg As String, Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly,
                                       Optional ByVal sTitle As String = "", Optional ByVal bSilent As Boolean = False,
                                       Optional ByVal lErrNumber As Long = -1) As MsgBoxResult
            Return ApConfigBasic.ShowMsg(sMsg, style, sTitle, bSilent, lErrNumber)
        End Function

        Public Shared Sub write2Log(ByVal sMsg As String)
            ApConfigBasic.write2Log(sMsg)
        End Sub

        ''' <summary>Takes the parameters, the manager and the processor; the title and help come from the parameters. Returns where to show the dialog.</summary>
        Public Overridable Function Init(ByVal dUserFormParams As dCollection, ByVal pApProgMgrIn As ApProgworkMgr, ByVal pProcessorIn As ApInputProcessor) As Point
            dFormParams = dUserFormParams
            m_pApProgMgr = pApProgMgrIn
            m_pProcessor = pProcessorIn
            If dUserFormParams IsNot Nothing Then
                sHelpTopic = dUserFormParams.GetValueString(ApConfigWork.K_HelpTopic, "")
                sHelpFileName = dUserFormParams.GetValueString(ApConfigWork.K_HelpFileName, "")
                Text = dUserFormParams.GetValueString(ApConfigWork.K_Title, Text)
            End If
            Return Point.Empty
        End Function

        ''' <summary>Called before the dialog is shown; False cancels it.</summary>
        Public Overridable Function BeforeDisplay(ByVal dFormParams As dCollection) As Boolean
            Return True
        End Function

        ''' <summary>Called after the dialog closed.</summary>
        Public Overridable Function BeforeUnload(Optional ByVal dFormParams_unload As dCollection = Nothing) As Boolean
            Return True
        End Function

        ''' <summary>The combo box of input layer index (0-based): the dialog's cboApInput(index+1).</summary>
        Public ReadOnly Property CboInputs(ByVal index As Integer) As ComboBox
            Get
                If m_ownInputs IsNot Nothing Then Return If(index >= 0 AndAlso index < m_ownInputs.Count, m_ownInputs(index), Nothing)
                Return TryCast(FindNamed(Me, "cboApInput" & (index + 1)), ComboBox)
            End Get
        End Property

        ''' <summary>The text boxes of the output names, in order (txtApOutput1, 2, ...).</summary>
        Public ReadOnly Property TxtOutputs As TextBox()
            Get
                If m_ownOutputs IsNot Nothing Then Return m_ownOutputs.ToArray()
                Dim list As New List(Of TextBox)
                Dim i As Integer = 1
                Do
                    Dim t As TextBox = TryCast(FindNamed(Me, "txtApOutput" & i), TextBox)
                    If t Is Nothing Then Exit Do
                    list.Add(t)
                    i += 1
                Loop
                Return list.ToArray()
            End Get
        End Property

        Private Shared Function FindNamed(ByVal parent As Control, ByVal name As String) As Control
            For Each c As Control In parent.Controls
                If String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase) Then Return c
                Dim inner As Control = FindNamed(c, name)
                If inner IsNot Nothing Then Return inner
            Next
            Return Nothing
        End Function

        ''' <summary>Makes the framework's own dialog for these layer definitions: a labelled combo box per input and a text box per output, OK and Cancel.</summary>
        Friend Sub BuildOwnControls(ByVal inputs As IList(Of ApLayer), ByVal outputs As IList(Of ApLayer))
            m_ownInputs = New List(Of ComboBox)
            m_ownOutputs = New List(Of TextBox)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            Dim y As Integer = 12
            For Each l As ApLayer In inputs
                Controls.Add(New Label() With {.Text = If(l.AliasName <> "", l.AliasName, l.TagName), .Location = New Point(12, y + 3), .AutoSize = True})
                Dim c As New ComboBox() With {.Name = "cboApInput" & (m_ownInputs.Count + 1), .DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(160, y), .Width = 220}
                Controls.Add(c)
                m_ownInputs.Add(c)
                y += 30
            Next
            For Each l As ApLayer In outputs
                Controls.Add(New Label() With {.Text = If(l.AliasName <> "", l.AliasName, l.TagName), .Location = New Point(12, y + 3), .AutoSize = True})
                Dim t As New TextBox() With {.Name = "txtApOutput" & (m_ownOutputs.Count + 1), .Location = New Point(160, y), .Width = 220}
                Controls.Add(t)
                m_ownOutputs.Add(t)
                y += 30
            Next
            Dim ok As New Button() With {.Name = "cmdOK", .Text = "OK", .Location = New Point(224, y + 6), .Width = 75}
            Dim cancel As New Button() With {.Name = "cmdCancel", .Text = "Cancel", .Location = New Point(305, y + 6), .Width = 75}
            AddHandler ok.Click, AddressOf OwnOk_Click
            AddHandler cancel.Click, AddressOf OwnCancel_Click
            Controls.Add(ok)
            Controls.Add(cancel)
            AcceptButton = ok
            CancelButton = cancel
            ClientSize = New Size(392, y + 42)
        End Sub

        Private Sub OwnOk_Click(ByVal sender As Object, ByVal e As EventArgs)
            If Not m_pProcessor.OutputNamesOK(TxtOutputs) Then Return
            bOk = m_pProcessor.InputProcessor(Me) = 0
            If bOk Then Hide()
        End Sub

        Private Sub OwnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
            m_pProcessor.sErrMsg = ""
            bOk = False
            Hide()
        End Sub
    End Class

    ''' <summary>
    ''' Matches a dialog's entries with the map: each input combo box names a layer (or table) of
    ''' the focus map, each output text box the name of a layer to find or create. The result holds
    ''' the layer definitions with their map layers (pLayer) or tables (pTable).
    ''' </summary>
    Public Class ApInputProcessor
        Private ReadOnly m_mgr As ApProgworkMgr
        Private ReadOnly m_layers As ApLayers
        Private ReadOnly m_params As dCollection
        Private ReadOnly m_inputs As New List(Of ApLayer)
        Private ReadOnly m_outputs As New List(Of ApLayer)

        ''' <summary>The reason the last processing failed ("" when it did not).</summary>
        Public sErrMsg As String = ""

        Friend Sub New(ByVal mgr As ApProgworkMgr, ByVal layers As ApLayers, ByVal params As dCollection)
            m_mgr = mgr
            m_layers = If(layers, New ApLayers())
            m_params = params
            ' The map views' and the template's definitions of a tag add the fields the command does not list.
            Dim root As String = "//FrameworkConfig/" & ApConfig.ConfigNodeName("")
            For Each l As ApLayer In m_layers.Values
                Dim recorded As ApLayer = mgr.GetApLayerByTagName(l.TagName, "TagName", root & "/MapViews/MapView/ApLayers/ApLayer | " & root & "/TemplateView/ApLayers/ApLayer")
                If recorded IsNot Nothing Then l.TakeRecorded(recorded)
                If l.ForInput Then m_inputs.Add(l) Else m_outputs.Add(l)
            Next
        End Sub

        ''' <summary>The layer definitions, resolved by InputProcessor.</summary>
        Friend ReadOnly Property Result As ApLayers
            Get
                Return m_layers
            End Get
        End Property

        Private ReadOnly Property Map As ESRI.ArcGIS.Carto.IMap
            Get
                Dim name As String = If(m_params Is Nothing, "", m_params.GetValueString(ApConfigWork.K_MapName, ""))
                Dim doc As ESRI.ArcGIS.ArcMapUI.IMxDocument = m_mgr.pMxDoc
                If doc Is Nothing Then Return Nothing
                If name <> "" Then
                    Dim m As ESRI.ArcGIS.Carto.IMap = m_mgr.pUtils.GetMapByName(doc, name)
                    If m IsNot Nothing Then Return m
                End If
                Return doc.FocusMap
            End Get
        End Property

        ''' <summary>Makes the framework's own dialog's controls (bOwnForm), then lists the candidate layers of each input in its combo box (the one named like the definition selected, else Null where the definition allows it, else the first) and the output names in the text boxes.</summary>
        Friend Sub FillForm(ByVal form As ApForm, ByVal bOwnForm As Boolean)
            If bOwnForm Then form.BuildOwnControls(m_inputs, m_outputs)
            Dim map As ESRI.ArcGIS.Carto.IMap = Me.Map
            For i As Integer = 0 To m_inputs.Count - 1
                Dim cbo As ComboBox = form.CboInputs(i)
                If cbo Is Nothing Then Continue For
                Dim def As ApLayer = m_inputs(i)
                cbo.Items.Clear()
                For Each name As String In CandidateNames(def, map)
                    cbo.Items.Add(name)
                Next
                If def.AllowNull Then cbo.Items.Add("Null")
                Dim pick As Integer = -1
                For k As Integer = 0 To cbo.Items.Count - 1
                    Dim s As String = CStr(cbo.Items(k))
                    If String.Equals(s, def.LayerName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s, def.AliasName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s, def.TagName, StringComparison.OrdinalIgnoreCase) Then pick = k : Exit For
                Next
                If pick < 0 AndAlso cbo.Items.Count > 0 Then pick = If(def.AllowNull, cbo.Items.Count - 1, 0)
                If pick >= 0 Then cbo.SelectedIndex = pick Else cbo.Text = ""
            Next
            Dim outs As TextBox() = form.TxtOutputs
            For j As Integer = 0 To Math.Min(outs.Length, m_outputs.Count) - 1
                ' Empty, or the designer's placeholder (the control's own name or its first, TextBoxN): the definition's name.
                If outs(j).Text = "" OrElse outs(j).Text = outs(j).Name OrElse outs(j).Text Like "TextBox#*" Then outs(j).Text = m_outputs(j).LayerName
            Next
        End Sub

        ''' <summary>The names of the map's layers (or stand-alone tables) that fit a definition; a feature definition of shape 0 (Null) takes the tables too.</summary>
        Private Shared Function CandidateNames(ByVal def As ApLayer, ByVal map As ESRI.ArcGIS.Carto.IMap) As List(Of String)
            Dim names As New List(Of String)
            If map Is Nothing Then Return names
            If def.LayerType = ApLayer.ApLayerType.apLayerTypeTable OrElse def.TakesTables Then
                Dim tables As ESRI.ArcGIS.Carto.IStandaloneTableCollection = TryCast(map, ESRI.ArcGIS.Carto.IStandaloneTableCollection)
                If tables IsNot Nothing Then
                    For i As Integer = 0 To tables.StandaloneTableCount - 1
                        names.Add(tables.StandaloneTable(i).Name)
                    Next
                End If
            End If
            If def.LayerType <> ApLayer.ApLayerType.apLayerTypeTable Then
                For Each l As ApLayer In def.FindCandidateLayersInMap(map).Values
                    names.Add(l.pLayer.Name)
                Next
            End If
            Return names
        End Function

        ''' <summary>
        ''' Output names must be given, start with a letter and hold only letters, digits and
        ''' underscores (at most 64 characters). Shows why when one does not.
        ''' </summary>
        Public Function OutputNamesOK(ByVal txtOutputs As TextBox()) As Boolean
            If txtOutputs Is Nothing Then Return True
            For Each t As TextBox In txtOutputs
                If t Is Nothing OrElse Not t.Enabled Then Continue For
                Dim s As String = t.Text.Trim()
                If Not Regex.IsMatch(s, "^[A-Za-z][A-Za-z0-9_]{0,63}$") Then
                    sErrMsg = "Invalid output name '" & s & "': use a letter followed by letters, digits or underscores."
                    ApConfigBasic.ShowMsg(sErrMsg, MsgBoxStyle.Exclamation, "Output names")
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Resolves the dialog's entries (a disabled combo box's input is left unset): each input to its map layer or table (fields marked must
        ''' exist are checked, the others added when missing), each output to the map layer or
        ''' dataset of its name or, when the definition allows it, a new one. Returns 0, or 20001
        ''' with sErrMsg set.
        ''' </summary>
        Public Function InputProcessor(ByVal form As ApForm) As Integer
            sErrMsg = ""
            Dim map As ESRI.ArcGIS.Carto.IMap = Me.Map
            Dim utils As ApUtilsGen = m_mgr.pUtils
            Dim firstWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
            Dim firstDataset As ESRI.ArcGIS.Geodatabase.IFeatureDataset = Nothing
            For i As Integer = 0 To m_inputs.Count - 1
                Dim def As ApLayer = m_inputs(i)
                Dim cbo As ComboBox = form.CboInputs(i)
                Dim name As String = If(cbo Is Nothing, def.LayerName, cbo.Text.Trim())
                def.pLayer = Nothing
                def.pTable = Nothing
                If cbo IsNot Nothing AndAlso Not cbo.Enabled Then Continue For
                If name = "" OrElse name = "Null" Then
                    If def.AllowNull Then Continue For
                    Return Fail("No layer chosen for " & If(def.AliasName <> "", def.AliasName, def.TagName) & ".")
                End If
                If def.LayerType = ApLayer.ApLayerType.apLayerTypeTable Then
                    def.pTable = utils.FindStandaloneTable(map, name)
                    If def.pTable Is Nothing Then Return Fail("Table " & name & " is not in the map.")
                ElseIf def.TakesTables AndAlso utils.FindStandaloneTable(map, name) IsNot Nothing Then
                    def.pTable = utils.FindStandaloneTable(map, name)
                Else
                    def.pLayer = utils.GetpLayerByName(map, name, False)
                    If def.pLayer Is Nothing OrElse Not def.Fits(def.pLayer) Then Return Fail("Layer " & name & " is not in the map or is of the wrong kind.")
                End If
                Dim table As ESRI.ArcGIS.Geodatabase.ITable = DefTable(def)
                If table IsNot Nothing Then
                    Dim msg As String = utils.CheckFields(table, def.Fields)
                    If msg <> "" Then Return Fail(name & ": " & msg)
                    If firstWorkspace Is Nothing Then
                        firstWorkspace = CType(table, ESRI.ArcGIS.Geodatabase.IDataset).Workspace
                        Dim fc As ESRI.ArcGIS.Geodatabase.IFeatureClass = TryCast(table, ESRI.ArcGIS.Geodatabase.IFeatureClass)
                        If fc IsNot Nothing Then firstDataset = fc.FeatureDataset
                    End If
                End If
            Next
            Dim outs As TextBox() = form.TxtOutputs
            For j As Integer = 0 To m_outputs.Count - 1
                Dim def As ApLayer = m_outputs(j)
                If j < outs.Length AndAlso outs(j).Text.Trim() <> "" Then def.Name = outs(j).Text.Trim()
                Try
                    If Not utils.ResolveOutput(def, map, m_mgr.pApp, firstWorkspace, firstDataset) Then
                        Return Fail("Output " & def.LayerName & " does not exist and may not be created.")
                    End If
                Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is IO.IOException
                    Return Fail("Output " & def.LayerName & " could not be created: " & ex.Message)
                End Try
            Next
            m_mgr.RecordLayers(map, m_layers.Values)
            Return 0
        End Function

        Friend Shared Function DefTable(ByVal def As ApLayer) As ESRI.ArcGIS.Geodatabase.ITable
            If def.pTable IsNot Nothing Then Return def.pTable
            Dim fl As ESRI.ArcGIS.Carto.IFeatureLayer = TryCast(def.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            If fl IsNot Nothing AndAlso fl.FeatureClass IsNot Nothing Then Return CType(fl.FeatureClass, ESRI.ArcGIS.Geodatabase.ITable)
            Return Nothing
        End Function

        Private Function Fail(ByVal msg As String) As Integer
            sErrMsg = msg
            ApConfigBasic.ShowMsg(msg, MsgBoxStyle.Exclamation, "Input layers")
            Return ApConfigWork.ApErrors.apErrInputLayers
        End Function
    End Class

End Namespace
