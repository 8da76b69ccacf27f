' Lets the user tick analyses listed under the RASPostProcessSetup "Analyses" configuration node
' and, on OK, removes each ticked one from the configuration XML, from the ArcMap layout and from
' the map views node. Load fills the list from each child's Name attribute, and cmdOK later finds
' the same nodes again through GetAnalysisNode and GetMapViewNode, matching names without regard
' to case. MyApp must be set before OK is pressed, or nothing is removed. Most errors are
' swallowed, and both buttons only hide the form.
Imports System.Windows.Forms
Imports System.Xml
Imports ESRI.APWR.ApFramework

Public Class frmRemoveAnalysis

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Int32, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Int32
    Private Const CB_SETDROPPEDWIDTH = &H160

    ''' <summary>
    ''' Picks the help viewer from the filename: a name containing ".HLP" anywhere, in any case,
    ''' goes to WinHelp as a partial-key search on the topic, and any other file is opened with
    ''' ShellExecute. An unset filename compares equal to "" in VB, so it falls to a message box
    ''' that shows the topic text. Failures are ignored.
    ''' </summary>
    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Dim ReturnVal As Int32

        Try
            If m_sHelpFilename <> "" Then
                ' -- If file is in WinHelp is use the WinHelp() API
                If InStr(UCase(m_sHelpFilename), ".HLP") > 0 Then
                    WinHelpSearch(Me.Handle.ToInt64(), m_sHelpFilename, WinHelpCommands.HELP_PARTIALKEY, m_sHelpTopic)
                Else
                    ReturnVal = ShellExecute(Me.Handle.ToInt64(), "open", m_sHelpFilename, 1, 1, WindowShow.SW_SHOWNORMAL)
                End If
            Else
                MsgBox(m_sHelpTopic)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The host application; cmdOK reads its Document as an ArcMap document and exits before
    ''' changing anything when this is Nothing.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication

    Public Property MyApp() As ESRI.ArcGIS.Framework.IApplication
        Get
            Return m_pApp
        End Get
        Set(ByVal value As ESRI.ArcGIS.Framework.IApplication)
            m_pApp = value
        End Set
    End Property

#Region "Form Properties"
    ' -- Property to hold the filename information.
    Private m_sHelpTopic As String
    Private m_sHelpFilename As String
    Private m_sCaption As String

    Public Property FormCaption() As String
        Get
            Return m_sCaption
        End Get
        Set(Value As String)
            m_sCaption = Value
        End Set
    End Property

    Public Property FormHelpFilename() As String
        Get
            ' -- Return the help filename set by the designer.
            Return m_sHelpFilename
        End Get
        Set(Value As String)
            ' -- Set a new help filename.
            m_sHelpFilename = Value
        End Set
    End Property

    Public Property FormHelpTopic() As String
        Get
            ' -- Return the help topic set by the designer.
            Return m_sHelpTopic
        End Get
        Set(Value As String)
            ' -- Set a new help topic.
            m_sHelpTopic = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' List items are the Name attribute values of the Analyses children, in XML order, and the
    ''' list is cleared first. If the node is missing, or a child has no Name attribute, the loop
    ''' throws, and the error is swallowed. The list then stays empty or holds only the names read
    ''' before the failure.
    ''' </summary>
    Private Sub frmRemoveAnalysis_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim xmlNode, xmlNodeParent As XmlNode
        Dim xmlMgr As ApXmlMgr
        Dim i As Integer
        Dim pAnalysesNode, anNode As XmlNode
        Dim xmlElem As XmlElement
        Try
            pAnalysesNode = pApProgMgr.GetFunctionParamNode(ConfigNodeName, "RASPostProcessSetup", "Analyses")

            ' With CheckOnClick, a single click toggles an item's check box instead of first
            ' selecting it.
            lstAnalysis.CheckOnClick = True
            lstAnalysis.Items.Clear()
            For Each anNode In pAnalysesNode.ChildNodes
                lstAnalysis.Items.Add(anNode.Attributes.GetNamedItem("Name").Value)
            Next
        Catch ex As Exception
        Finally
            xmlNode = Nothing : xmlNodeParent = Nothing
            xmlMgr = Nothing : pAnalysesNode = Nothing
            anNode = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first child whose Name equals sNodeName, ignoring case, or Nothing if none
    ''' matches. For example, "flood100" matches Name="FLOOD100". A child without a Name attribute
    ''' raises an error, which shows a message and returns Nothing.
    ''' </summary>
    Private Function GetAnalysisNode(sNodeName As String, pAnalysesNode As XmlNode) As XmlNode
        On Error GoTo errHandler
        Dim anNode As XmlNode

        For Each anNode In pAnalysesNode.ChildNodes
            If UCase(sNodeName) = UCase(anNode.Attributes.GetNamedItem("Name").Value) Then
                GetAnalysisNode = anNode
                Exit For
            End If
        Next

        Exit Function
