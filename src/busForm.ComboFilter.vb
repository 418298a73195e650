Option Compare Text

Imports System.Windows.Automation
Imports System.Runtime.InteropServices
Imports PlusTools.Business_Styles

Partial Public Class busForm
    Inherits System.Windows.Forms.Form

    Private comboList() As String
    Private comboBack() As String
    Private comboLength As Integer

    ''' <summary>
    ''' Filters the drop-down against a master copy held in comboBack, so earlier filtering never
    ''' shrinks the set that later searches see.
    ''' </summary>
    Sub fuzzyMatchComboBox(ByVal theCombo As ComboBox)
        '                     returns a combo dropdown list with items of the combo list based on the entry in the combo box.
        '                     If an entry is made in the combo box, a list of items containing the entry is returned.

        Dim counter As Integer
        Dim innerIndex As Integer = 0
        If blockEvents Then Exit Sub

        Dim searchString As String = theCombo.Text.Trim
        If searchString Is Nothing OrElse searchString = "" Then Exit Sub
        If comboList(0) Is Nothing Then resetStringArray(comboList, -1, False)
        If comboBack(0) Is Nothing Then resetStringArray(comboBack, -1, False)
        ' Held while Items and Text are rewritten below, and cleared again on every exit after
        ' this point.
        blockEvents = True

        'Populate combList() and combBack() with existing ComboBox items:

        If Len(comboBack(0)) < 1 Then
            ' Copied only while comboBack is still empty, so it keeps the first item set seen. At
            ' most 512 entries (0 to 511) are stored; with 3 items comboLength is 3.
            For counter = 0 To theCombo.Items.Count - 1
                comboBack(counter) = theCombo.Items.Item(counter).ToString
                If counter > 510 Then Exit For
            Next
            comboLength = counter
        End If

        'Populate comboList with selected comboBack items:


        If Len(searchString) = 1 Then 'Leave dropdown list unchanged
            blockEvents = False
            Exit Sub
        End If

        If Len(searchString) < 2 Then

            theCombo.Items.Clear()
            For counter = 0 To 510

                If Len(comboBack(counter)) < 1 Then Exit For
                theCombo.Items.Add(comboBack(counter))
                theCombo.SelectedIndex = -1
            Next

            theCombo.DroppedDown = True
            If theCombo.Items.Count > 0 Then theCombo.SelectedIndex = -1
            theCombo.Text = searchString
            theCombo.SelectionStart = Len(searchString)
            Cursor.Current = Cursors.Default
            blockEvents = False
            Exit Sub

        End If

        ' Two characters match only at the start, three or more match anywhere. Option Compare
        ' Text makes InStr ignore case: "ab" finds "Abc" but not "cab".
        For counter = 0 To 510
            If thisListLine = 40 Or Len(comboBack(counter)) < 1 Then Exit For

            If Len(searchString) < 3 Then
                If InStr(1, comboBack(counter), searchString) = 1 Then
                    comboList(innerIndex) = comboBack(counter)
                    innerIndex += 1
                End If
            Else
                If InStr(1, comboBack(counter), searchString) > 0 Then
                    comboList(innerIndex) = comboBack(counter)
                    innerIndex += 1
                End If
            End If

        Next counter

        ' The fill loop stops at the first empty entry, so these end the new list and hide longer
        ' matches left from an earlier search.
        comboList(innerIndex) = ""
        comboList(innerIndex + 1) = ""
        If thisListLine <> 40 Then
            theCombo.Items.Clear()
            For counter = 0 To 510
                If Len(comboList(counter)) < 1 Then Exit For
                theCombo.Items.Add(comboList(counter))
            Next

            theCombo.DroppedDown = True
            If theCombo.Items.Count > 0 Then theCombo.SelectedIndex = -1
            theCombo.Text = searchString
            If Len(searchString) > 0 Then theCombo.SelectionStart = Len(searchString)
        End If

        theCombo.DroppedDown = True
        Cursor.Current = Cursors.Default
        blockEvents = False

    End Sub

    Private Sub ComboBox_KeyDown(sender As Object, e As KeyEventArgs) Handles ComboBox1.KeyDown, ComboBox2.KeyDown
        ' Key codes 2 to 48 (Backspace, Enter, Escape, Space, arrows, Delete, D0) set 40, which
        ' makes the filter stop and leave the items unchanged. Shift, held for a capital, does not.
        If e.KeyCode > 1 And e.KeyCode < 49 And e.KeyCode <> Keys.ShiftKey Then thisListLine = 40
    End Sub

    Private Sub ListView1_DoubleClick(sender As Object, e As EventArgs) Handles ListView1.DoubleClick
        ListView1_KeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

End Class
