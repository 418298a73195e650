' Drives the main form's grid paging, status-bar text, tab switching, startup and shutdown for an
' editor that keeps several files open on numbered channels. Almost every member reads and writes
' shared per-channel state indexed by fileChannel: fnPtr holds the selected row (slot 0), column
' (slot 1), an editing mode where 5 means a segment is open (slot 3), a choice between XML and
' text headers (slot 5) and a line count (slot 7), while flObject holds each channel's status and
' stream. The flags blockEvents, vbBusy and isGridBusy are raised around grid changes so that
' handlers and updateStatusBar skip work while the grid is being rebuilt. Switching tabs, deleting
' lines and closing all follow the same order: write back pending edits, save a dirty block,
' refresh the file header, then close or reload the channel.
Option Explicit On
Imports System.IO
Imports InputBoxResults = PlusTools.M1.InputBoxResults
Imports System.Threading
Imports Microsoft.Win32
Imports PlusTools.M1
Imports System.Net.Http
Imports System.Math
Imports System.Reflection

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Moves the selection up one row; on the first row it pages the file back by one line and
    ''' redraws instead. noRefresh skips reselecting the cell, but the three flags are still cleared
    ''' at the end.
    ''' </summary>
    Public Sub scrollSmallUp(Optional ByVal noRefresh As Boolean = False)
        If isPcom Or flObject(fileChannel).bStatus = 0 Then Exit Sub
        ' The grid's own current row wins over the stored pointer unless a cell is being edited,
        ' so mouse and keyboard moves stay in step.
        If DGV.CurrentCell IsNot Nothing And dgvCellEditing = 0 Then fnPtr(fileChannel, 0) = DGV.CurrentCell.RowIndex
        blockEvents = True
        If fnPtr(fileChannel, 0) < 1 Then
            fnPtr(fileChannel, 2) = linePtr(0, 1)
            ' A start at or past the loaded block is pulled back 1000 characters and then floored
            ' at 1; with a 5000-character block and a pointer of 5200 the start becomes 4000.
            If fnPtr(fileChannel, 2) >= dataBlock.Length Then fnPtr(fileChannel, 2) = dataBlock.Length - 1000
            If fnPtr(fileChannel, 2) < 1 Then fnPtr(fileChannel, 2) = 1
            ' Slot 9 keeps the starting offset before moveBackInFileNbrOfLines moves slot 2; a
            ' False result means no earlier line was found.
            fnPtr(fileChannel, 9) = fnPtr(fileChannel, 2) : Dim wasFound As Boolean = moveBackInFileNbrOfLines(1)
            If Not wasFound Then
                ' With a filtered block loaded, the start counts as reached only when
                ' findPreviousTransUnit also returns 0.
                If Len(singleBlock) > 10 Then
                    ' single block is set
                    If findPreviousTransUnit(fnPtr(fileChannel, 2)) = 0 Then
                        statusPrefix = "Beginning of file!  "
                        fileLastTU = 1
                    End If
                Else
                    statusPrefix = "Beginning of file!  "
                    fileLastTU = 1
                End If
            End If
            ' After paging back, the selection sits on the top row of the new page.
            fnPtr(fileChannel, 0) = 0
            blockEvents = False
            allowGoToLastLine = False
            displayEditorPage(False, True)
            If isGridKeyDown Then
                vbBusy = True
                DGV.Refresh()
                vbBusy = False
            End If
        Else
            fnPtr(fileChannel, 0) -= 1
            If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
        End If
        If Not noRefresh Then
            blockEvents = True
            isGridBusy = True
            ' Only a visible cell is selected, and any failure while selecting is ignored.
            If DGV.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Visible() Then
                Try
                    DGV.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Selected() = True
                    If Not WebBrowserTarget.Visible() Then setToolStrip()
                Catch ex As Exception

                End Try
            End If
        End If
        blockEvents = False
        isGridBusy = False
        allowGoToLastLine = False
    End Sub

    ''' <summary>
    ''' Keeps the characters up to a quarter of the width, then " (...) ", then everything from
    ''' three quarters of the width onward; a 100-character path at width 40 gives characters 1 to
    ''' 10, the marker, and characters 30 to 100.
    ''' </summary>
    Public Function abbreviatedFile(theFile As String, theWidth As Integer) As String
        If Len(theFile) > theWidth Then
            abbreviatedFile = Mid(theFile, 1, theWidth * 0.25) & " (...) " & Mid(theFile, theWidth * 0.75)
        Else
            abbreviatedFile = theFile
        End If
    End Function

    ''' <summary>
    ''' Hides the search bar, progress controls, track bar, test label, Button1 and scrollers,
    ''' leaving the status bar for an empty grid.
    ''' </summary>
    Public Sub minimalDisplay()
        showSearchBar(False)
        ProgressBar1.Visible = False
        LabelProgress.Visible = False
        gridLabelTestSize.Visible = False
        TrackBar1.Visible = False
        Button1.Visible = False
        setScrollersVisible(False)
    End Sub

    Public Sub updateStatusBar()
        ' Undoes flashMessage's bold font and red text once, on the first update after a flash.
        If wasFlashed Then
            tButton5.BackColor = tButton4.BackColor
            ToolStripStatusLabel1.Font = uiFont
            ToolStripStatusLabel1.ForeColor = UItextColor
            wasFlashed = False
        End If

        Dim newline As String = ""
        Dim connect As String = ""
        Dim stillsearch As String = ""
        If Len(fileName(fileChannel, 0)) < 1 Then Exit Sub
        If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
        If ToolStripStatusLabel1.ForeColor <> ToolStripStatusLabel2.ForeColor Then
            ToolStripStatusLabel1.ForeColor = ToolStripStatusLabel2.ForeColor : ToolStripStatusLabel1.Font = ToolStripStatusLabel2.Font
        End If
        ' The label style is restored before this check, so it still happens while the grid is
        ' busy.
        If isGridBusy Then Exit Sub
        ' An empty grid picks its message from the channel status: -2 means the local file is in
        ' use, or the connection failed when the name holds "://"; any other status reports no
        ' data.
        If dgvRowCount < 1 And Len(fileName(fileChannel, 0)) > 0 Then
            minimalDisplay()
            If flObject(fileChannel).bStatus <> -2 Then
                newline = "Sorry, no data to display"
                connect = ""
                If fnPtr(fileChannel, 5) Then
                    newline = newline & " for " & CStr(flObject(fileChannel).bSourceLang) & " > " & CStr(flObject(fileChannel).bTargetLang) & ". "
                    connect = " with other languages"
                Else
                    newline = newline & ". "
                End If
                If InStr(fileName(fileChannel, 0), "://") > 0 Then newline = newline & "Verify the connection. "
            ElseIf InStr(fileName(fileChannel, 0), "://") = 0 Then
                newline = "This file is already used by another process. "
            Else
                newline = "This connection failed. "
            End If
            newline = newline & "To retry" & connect & ", click in the address bar, then press Enter."
            ToolStripStatusLabel1.Text = newline
            fnPtr(fileChannel, 3) = 0
            ' The Tag "!" limits the dialog to one showing; it is cleared only once a non-empty
            ' grid reaches the reset below.
            If CStr(ToolStripStatusLabel1.Tag) <> "!" Then
                newline = Replace(newline, ". ", ".~~")
                WfMessageBox(newline, MsgBoxStyle.OkOnly, "+Tools")
                ToolStripStatusLabel1.Tag() = "!"
            End If
            ' Pointers and the block pointer go back to zero so the next load starts at the top.
            isFilteredFile(1)
            flObject(fileChannel).bBlockPointer = 0
            fnPtr(fileChannel, 0) = 0 : fnPtr(fileChannel, 1) = 0
            isEscape = 0
            setGridColor()
            setAddressBar(True)
            Exit Sub
        End If
        ToolStripStatusLabel1.Tag() = ""
        If FilterIsApplied(fileChannel) = 1 Then
            stillsearch = "     " & ctrlKey & "+C: Copy selected" & "    " & ctrlKey & "+Del: Delete selected."
            ' Filter types 1 and 2 show the filter note on one line, 3 a fixed label, and 7 two
            ' texts that isSuspiciousTU fills from single spaces, joined by "  ~  ".
            Select Case typeOfFilter(fileChannel)
                Case 1, 2
                    newline = Replace(getFilterNote, vbCrLf, Space(3)) & stillsearch
                Case 3
                    newline = "Redundant filter" & stillsearch
                Case 7
                    lineStatusAndSplit(DGV.Rows(fnPtr(fileChannel, 0)).Tag.ToString, True)
                    newline = " "
                    connect = " "
                    isSuspiciousTU(newline, connect)
                    newline = newline & "  ~  " & connect
            End Select
        Else
            ' In editing mode the browser shows edit keys, with the tag hint only when the source
            ' contains moreThan; with the browser hidden, a start hint is also kept in the label's
            ' Tag.
            If fnPtr(fileChannel, 3) = 5 Then
                If WebBrowserTarget.Visible Then
                    If InStr(sourceAsSeenInBrowser, moreThan) > 0 Then
                        newline = "To place a tag, press < or / or *" & "    " & vbCrLf
                    Else
                        newline = ""
                    End If
                    newline = newline & "Escape: Cancel+Close segment" & "    F3: Toggle case" & "    F6: Query MT"
                Else
                    newline = "Start translating: " & altKey & "+Down"
                    If Len(catTMfile) > 0 Then newline = newline & "    Concordance: " & ctrlKey & "+" & altKey & "+C"
                    ToolStripStatusLabel1.Tag() = newline
                End If
            Else
                newline = ""
            End If
        End If

        ' A prefix longer than 10 characters replaces the hint text.
        If Len(statusPrefix) > 10 Then newline = ""
        ToolStripStatusLabel1.Text = statusPrefix & newline
        ' Chr(160) marks a long prefix as already shown: the first update appends it, and the next
        ' update finds it and clears the prefix unless autoMode is nonzero.
        If InStr(statusPrefix, Chr(160)) > 0 Then
            If autoMode = 0 Then statusPrefix = ""
        ElseIf Len(statusPrefix) > 10 Then
            statusPrefix = statusPrefix & Chr(160)
        End If
        ' Outside editing mode the text is rebuilt: a filtered view counts its block's lines,
        ' otherwise slot 7 is used, and with neither a short text gets the key hints.
        If fnPtr(fileChannel, 3) <> 5 Then
            If linesInsingleBlock > 0 And FilterIsApplied(fileChannel) > 0 Then
                newline = newline & "  ~  " & Format(linesInsingleBlock, "#,##0") & " lines "
            ElseIf fnPtr(fileChannel, 7) > 0 Then
                newline = newline & "  " & Format(fnPtr(fileChannel, 7), "#,##0") & " lines "
            Else
                If Len(newline) < 4 Then newline = newline & "    Enter: edit cell" & "  ~  Insert: add line" & "  ~  Del: delete line" & "  ~  " & "F5: count lines"
            End If
            ToolStripStatusLabel1.Text = newline.Trim
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reads progress counters from a "&lt;!--WFCN" comment in the loaded block as four 8-character
    ''' fields starting 8, 18, 28 and 38 characters from the marker; the fourth becomes slot 7, the
    ''' line count updateStatusBar shows. When "-00000000B-" appears within 100 characters of the
    ''' marker, the fields are left untouched.
    ''' </summary>
    Public Sub getDocumentProgress()
        Dim fL As Integer = InStr(dataBlock, "<!--WFCN")
        If fL > 0 Then
            If InStr(Mid(dataBlock, fL, 100), "-00000000B-") = 0 Then
                catTranslatedChars = Mid(dataBlock, fL + 8, 8)
                catSourceChars = Mid(dataBlock, fL + 18, 8)
                catEmptyTargets = Mid(dataBlock, fL + 28, 8)
                fnPtr(fileChannel, 7) = Mid(dataBlock, fL + 38, 8)
            End If
        End If
    End Sub

    Public Sub makePreviewVisible()
        ' A zero setting closes the preview; otherwise a shown DataGridView2 is realigned to
        ' catTopOfAC when acListType is 1 and it has moved, or just brought to front.
        If catShowPreviewCompanion = 0 Then
            closeForm(previewCompanion)
        ElseIf DataGridView2.Visible Then
            If DataGridView2.Top <> catTopOfAC And acListType = 1 Then
                DataGridView2.Top = catTopOfAC
            Else
                DataGridView2.BringToFront()
            End If
        End If
    End Sub

    Public Sub tabIndexChange(ByVal thisIndex As Integer)
        ' The switch is skipped only when all three flags are set together.
        If vbBusy And blockEvents And isPcom Then
            Exit Sub
        End If
        Dim thisChannel As Integer = 11

        ' An open segment is written back first; otherwise finalizeCell returning True cancels the
        ' switch.
        If fnPtr(fileChannel, 3) = 5 Then
            If WebBrowserTarget.Visible Then pushOpenSegment()
        ElseIf finalizeCell(False) Then
            Exit Sub
        End If

        closeForm(tmCompanion)
        closeForm(gloCompanion)
        closeForm(previewCompanion)
        ' The old channel's variables are saved and its header rewritten before its file is
        ' closed; the header is skipped for XML while a segment is open.
        pushFileVariables(fileChannel, False)
        If catBlockIsDirty > 0 Then saveBlockIfneeded(True)

        If fnPtr(fileChannel, 5) Then
            If fnPtr(fileChannel, 3) <> 5 Then updateXMLheader()
        Else
            updateTxtHeader()
        End If
        closeBinaryFile()

        ' The channel numbered mtFnnb is also closed when open, which changes fileChannel until
        ' the new index is assigned.
        If flObject(mtFnnb).bStatus Then
            fileChannel = mtFnnb
            closeBinaryFile()
        End If
        fileChannel = thisIndex
        countReorganizeTabs()
        OpenAnyFile()
        ' After opening, the name stored on channel 11, when set, is shown in a dialog.
        If Len(fileName(thisChannel, 0)) > 0 Then WfMessageBox(fileName(thisChannel, 0), MsgBoxStyle.OkOnly, "+Tools")

    End Sub

    Public Sub closeAll()
        blockEvents = True
        closeForm(tmCompanion)
        closeForm(gloCompanion)
        closeForm(previewCompanion)
        blockEvents = False
        isEscape = True : isQuit = True
        ' applicationIsClosing is set only at the end, so a second call closes the companions and
        ' then returns without saving again.
        If applicationIsClosing = True Then Exit Sub
        If catBlockIsDirty > 0 Then saveBlockIfneeded(True)
        If fnPtr(fileChannel, 5) Then
            updateXMLheader()
        Else
            updateTxtHeader()
        End If
        Timer1.Stop()
        timerIsStarted = False
        Dim prevChannel As Integer = fileChannel
        ' The loop moves the shared fileChannel itself because DisconnectWFR and closeBinaryFile
        ' take no channel argument; status -1 is disconnected, positive status closed, and all 20
        ' channels end at 0.
        For fileChannel = 0 To 19
            If flObject(fileChannel).bStatus = -1 Then DisconnectWFR()
            If flObject(fileChannel).bStatus > 0 Then closeBinaryFile()
            flObject(fileChannel).bStatus = 0
        Next
        fileChannel = prevChannel
        isEscape = True : isQuit = True
        saveConfig()
        applicationIsClosing = True

    End Sub

    ''' <summary>
    ''' Finds the application folder in this order: a current directory beginning with "/home/",
    ''' then a PlusTools folder under Documents (created if missing), then the application's base
    ''' directory. It then reads PlusTools.cfg there for the settings-file path, message flags and
    ''' default languages.
    ''' </summary>
    Public Sub getAppDirs()
        Const conVar As String = "CurrentSetup="
        Dim readParams As String = ""
        Dim ctr As Integer
        Dim auxVar As String = ""
        ptCopyright = "Copyright © Alex Sample, 1998-" & Date.Today.Year
        folderSeparator = "\"
        If osType = OStypes.Mac Or osType = OStypes.Linux Then folderSeparator = "/"
        auxVar = CurDir()
        If InStr(1, auxVar, "/home/", CompareMethod.Text) = 1 Then
            applicationDir = auxVar
            GoTo jump05
        End If
        If Len(applicationDir) < 1 Then
            Try
                auxVar = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                If Len(auxVar) > 1 Then
                    ' The separator follows whichever slash the path uses, when it uses only one
                    ' kind.
                    If InStr(auxVar, "\") = 0 And InStr(auxVar, "/") > 0 Then folderSeparator = "/"
                    If InStr(auxVar, "/") = 0 And InStr(auxVar, "\") > 0 Then folderSeparator = "\"
                    applicationDir = auxVar & folderSeparator & "PlusTools"
                    ReplaceIfFound(applicationDir, folderSeparator & folderSeparator, folderSeparator, CompareMethod.Binary)
                    If Not Directory.Exists(applicationDir) Then
                        Directory.CreateDirectory(applicationDir)
                        waitMilliSeconds(10, False)
                        ' A folder that still does not exist after the short wait leaves the name
                        ' empty, so the base directory is used next.
                        If Not Directory.Exists(applicationDir) Then
                            applicationDir = ""
                        End If
                    End If
                End If
            Catch eX As Exception
                applicationDir = ""
            End Try
        End If
        If Len(applicationDir) < 2 Then
            Try
                applicationDir = System.AppDomain.CurrentDomain.BaseDirectory & folderSeparator
            Catch eX As Exception
                applicationDir = ""
            End Try
        End If

jump05:
        If InStr(applicationDir, "\") = 0 And InStr(applicationDir, "/") > 0 Then folderSeparator = "/"
        If InStr(applicationDir, "/") = 0 And InStr(applicationDir, "\") > 0 Then folderSeparator = "\"
        ' A trailing separator is added and doubled separators collapsed, so file names can be
        ' appended directly.
        applicationDir = applicationDir & folderSeparator
        ReplaceIfFound(applicationDir, folderSeparator & folderSeparator, folderSeparator, CompareMethod.Binary)
        If Len(applicationDir) < 2 Then applicationDir = CurDir()
        readFileIntoString(applicationDir & "PlusTools.cfg", readParams, "")
        iniPathFile = findIniParam(readParams, conVar, "")
        ' The cfg values apply only when the file read back more than 10 characters.
        If Len(readParams) > 10 Then
            If iniPathFile.Length > 0 AndAlso Not fileExists(iniPathFile, False) Then
                If InStr(1, iniPathFile, "plustools.ini", CompareMethod.Text) = 0 Then WfMessageBox(iniPathFile & "~~was not found! Defaulting to PlusTools.ini", MsgBoxStyle.OkOnly, "+Tools")
                iniPathFile = applicationDir & "PlusTools.ini"
            End If
            ' Padding with 51 zeros gives each of the 51 flags a digit; "101" sets flags 0 and 2
            ' to 1 and the rest to 0.
            auxVar = findIniParam(readParams, "CancellableMessages=", "") & StrDup(51, "0")
            For ctr = 0 To 50
                userEducation(ctr) = Val(Mid(auxVar, ctr + 1, 1))
            Next ctr
            auxVar = findIniParam(readParams, "Languages=", "")
            ctr = InStr(auxVar, ",")
            ' Languages split at the first comma only when it is past the first character: "en,fr"
            ' gives en and fr, while ",fr" changes nothing.
            If ctr > 1 Then userSourceLang = Mid(auxVar, 1, ctr - 1) : userTargetLang = Mid(auxVar, ctr + 1)
        End If
        ' A settings path that does not exist is dropped and replaced by PlusTools.ini in the
        ' application folder, or a bare name when that folder is empty.
        If iniPathFile.Length > 0 AndAlso Not fileExists(iniPathFile, False) Then iniPathFile = ""
        If iniPathFile.Length < 1 Then
            If applicationDir.Length > 1 Then
                iniPathFile = applicationDir & "PlusTools.ini"
            Else
                iniPathFile = "PlusTools.ini"
            End If
        End If

        If isDebugger Then WfMessageBox(CurDir() & vbNewLine & vbNewLine & applicationDir & vbNewLine & vbNewLine & iniPathFile, MsgBoxStyle.OkOnly, "+Tools")
        fileExists(applicationDir & "events.log", True)

    End Sub

    Private Sub Solnorix_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        muteDebug = True
        ' The form may not grow past the working area of the screen it is on.
        MaximumSize = Screen.FromRectangle(Bounds).WorkingArea.Size

        ' DoubleBuffered is a protected property, so reflection sets it on each grid and browser.
        DGV.GetType().InvokeMember("DoubleBuffered", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.SetProperty, Nothing, DGV, New Object() {True})
        DataGridView2.GetType().InvokeMember("DoubleBuffered", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.SetProperty, Nothing, DataGridView2, New Object() {True})
        WebBrowserSource.GetType().InvokeMember("DoubleBuffered", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.SetProperty, Nothing, WebBrowserSource, New Object() {True})
        WebBrowserTarget.GetType().InvokeMember("DoubleBuffered", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.SetProperty, Nothing, WebBrowserTarget, New Object() {True})

        lastStop = timeNow.ElapsedMilliseconds : busFormShown = False
        ' Button1's starting colors are kept as the defaults, before loadConfig and
        ' resetsingleBlock run.
        buttonDefaultBackColor = Button1.BackColor : buttonDefaultForeColor = Button1.ForeColor
        loadConfig() : resetsingleBlock()

    End Sub

    Private Sub Solnorix_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        ' Setting Width and Height inside can raise more events, so blockEvents stops re-entry.
        If blockEvents Then Exit Sub
        blockEvents = True
        ' Only a non-maximized size that does not cover the working area is stored, after
        ' sanityMainWidthHeight adjusts it.
        If Me.WindowState <> FormWindowState.Maximized And Not coversWorkingArea() Then
            formWidth = Me.Width : formHeight = Me.Height
            sanityMainWidthHeight() : Me.Width = formWidth : Me.Height = formHeight : windowIsMaximized = False
        Else
            windowIsMaximized = True
        End If
        blockEvents = False
        drawTabs() : redrawEditor()
        blockEvents = False
    End Sub

    ' A window manager's maximize, which Mono reports as Normal, leaves the window over the working area.
    Function coversWorkingArea() As Boolean
        Return Width >= Screen.FromControl(Me).WorkingArea.Width And Height >= Screen.FromControl(Me).WorkingArea.Height
    End Function

    Private Sub DGV_Click(sender As Object, e As EventArgs) Handles DGV.Click
        If dgvVerifySelectedLineColumn(True) Then
            ' While an editor is shown the click selects the stored cell and starts editing after
            ' a short pause; otherwise it selects the cell normally.
            If WebBrowserTarget.Visible Or gridEditBox.Visible Then
                DGV.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Selected() = True : waitMilliSeconds(10, False)
                DGV.BeginEdit(False)
            Else
                selectCell(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected entry by overwriting it with spaces of the same encoded length, so
    ''' other entries keep their file offsets, then reloads the page.
    ''' </summary>
    Public Sub deleteLine()
        Dim oldTranLen As Integer = 0
        Dim fileLocation As Long
        Dim newline As String = ""
        Dim connect As String = ""
        If fnPtr(fileChannel, 3) = 5 Or vbBusy Or DGV.CurrentCell Is Nothing Or flObject(fileChannel).bStatus = 0 Then Exit Sub
        If Not dgvVerifySelectedLineColumn(True) Then Exit Sub
        ' The last remaining row cannot be deleted.
        If dgvRowCount < 2 Then
            WfMessageBox("Sorry, this is not possible.", MsgBoxStyle.OkOnly, "Deleting a line")
            Exit Sub
        End If
        If Not goGetOneTU() Then Exit Sub
jump10:
        If thisEntry.Length < 3 Then Exit Sub
        ' Trailing CR and LF characters are trimmed, stopping once the entry is shorter than 2
        ' characters.
        Do While InStr(vbCrLf, Mid(thisEntry, thisEntry.Length)) > 0
            thisEntry = Mid(thisEntry, 1, thisEntry.Length - 1)
            If thisEntry.Length < 2 Then Exit Do
        Loop

        ' Channel variables are saved under 5 here and restored at the matching popFileVariables.
        pushFileVariables(5, False)
        ' Source and target are cut to 60 characters for the confirmation text.
        newline = tuFields(tuSourceIdx) : If newline.Length > 60 Then newline = Mid(newline, 1, 60) & "..."
        connect = tuFields(tuTargetIdx) : If Len(connect) > 60 Then connect = Mid(connect, 1, 60) & "..."
        newline = "Source:~  " & newline & "~~Target:~  " & connect
        ' When both texts are short, the labels stay on the same line as the text.
        If newline.Length < 40 And connect.Length < 40 Then newline = newline.Replace(":~", ":")
        ListReplace(newline, (vbCr & ":," & vbLf & ":,°°°:" & vbCr & vbCr), CompareMethod.Binary)
        If WfMessageBox(newline, MsgBoxStyle.YesNo, "Delete the current line?") <> MsgBoxResult.Yes Then
            blockEvents = False : Exit Sub
        End If
        vbBusy = True
        If InStr(fileName(fileChannel, 0), "://") Then deleteWFSEntry(thisEntry)
        ' A filtered view blanks the entry in its block and writes the block to the filter file as
        ' well.
        If FilterIsApplied(fileChannel) > 0 Then
            ReplaceIfFound(dataBlock, thisEntry, StrDup(Len(thisEntry), " "), CompareMethod.Binary)
            singleBlock = dataBlock
            writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
            ' The file holds the entry without what the filter added: a concordance's leading digit
            ' and the marker (ChrW(3), the selection flag, two pointer characters).
            If typeOfFilter(fileChannel) = 2 Then thisEntry = Mid(thisEntry, 2)
            truncateStr(thisEntry, ChrW(3))
        End If
        ' diffUTF16toUTF8 is added to the character count so the blank covers the entry's length
        ' in the file, not just its characters.
        oldTranLen = Len(thisEntry) + diffUTF16toUTF8(thisEntry)
        If InStr(fileName(fileChannel, 0), "://") = 0 Then
            thisEntry = StrDup(oldTranLen, " ")
            fileLocation = linePtr(fnPtr(fileChannel, 0), 0)
            writeBinaryText(fileLocation, thisEntry, False)
            ' A filtered view reads its block, not the file: the write, at a file offset past the
            ' block's length, set the file's length in its place.
            If FilterIsApplied(fileChannel) > 0 Then flObject(fileChannel).bFileLenChars = dataBlock.Length
        End If
        popFileVariables(5, False)
        ' The caches are emptied so the next display reads fresh text instead of the deleted
        ' entry.
        For oldTranLen = 0 To 5 : dataBlockCache(oldTranLen) = "" : Next oldTranLen
        If FilterIsApplied(fileChannel) < 1 Then dataBlock = ""
        ' The line count drops by one and the counters are recomputed from the block.
        vbBusy = False : blockEvents = False : fnPtr(fileChannel, 7) -= 1 : updateXlfCounters(dataBlock)
jump15:
        displayEditorPage(True, False)
        blockEvents = False
    End Sub

    ''' <summary>
    ''' Clears the filter flag and resets the channel's length: status 0 or below -1 empties the
    ''' block, a local file takes its stream length, and a remote one restores the saved length and
    ''' line count when a block is loaded.
    ''' </summary>
    Public Sub resetsingleBlock()
        FilterIsApplied(fileChannel) = 0
        lastPageDisplayed = False
        If flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 Then singleBlock = "" : singleBlockPtr = "" : Exit Sub
        If InStr(fileName(fileChannel, 0), "://") = 0 Then
            Try : flObject(fileChannel).bFileLenChars = flObject(fileChannel).bStream.Length : Catch ex As Exception : End Try
            ' An even bUnicode value halves the stream length, so 2000 bytes count as 1000
            ' characters.
            If flObject(fileChannel).bUnicode Mod 2 = 0 Then flObject(fileChannel).bFileLenChars /= 2
            savedEOF = flObject(fileChannel).bFileLenChars
        ElseIf Len(singleBlock) > 10 And savedEOF > 0 Then
            flObject(fileChannel).bFileLenChars = savedEOF : fnPtr(fileChannel, 7) = savedGridCntLines
        End If
    End Sub

    Public Sub quitApplication()
        If catBlockIsDirty > 0 Then saveBlockIfneeded(True)
        HideModeless()
        ' Quitting is offered only while the target browser is hidden; showHelp returning 1 closes
        ' the form, and any other answer sets cancelQuit.
        If WebBrowserTarget.Visible() = False Then
            If showHelp(30, "", "Quit +Tools?", MsgBoxStyle.OkCancel, "") = 1 Then
                cancelQuit = False : Me.Close()
            Else
                cancelQuit = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows text in bold on red for 250 ms, then red on the tab color; wasFlashed lets the next
    ''' updateStatusBar restore the normal font and text color.
    ''' </summary>
    Public Sub flashMessage(ByVal theText As String)
        ToolStripStatusLabel1.Font = New System.Drawing.Font(gridFontName, gridFontSize, System.Drawing.FontStyle.Bold)
        ToolStripStatusLabel1.BackColor = Color.Red
        ToolStripStatusLabel1.Text = theText
        ToolStripStatusLabel1.Refresh()
        waitMilliSeconds(250, False)
        ToolStripStatusLabel1.BackColor() = selectedTabBackColor : ToolStripStatusLabel1.ForeColor() = Color.Red : wasFlashed = True
    End Sub

End Class
