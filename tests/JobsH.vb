Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

' Group H: remote files through the WFS stand-in (stubs/wfs), started on a free local port with a
' TM, a glossary and an accounts file of the test's own.
Public Class JobsH
    Private srv As Process, port As Integer, dir As String, srvDir As String

    ''' <summary>
    ''' The executable and its three data files are copied or written into srvDir before the process
    ''' starts, so the server finds its accounts and TM in its working directory from the first
    ''' request.
    ''' </summary>
    Private Sub StartServer()
        dir = NewDataDir()
        srvDir = Path.Combine(dir, "srv")
        Directory.CreateDirectory(srvDir)
        File.Copy(StandIn("wfs/bin/Debug/net48/WfsStub.exe"), Path.Combine(srvDir, "WfsStub.exe"))
        ' Two accounts, one per LF-ended line with five tab-separated fields. Only "me" with "pw"
        ' logs in successfully below; "nobody" is absent from this file, which produces the
        ' missing-account message.
        File.WriteAllText(Path.Combine(srvDir, "accounts.txt"), "me" & vbTab & "pw" & vbTab & "my.txt" & vbTab & "my-glo.txt" & vbTab & "2" & vbLf & "mine" & vbTab & "pw2" & vbTab & "other.txt" & vbTab & "" & vbTab & "2" & vbLf)
        ' Every field of the first line starts with %, and it carries the file's language pair
        ' EN-US and FR-FR. The three entries after it appear in the grid in this order: row 0 is
        ' red house, row 1 is blue car and row 2 is green tree.
        File.WriteAllText(Path.Combine(srvDir, "my.txt"),
            "%20240101~120000" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%EN-US" & vbTab & "%L=0000000003" & vbTab & "%FR-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & vbCrLf &
            "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & "The red house" & vbTab & "FR-FR" & vbTab & "La maison rouge" & vbCrLf &
            "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & "A blue car" & vbTab & "FR-FR" & vbTab & "Une voiture bleue" & vbCrLf &
            "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & "The green tree" & vbTab & "FR-FR" & vbTab & "L'arbre vert" & vbCrLf)
        ' Tab-separated source and target pairs, one per CRLF line, in the file named by the
        ' fourth field of account "me".
        File.WriteAllText(Path.Combine(srvDir, "my-glo.txt"), "house" & vbTab & "maison" & vbCrLf & "car" & vbTab & "voiture" & vbCrLf)
        ' srvDir is passed as the working directory, so the relative file names in accounts.txt
        ' resolve inside it.
        srv = StartStandIn(Path.Combine(srvDir, "WfsStub.exe"), srvDir, port)
    End Sub

    ''' <summary>
    ''' The process is stopped before the directory is deleted, because Windows will not delete the
    ''' executable of a running process.
    ''' </summary>
    Private Sub StopServer()
        StopStandIn(srv)
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Calls a form handler by name through reflection, non-public ones included, with a synthetic
    ''' KeyEventArgs. A misspelled name makes GetMethod return Nothing, and the Invoke then throws.
    ''' </summary>
    Private Shared Sub Key(f As Solnorix, handler As String, sender As Object, k As Keys)
        GetType(Solnorix).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(f, {sender, New KeyEventArgs(k)})
    End Sub

    ' Types the address and presses Enter; the password dialog is answered as a remote TM.
    Private Sub Connect(f As Solnorix, address As String)
        ' Only the dialog named "password" is answered, by clicking its first button. Every other
        ' dialog gets False.
        OnDialog = Function(d As Form)
                       If TypeOf d Is busForm AndAlso M1.busFormDialogName = "password" Then
                           CType(d, busForm).Button1.PerformClick() : Return True
                       End If
                       Return False
                   End Function
        f.addressBox.Text = address
        ' Enter released in the address box starts the connection.
        Key(f, "addressBox_KeyUp", f.addressBox, Keys.Enter)
        Pump(500)
    End Sub

    ' Ctrl+Alt+C, the keywords typed in the concordance dialog.
    Private Sub Concordance(f As Solnorix, words As String)
        ' The keywords are put into TextBox1 before the click, so the dialog closes with them
        ' filled in.
        OnDialog = Function(d As Form)
                       If TypeOf d Is busForm AndAlso M1.busFormDialogName = "concordance" Then
                           CType(d, busForm).TextBox1.Text = words
                           CType(d, busForm).Button1.PerformClick() : Return True
                       End If
                       Return False
                   End Function
        ' DGV_KeyDown is accessible from here and is called directly, unlike the KeyUp handlers,
        ' which go through Key.
        f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.C Or Keys.Control Or Keys.Alt)) : Pump(500)
    End Sub

    ''' <summary>
    ''' Reads the TM from disk, so the asserts see what the server actually wrote rather than what
    ''' the grid shows.
    ''' </summary>
    Private Function ServerFile() As String
        Return File.ReadAllText(Path.Combine(srvDir, "my.txt"))
    End Function

    ' The server's status for this client's session, as the client reads it.
    Private Function ServerStatus() As String
        ' The From header carries the client's session id, so the server reports on that session:
        ' a reply starting "[0." while logged in, "not connected" after logout.
        Dim wc As New Net.WebClient
        wc.Headers.Add("From", M1.fileSessionId)
        Return wc.DownloadString("http://127.0.0.1:" & port & "/my.txt/?getstatus")
    End Function

    <Fact>
    Public Sub TypedAddressConnectsBrowsesAndLogsOutAtClose()
        StartServer()
        Dim f As Solnorix = StartApp(dir)
        Try
            Connect(f, "wf://me:pw@127.0.0.1:" & port & "/my.txt")
            ' A successful connection records no messages.
            Assert.Empty(Messages)
            Assert.Equal(6, M1.fnPtr(M1.fileChannel, 3))
            ' After connecting, the address box shows the password as five asterisks.
            Assert.StartsWith("wf://me:*****@127.0.0.1:" & port & "/my.txt", f.addressBox.Text)
            ' Cells 4 and 6 hold the source and target text, and the rows follow the file's order.
            Assert.Equal(3, f.DGV.Rows.Count)
            Assert.Equal("A blue car", f.DGV.Rows(1).Cells(4).Value)
            Assert.Equal("L'arbre vert", f.DGV.Rows(2).Cells(6).Value)
            Assert.StartsWith("[0.", ServerStatus())
            ' Closing the tab logs out (cmd 25): the server no longer knows the session.
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.W Or Keys.Control)) : Pump(300)
            Assert.Equal("not connected", ServerStatus())

            ' Mistakes the server reports: a wrong password, an account it does not have.
            Connect(f, "wf://me:bad@127.0.0.1:" & port & "/my.txt")
            Assert.Contains(Messages, Function(m) m.StartsWith("The password is not valid."))
            Messages.Clear()
            Connect(f, "wf://nobody:pw@127.0.0.1:" & port & "/my.txt")
            Assert.Contains(Messages, Function(m) m.StartsWith("Account nobody does not exist."))
            ' a space typed for the port's colon: the request fails with its message
            Messages.Clear()
            ' With a space where the port's colon should be, the address carries no valid port.
            Connect(f, "wf://me:pw@127.0.0.1 " & port & "/my.txt")
            Assert.Contains(Messages, Function(m) m.Contains("returned an error."))
        Finally
            QuitApp(f)
            StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub EditAndDeleteAreWrittenOnTheServer()
        StartServer()
        Dim f As Solnorix = StartApp(dir)
        Try
            Connect(f, "wf://me:pw@127.0.0.1:" & port & "/my.txt")
            OnDialog = Nothing
            f.DGV.CurrentCell = f.DGV.Rows(1).Cells(6)
            ' After Enter on the target cell and Enter in the edit box, the edit box must hold the
            ' entry's current target text.
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.Enter)) : Pump(200)
            Key(f, "gridEditBox_KeyUp", f.gridEditBox, Keys.Enter) : Pump(200)
            Assert.Equal("Une voiture bleue", f.gridEditBox.Text)
            f.gridEditBox.Text = "Une auto bleue"
            ' This Enter commits the new text typed into the edit box.
            Key(f, "gridEditBox_KeyUp", f.gridEditBox, Keys.Enter) : Pump(300)
            ' The old entry is deleted (cmd 11) and the new one appended (cmd 10).
            Assert.DoesNotContain("Une voiture bleue", ServerFile())
            ' The new entry keeps its source and is written at the end of the file, so EndsWith
            ' checks it.
            Assert.EndsWith("A blue car" & vbTab & "FR-FR" & vbTab & "Une auto bleue" & vbCrLf, ServerFile())

            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(4)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.Delete)) : Pump(300)
            Assert.DoesNotContain("The red house", ServerFile())
            ' Deleting row 0 leaves 2 of the 3 rows.
            Assert.Equal(2, f.DGV.Rows.Count)
        Finally
            QuitApp(f)
            StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub ConcordanceAsksTheServer()
        StartServer()
        Dim f As Solnorix = StartApp(dir)
        Try
            Connect(f, "wf://me:pw@127.0.0.1:" & port & "/my.txt")
            Concordance(f, "tree")
            ' The server's entries holding the word (cmd 15) are shown as a filter.
            Assert.Equal(1, f.DGV.Rows.Count)
            Assert.Equal("The green tree", f.DGV.Rows(0).Cells(4).Value)
            Assert.Contains(Messages, Function(m) m.StartsWith("The blue background on selected lines means that a filter is currently applied."))
        Finally
            QuitApp(f)
            StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub ServerDialogAndReorganize()
        StartServer()
        ' Duplicates the "A blue car" entry, so the file has four entries and one repeated pair
        ' before the reorganization.
        File.AppendAllText(Path.Combine(srvDir, "my.txt"), "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & "A blue car" & vbTab & "FR-FR" & vbTab & "Une voiture bleue" & vbCrLf)
        Dim f As Solnorix = StartApp(dir)
        Try
            Connect(f, "wf://me:pw@127.0.0.1:" & port & "/my.txt")
            Dim shown As String = ""
            ' Records the name and caption of the last busForm shown, and returns False for every
            ' dialog.
            OnDialog = Function(d As Form)
                           If TypeOf d Is busForm Then shown = M1.busFormDialogName & ":" & d.Text
                           Return False
                       End Function
            ' From the ☰ menu, as the user does: the server dialog, then the reorganize command (cmd 4).
            Choose(f, "Send commands")
            ' The recorded string starts with the dialog name, so this confirms the server dialog
            ' opened.
            Assert.StartsWith("wfserver", shown)

            Choose(f, "Reorganize file")
            Assert.Contains(Messages, Function(m) m.StartsWith("This command reorganizes the file on the server."))
            ' One entry per source and target, sorted by source.
            Dim lines() As String = Split(ServerFile().TrimEnd(), vbCrLf)
            ' The header plus three entries once the duplicate is gone. Sorted by source, "A blue
            ' car" < "The green tree" < "The red house", so the first and last entry lines are as
            ' asserted.
            Assert.Equal(4, lines.Length)
            Assert.Contains("A blue car", lines(1))
            Assert.Contains("The red house", lines(3))
        Finally
            QuitApp(f)
            StopServer()
        End Try
    End Sub
    ''' <summary>
    ''' Builds one entry line in the seeded format: fixed date, TU, 0, source language (default
    ''' EN-US), source, FR-FR, target, CRLF. For example, TU("Der Hund", "Le chien", "DE-DE") gives
    ''' a German-source line.
    ''' </summary>
    Private Shared Function TU(src As String, trg As String, Optional lang As String = "EN-US") As String
        Return "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & lang & vbTab & src & vbTab & "FR-FR" & vbTab & trg & vbCrLf
    End Function

    <Fact>
    Public Sub InsertTakesTheLanguagesOfTheRemoteFile()
        StartServer()
        Dim f As Solnorix = StartApp(dir)
        Try
            Connect(f, "wf://me:pw@127.0.0.1:" & port & "/my.txt")
            ' The languages come from the file's header line, read in the first block.
            Assert.EndsWith("EN-US > FR-FR", f.addressBox.Text)
            OnDialog = Nothing
            f.DGV.CurrentCell = f.DGV.Rows(1).Cells(4)
            ' The new entry is sent with the header's languages and a placeholder target, and the
            ' grid grows from 3 to 4 rows.
            f.insertNewLine("A yellow bike") : Pump(500)
            Assert.Contains(vbTab & "EN-US" & vbTab & "A yellow bike" & vbTab & "FR-FR" & vbTab & "Target text here *************", ServerFile())
            Assert.Equal(4, f.DGV.Rows.Count)

            ' The delete confirmation names source and target; answered No, nothing is deleted.
            Messages.Clear()
            OnDialog = Function(d As Form)
                           ' The delete confirmation is a WfDialog, and clicking its No button
                           ' answers it.
                           If TypeOf d Is WfDialog Then CType(d, WfDialog).ButtonNO.PerformClick() : Return True
                           Return False
                       End Function
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(4)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.Delete)) : Pump(300)
            Assert.Equal("Source:~  The red house~~Target:~  La maison rouge", Messages(0))
            ' Because No was chosen, the entry stays in the server file.
            Assert.Contains("The red house", ServerFile())
        Finally
            QuitApp(f)
            StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub SearchAsksTheServer()
        StartServer()
        Dim sb As New Text.StringBuilder
        ' The purple moon entry goes in just before filler 150. After the 3 seeded entries and
        ' fillers 1 to 149, it is entry 153 of 303, well past the first page of rows.
        For i As Integer = 1 To 300
            If i = 150 Then sb.Append(TU("The purple moon", "La lune violette"))
            sb.Append(TU("Filler line " & i, "Ligne " & i))
        Next
        File.AppendAllText(Path.Combine(srvDir, "my.txt"), sb.ToString)
        Dim f As Solnorix = StartApp(dir)
        Try
            Connect(f, "wf://me:pw@127.0.0.1:" & port & "/my.txt")
            OnDialog = Nothing
            ' Beyond the page: the server gives the entry's place (cmd 80) and the page moves there.
            f.searchBox.Text = "purple moon"
            Key(f, "searchBox_KeyUp", f.searchBox, Keys.Enter) : Pump(300)
            ' The search moves the page so that the hit becomes the grid's first row.
            Assert.Equal("The purple moon", f.DGV.Rows(0).Cells(4).Value)
            Assert.Equal(4, M1.fnPtr(M1.fileChannel, 1))
            ' Find previous searches backwards on the server.
            f.searchBox.Text = "red house"
            ' Ctrl+Up searches backward from the purple moon entry, reaching "The red house", the
            ' file's first entry.
            Key(f, "searchBox_KeyUp", f.searchBox, Keys.Up Or Keys.Control) : Pump(300)
            Assert.Equal("The red house", f.DGV.Rows(0).Cells(4).Value)
            f.searchBox.Text = "zebra"
            Key(f, "searchBox_KeyUp", f.searchBox, Keys.Enter) : Pump(300)
            ' A word in no entry leaves the grid as it is and shows the not-found text in the
            ' status bar.
            Assert.Equal("[zebra] was not found.", f.ToolStripStatusLabel1.Text)
        Finally
            QuitApp(f)
            StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub FilterAndAppendGoThroughTheServer()
        StartServer()
        ' The clipboard TM is written to the data directory, not srvDir. It has four entries, and
        ' one of them has DE-DE as its source language, which does not match the remote file's
        ' EN-US.
        File.WriteAllText(Path.Combine(dir, "Clipboard.tmp"),
            "%20240101~120000" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%EN-US" & vbTab & "%L=0000000002" & vbTab & "%FR-FR" & vbTab & "%M=0000000000" & vbTab & "Other TM" & vbCrLf &
            TU("The white cat", "Le chat blanc") & TU("Der Hund", "Le chien", "DE-DE") & TU("A black dog", "Un chien noir") & TU("The grey mouse", "La souris grise"))
        Dim f As Solnorix = StartApp(dir)
        Try
            Connect(f, "wf://me:pw@127.0.0.1:" & port & "/my.txt")
            ' Appending a TM (here the clipboard's): entries of matching languages are sent (cmd 10),
            ' the German one is left out.
            OnDialog = Function(d As Form) TypeOf d Is progressBar
            f.appendTM(True) : Pump(500)
            ' The three EN-US entries are appended in their clipboard order, so the server file
            ' must end with exactly those three lines.
            Assert.EndsWith(TU("The white cat", "Le chat blanc") & TU("A black dog", "Un chien noir") & TU("The grey mouse", "La souris grise"), ServerFile())
            Assert.DoesNotContain("Der Hund", ServerFile())

            ' The filter "Source contains house" is run by the server (cmd 15).
            OnDialog = Function(d As Form)
                           If TypeOf d Is busForm AndAlso M1.busFormDialogName = "filter" Then
                               Dim b As busForm = CType(d, busForm)
                               ' Fills the filter dialog with the column choice, condition and
                               ' text of the filter named above.
                               b.ComboBox1.SelectedIndex = 4 : b.ComboBox2.SelectedIndex = 0 : b.TextBox1.Text = "house"
                               b.Button1.PerformClick() : Return True
                           End If
                           Return False
                       End Function
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.L Or Keys.Control)) : Pump(500)
            Assert.Equal(1, f.DGV.Rows.Count)
            Assert.Equal("The red house", f.DGV.Rows(0).Cells(4).Value)

            ' F8 removes the filter; a concordance then shows the server's hit.
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F8)) : Pump(300)
            ' Without the filter, the grid shows 3 seeded plus 3 appended entries.
            Assert.Equal(6, f.DGV.Rows.Count)
            Messages.Clear()
            Concordance(f, "tree")
            ' The concordance must not report an empty result; it must show the server's single
            ' hit.
            Assert.DoesNotContain(Messages, Function(m) m.Contains("did not find any qualifying data"))
            Assert.Equal(1, f.DGV.Rows.Count)
            Assert.Equal("The green tree", f.DGV.Rows(0).Cells(4).Value)
        Finally
            QuitApp(f)
            StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub PagingAndCtrlEndReachTheTailOfALongRemoteFile()
        StartServer()
        Dim sb As New Text.StringBuilder
        For i As Integer = 1 To 300
            ' The 80 dots make each entry long, so the 303 entries span several blocks from the
            ' server.
            sb.Append(TU("Entry " & i & " of a remote TM that the server sends in several blocks" & StrDup(80, "."), "Ligne " & i))
        Next
        File.AppendAllText(Path.Combine(srvDir, "my.txt"), sb.ToString)
        Dim f As Solnorix = StartApp(dir)
        ' Reads the source cell of the grid's last row.
        Dim last As Func(Of String) = Function() CStr(f.DGV.Rows(f.DGV.Rows.Count - 1).Cells(4).Value)
        Try
            Connect(f, "wf://me:pw@127.0.0.1:" & port & "/my.txt")
            OnDialog = Nothing
            ' PgDn goes from block to block (cmd 26) down to the last entry.
            For k As Integer = 1 To 30
                If last().StartsWith("Entry 300 ") Then Exit For
                f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.PageDown))
            Next
            Assert.StartsWith("Entry 300 ", last())
            ' Ctrl+Home goes back to the file's first entry, and Ctrl+End must then reach the tail
            ' directly.
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.Home Or Keys.Control)) : Pump(100)
            Assert.Equal("The red house", f.DGV.Rows(0).Cells(4).Value)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.End Or Keys.Control)) : Pump(100)
            Assert.StartsWith("Entry 300 ", last())
        Finally
            QuitApp(f)
            StopServer()
        End Try
    End Sub
End Class
