' Stand-in for the ArcMap application (ESRI.ArcGIS.Framework): the application object an
' extension's commands are handed in OnCreate, its status bar, extensions and mouse cursor.
' Nothing is drawn; a host program (stubs/ArcMapHost) shows what these objects hold.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Framework

    Public Interface IDocument
        ReadOnly Property Title As String
    End Interface

    Public Interface IApplication
        ReadOnly Property Caption As String
        ReadOnly Property Document As IDocument
        ReadOnly Property hWnd As Integer
        ReadOnly Property StatusBar As IStatusBar
        ReadOnly Property Templates As ITemplates
        Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As Object
        Function FindExtensionByName(ByVal extensionName As String) As Object
    End Interface

    ''' <summary>The document templates the application opened, the document itself last.</summary>
    Public Interface ITemplates
        ReadOnly Property Count As Integer
        ReadOnly Property Item(ByVal index As Integer) As String
    End Interface

    Public Interface IMouseCursor
        Sub SetCursor(ByVal cursor As Object)
    End Interface

    Public Interface IDockableWindow
    End Interface

    Public Interface IDockableWindowManager
    End Interface

    Public Enum esriAnimations
        esriAnimationDrawing = 0
        esriAnimationPrinting = 1
        esriAnimationOther = 2
        esriAnimationLast = 3
    End Enum

    ''' <summary>
    ''' The running application. All AppRef objects are views of one application: the document,
    ''' status bar and extensions are shared. A host sets up the document with Open and its window
    ''' handle with hWnd.
    ''' </summary>
    <ProgId("esriFramework.AppRef")>
    Public Class AppRef
        Implements IApplication, IMxApplication, ESRI.ArcGIS.ArcScene.Application, IObjectFactory

        Private Shared ReadOnly s_lock As New Object()
        Private Shared s_document As MxDocument
        Private Shared ReadOnly s_statusBar As New StatusBarStandIn()
        Private Shared ReadOnly s_templates As New Templates()
        Private Shared ReadOnly s_extensions As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private Shared s_hWnd As Integer
        Private Shared s_caption As String = "ArcMap"

        Public ReadOnly Property Caption As String Implements IApplication.Caption
            Get
                Return s_caption
            End Get
        End Property

        ''' <summary>The document, made empty on first use when the host opened none.</summary>
        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                SyncLock s_lock
                    If s_document Is Nothing Then s_document = New MxDocument()
                    Return s_document
                End SyncLock
            End Get
        End Property

        ''' <summary>Makes this document (saved as documentPath, or unsaved where empty) the application's document.</summary>
        Public Sub Open(ByVal document As MxDocument, ByVal documentPath As String)
            SyncLock s_lock
                s_document = document
                s_templates.SetDocument(documentPath)
                s_caption = If(String.IsNullOrEmpty(documentPath), "Untitled", IO.Path.GetFileNameWithoutExtension(documentPath)) & " - ArcMap"
            End SyncLock
        End Sub

        ''' <summary>The window that owns the application's dialogs (0 where there is none).</summary>
        Public Property hWnd As Integer Implements IApplication.hWnd
            Get
                Return s_hWnd
            End Get
            Set(ByVal value As Integer)
                s_hWnd = value
            End Set
        End Property

        Public ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return s_statusBar
            End Get
        End Property

        Public ReadOnly Property Templates As ITemplates Implements IApplication.Templates
            Get
                Return s_templates
            End Get
        End Property

        Public ReadOnly Property Display As ESRI.ArcGIS.Display.IAppDisplay Implements IMxApplication.Display
            Get
                Return CType(Document, MxDocument).ScreenDisplay
            End Get
        End Property

        ''' <summary>
        ''' The extension of this CLSID or ProgID, created on first use from the class of the loaded
        ''' assemblies whose Guid or ProgId attribute, or full name, it names; Nothing if no class does.
        ''' </summary>
        Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As Object Implements IApplication.FindExtensionByCLSID
            If extensionCLSID Is Nothing OrElse extensionCLSID.Value Is Nothing Then Return Nothing
            Dim key As String = CStr(extensionCLSID.Value).Trim("{"c, "}"c)
            SyncLock s_lock
                Dim ext As Object = Nothing
                If s_extensions.TryGetValue(key, ext) Then Return ext
                Dim t As Type = ObjectFactory.FindType(key)
                If t Is Nothing Then Return Nothing
                ext = Activator.CreateInstance(t)
                Dim hooked As IExtension = TryCast(ext, IExtension)
                If hooked IsNot Nothing Then hooked.Startup(CObj(Me))
                s_extensions(key) = ext
                If hooked IsNot Nothing Then s_extensions(hooked.Name) = ext
                Return ext
            End SyncLock
        End Function

        ''' <summary>Creates an object of the class this ProgID names, as the application's process would.</summary>
        Public Function Create(ByVal progID As String) As Object Implements IObjectFactory.Create
            Return New ObjectFactory().Create(progID)
        End Function

        ''' <summary>The extension of this name: one found before by CLSID, or one of the application's licensed extensions.</summary>
        Public Function FindExtensionByName(ByVal extensionName As String) As Object Implements IApplication.FindExtensionByName
            SyncLock s_lock
                Dim ext As Object = Nothing
                If s_extensions.TryGetValue(extensionName, ext) Then Return ext
                Select Case extensionName
                    Case "3D Analyst"
                        ext = New ESRI.ArcGIS.Analyst3D.DddExtension()
                    Case "Spatial Analyst"
                        ext = New Extension(extensionName)
                    Case Else
                        Return Nothing
                End Select
                s_extensions(extensionName) = ext
                Return ext
            End SyncLock
        End Function
    End Class

    ''' <summary>An extension of the application that holds only its name and its enabled state.</summary>
    Public Class Extension
        Implements IExtension, IExtensionConfig

        Private ReadOnly m_name As String
        Private m_state As esriExtensionState = esriExtensionState.esriESDisabled

        Public Sub New(ByVal name As String)
            m_name = name
        End Sub

        Public ReadOnly Property Name As String Implements IExtension.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IExtensionConfig.Description
            Get
                Return m_name
            End Get
        End Property

        Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
        End Sub

        Public Sub Shutdown() Implements IExtension.Shutdown
        End Sub

        Public Property State As esriExtensionState Implements IExtensionConfig.State
            Get
                Return m_state
            End Get
            Set(ByVal value As esriExtensionState)
                m_state = value
            End Set
        End Property
    End Class

    ''' <summary>The templates list: the normal template, then the document's path once it is saved.</summary>
    Friend Class Templates
        Implements ITemplates

        Private ReadOnly m_items As New List(Of String) From {"Normal.mxt"}

        Friend Sub SetDocument(ByVal path As String)
            m_items.RemoveRange(1, m_items.Count - 1)
            If Not String.IsNullOrEmpty(path) Then m_items.Add(path)
        End Sub

        Public ReadOnly Property Count As Integer Implements ITemplates.Count
            Get
                Return m_items.Count
            End Get
        End Property

        Public ReadOnly Property Item(ByVal index As Integer) As String Implements ITemplates.Item
            Get
                Return m_items(index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The mouse cursor of the application window: SetCursor takes a cursor number (0 arrow,
    ''' 2 hourglass, 3 crosshair as the callers use them) or a Cursor and puts it on the form in front.
    ''' </summary>
    Public Class MouseCursor
        Implements IMouseCursor

        Public Sub SetCursor(ByVal cursor As Object) Implements IMouseCursor.SetCursor
            Dim c As System.Windows.Forms.Cursor = TryCast(cursor, System.Windows.Forms.Cursor)
            If c Is Nothing Then
                Select Case CInt(cursor)
                    Case 2 : c = System.Windows.Forms.Cursors.WaitCursor
                    Case 3 : c = System.Windows.Forms.Cursors.Cross
                    Case Else : c = System.Windows.Forms.Cursors.Default
                End Select
            End If
            System.Windows.Forms.Cursor.Current = c
        End Sub
    End Class

    Public Class MouseCursorClass
        Inherits MouseCursor
    End Class

End Namespace
