Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

' Jobs F (settings dialogs) and G (aligner): set as a user sets them, read back after a restart.
Public Class JobsFG
    ' Answers the program's dialogs in turn: each step acts on a dialog of its type once it is on
    ' top, after the tick that found it (so a dialog it opens is answered too). Other dialogs are
    ' left alone, but message boxes no step waits for get OK.
    Private Shared Sub Answer(ParamArray steps() As Object)
        Dim n As Integer = 0
        OnDialog = Function(d As Form) As Boolean
                       If n >= steps.Length Then Return False
                       Dim t As Type = CType(steps(n), Type)
                       If Not t.IsInstanceOfType(d) Then Return Not TypeOf d Is WfDialog
                       Dim act As Action(Of Form) = CType(steps(n + 1), Action(Of Form))
                       n += 2
                       If act Is Nothing Then Return False
                       d.BeginInvoke(New MethodInvoker(Sub() act(d)))
                       Return True
                   End Function
    End Sub

    ' A mouse click on a control (the settings tabs are labels).
    Private Shared Sub Click(c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    Private Shared Sub GoToTab(b As busForm, caption As String)
        Click(b.Controls.OfType(Of Label)().First(Function(l) l.Visible AndAlso TypeOf l.Tag Is Integer AndAlso l.Text = caption))
    End Sub

    Private Shared Function Restart(f As Solnorix, dir As String) As Solnorix
        QuitApp(f)
        Return StartApp(dir)
    End Function

    <Fact>
    Public Sub F1_GeneralSettingsAreCheckedAndKeptAfterARestart()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            Dim b As busForm = Nothing
            Answer(GetType(busForm), New Action(Of Form)(Sub(d)
                                                             b = CType(d, busForm)
                                                             b.TextBox1.Text = "JD, Jane Doe"
                                                             b.TextBox4.Text = "no address"   ' refused: no "@"
                                                             b.CheckBox2.Checked = True
                                                             b.Button1.PerformClick()
                                                         End Sub),
                   GetType(WfDialog), Nothing,
                   GetType(busForm), New Action(Of Form)(Sub(d)
                                                             b.TextBox4.Text = "jane@example.org"
                                                             b.Button1.PerformClick()
                                                         End Sub))
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F4))
            Pump(300)
            Assert.Contains(Messages, Function(m) m.StartsWith("Please enter an email address"))
            Assert.False(b.Visible)
            f = Restart(f, dir)
            Assert.Equal("JD, Jane Doe", M1.userInitialsCommaName)
            Assert.Equal("jane@example.org", M1.fileUserEmail)
            Assert.Equal(6, M1.languageTolerance)
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