errHandler:
        GetAnalysisNode = Nothing
        MsgBox("Error GetAnalysisNode.Text  ")
    End Function

    ''' <summary>
    ''' Same case-insensitive first-match search as GetAnalysisNode, run over the map views node. On
    ''' an exception it reports the analysis name and returns Nothing, which the caller treats as
    ''' nothing to remove.
    ''' </summary>
    Private Function GetMapViewNode(sNodeName As String, pMapViewsNode As XmlNode) As XmlNode

        Dim mvNode As XmlNode

        Try
            For Each mvNode In pMapViewsNode.ChildNodes
                If UCase(sNodeName) = UCase(mvNode.Attributes.GetNamedItem("Name").Value) Then
                    GetMapViewNode = mvNode
                    Exit For
                End If
            Next
        Catch ex As Exception
            GetMapViewNode = Nothing
            MsgBox("Failed to get map node: " & sNodeName, , "TelnoVik")
        End Try

    End Function

    Private Sub cmdCancel_Click()
        Try
            Me.Hide()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Dim docName, sAnalysisName As String
        Dim i As Integer
        Dim mvNode, pMapViews, xmlNodeRASPostProcessSetup, pAnalysesNode As XmlNode
        Dim xmlMgr As ApXmlMgr
        Dim xmlElem As XmlElement
        Dim xmlNode As XmlNode
        Dim pContentsView As ESRI.ArcGIS.ArcMapUI.IContentsView
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim pMaps As ESRI.ArcGIS.Carto.IMaps
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Try
            ' Every guard below exits before any removal, so an early exit leaves the XML and the
            ' layout untouched; the Finally block still hides the form.
            If lstAnalysis.CheckedItems.Count = 0 Then
                MsgBox("No analysis selected!", , "Remove Analysis")
                Exit Sub
            End If

            'Get the RAS post processing setup node
            xmlNodeRASPostProcessSetup = pApProgMgr.GetFunctionNode(ConfigNodeName, "RASPostProcessSetup")
            If xmlNodeRASPostProcessSetup Is Nothing Then
                MsgBox("Node RASPostProcessSetup not found, exiting")
                Exit Sub
            End If

            xmlMgr = pApProgMgr.XMLMgr

            'Get the analyses node
            pAnalysesNode = pApProgMgr.GetFunctionParamNode(ConfigNodeName, "RASPostProcessSetup", "Analyses")
            If pAnalysesNode Is Nothing Then
                MsgBox("Node /RASPostProcessSetup/Analyses not found, exiting")
                Exit Sub
            End If

            If m_pApp Is Nothing Then Exit Sub
            pMxDoc = m_pApp.Document
            If pMxDoc Is Nothing Then Exit Sub

            pMaps = pMxDoc.Maps
            If pMaps Is Nothing Then Exit Sub

            Dim j As Integer
            Dim pGraphicCont As ESRI.ArcGIS.Carto.IGraphicsContainer
            Dim pFrame As ESRI.ArcGIS.Carto.IFrameElement

            ' The page layout is used as a graphics container because the data frame elements that
            ' hold each map live there.
            pGraphicCont = pMxDoc.PageLayout

            For i = 0 To lstAnalysis.CheckedItems.Count - 1
                ' CheckedIndices maps the i-th checked entry back to its position in Items, so
                ' sAnalysisName is the displayed text.
                sAnalysisName = lstAnalysis.Items(lstAnalysis.CheckedIndices(i))
                xmlNode = GetAnalysisNode(sAnalysisName, pAnalysesNode)

                'Remove analysis node from XML
                If Not xmlNode Is Nothing Then xmlNode.ParentNode.RemoveChild(xmlNode)

                'remove data frame
                For j = 0 To pMaps.Count - 1
                    pMap = pMaps.Item(j)
                    If UCase(pMap.Name) = UCase(sAnalysisName) Then
                        pFrame = pGraphicCont.FindFrame(pMap)
                        If pFrame Is Nothing Then Exit For
                        pGraphicCont.DeleteElement(pFrame)
                        pMaps.Remove(pMap)
                        Exit For

                    End If
                Next

                'Get the map views node
                mvNode = pApProgMgr.GetMapViewsNode(ConfigNodeName)
                pMapViews = GetMapViewNode(sAnalysisName, mvNode)

                'Remove map view node from XML
                If Not pMapViews Is Nothing Then pMapViews.ParentNode.RemoveChild(pMapViews)
            Next


            ' The table of contents and the active view are refreshed so the removed frames
            ' disappear from the display.
            pMxDoc.UpdateContents()
            pContentsView = pMxDoc.CurrentContentsView
            pContentsView.Refresh(pMaps)

            pMxDoc.ActiveView.Refresh()

        Catch ex As Exception
        Finally
            ' Runs on success and on failure alike. An exception partway through the loop keeps
            ' whatever removals were already done, and the user gets no message.
            Me.Hide()
            xmlNodeRASPostProcessSetup = Nothing
            pAnalysesNode = Nothing
            xmlMgr = Nothing
            xmlElem = Nothing
            xmlNode = Nothing
            pMapViews = Nothing
            mvNode = Nothing
            pContentsView = Nothing
            pMap = Nothing
            pMaps = Nothing
            pMxDoc = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Hides instead of closing. If the same instance is shown again, Load is not raised a second
    ''' time, so the list keeps its earlier items, including any analyses already removed.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Hide()
    End Sub

    Private Sub lstAnalysis_Click(sender As Object, e As EventArgs) Handles lstAnalysis.Click

    End Sub

End Class
