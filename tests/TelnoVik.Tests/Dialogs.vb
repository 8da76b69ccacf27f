Imports System.Reflection
Imports System.Windows.Forms
Imports ESRI.APWR.ApFramework
Imports TelnoVik

''' <summary>
''' Answers what a job shows while a test runs (no one clicks in a test): each message box is closed
''' with the answer given (Cancel, as its close box, unless told) and its text kept; a form of a type
''' given an answer gets it (fields set, its own OK pressed) each time it shows, after the timer's tick,
''' so that a message box the answer opens is closed by the next one; a framework dialog (an ApForm: the
''' framework's own or a command's) given no answer gets its OK as filled in; a profile selection dialog
''' gets all its profiles selected and OK. Dispose stops answering and, when asked, closes the project's
''' windows left open (message logs, hidden dialogs).
''' </summary>
Friend NotInheritable Class Dialogs
    Implements IDisposable
    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly m_answers As New Dictionary(Of String, Action(Of Form))
    Private ReadOnly m_answered As New HashSet(Of Form)
    Private ReadOnly m_boxAnswer As DialogResult
    Private ReadOnly m_closeWindows As Boolean
    Private WithEvents m_timer As New Timer With {.Interval = 100}

    Public Sub New(Optional ByVal boxAnswer As DialogResult = DialogResult.Cancel, Optional ByVal closeWindows As Boolean = False)
        m_boxAnswer = boxAnswer
        m_closeWindows = closeWindows
        m_timer.Start()
    End Sub

    ''' <summary>How a form of this type (its class name) is answered when it shows.</summary>
    Public Sub Answer(ByVal sFormType As String, ByVal answer As Action(Of Form))
        m_answers(sFormType) = answer
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Visible Then
                m_answered.Remove(f)
            ElseIf f.GetType().FullName.StartsWith("System.Windows.Forms.MessageBox") Then
                If m_answered.Add(f) Then
                    Dim fi As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    Texts.Add(f.Text & ": " & If(fi IsNot Nothing, CStr(fi.GetValue(f)), ""))
                End If
                f.DialogResult = m_boxAnswer
            ElseIf TypeOf f Is frmProfileSelect Then
                Dim lst As ListBox = CType(f.Controls.Find("lstProfiles", True).First(), ListBox)
                For i As Integer = 0 To lst.Items.Count - 1
                    lst.SetSelected(i, True)
                Next
                CType(f.Controls.Find("cmdOK", True).First(), Button).PerformClick()
            ElseIf (m_answers.ContainsKey(f.GetType().Name) OrElse TypeOf f Is ApForm) AndAlso m_answered.Add(f) Then
                Dim answer As Action(Of Form) = If(m_answers.ContainsKey(f.GetType().Name), m_answers(f.GetType().Name), AddressOf PressOK)
                f.BeginInvoke(New MethodInvoker(Sub() answer(f)))
            End If
        Next
    End Sub

    ''' <summary>A framework dialog's answer: its OK, as filled in.</summary>
    Private Shared Sub PressOK(ByVal f As Form)
        CType(f.Controls.Find("cmdOK", True).First(), Button).PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Dispose()
        If Not m_closeWindows Then Return
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.GetType().Assembly Is GetType(frmProfileSelect).Assembly Then f.Dispose()
        Next
    End Sub
End Class
