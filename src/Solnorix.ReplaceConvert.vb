' Runs find-and-replace on either the current export line or one translation-unit field, builds
' the output header for four target formats, and turns a parsed unit into a tab-separated row.
' doReplacement chooses its target from doReplaceIdx for the current fileChannel. It uses myRegex
' when regex replacement is enabled and that object exists, and otherwise uses FoundText with
' replaceInLine; only a non-preview run writes back into thisEntry. makeFileHeader copies the
' language settings into channel 9 and, for the two text formats, builds the header while
' fileChannel is 9. All state is shared through class arrays indexed by fileChannel.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form
    '
    ' Search & replace has been processed.
    ' Either, replace entire contents of found field, if only found text was specified.
    ' Or, just replace the "FindText" itself.
    ' Return true if replacement is made.
    '
    Function doReplacement(ByVal preview As Boolean, ByRef searchReplacementText As String, ByRef searchReplacedText As String) As Boolean

        Dim idx As Integer
        M1.vbBusy = True
        Try

            If Not preview Then
                ' Only real runs are counted here, and the count goes up whether or not anything
                ' matches.
                processedLineCnt += 1
            End If

            ' The value 99 selects the whole export line; any other value is used as an index into
            ' tuFields.
            Select Case doReplaceIdx(fileChannel)

                Case 99 'ExportLine

                    ' Replace in downloaded line...
                    ' ==============================
                    If InStr(thisEntry, ChrW(5)) = 0 Then escapeTagsInString(thisEntry)
                    ' Escaping is skipped when the text already holds ChrW(5).
                    If replaceRegex(fileChannel) And Not IsNothing(myRegex) Then
                        searchReplacedText = myRegex.Replace(thisEntry, FR_ReplaceText(fileChannel))
                        ' If the regex changed nothing, Exit Function leaves the default result,
                        ' so the call returns False.
                        If StrComp(thisEntry, searchReplacedText) = 0 Then Exit Function
                        ' A preview only fills the two ByRef outputs with the before and after
                        ' text, so the caller can show both without thisEntry changing.
                        If preview Then
                            searchReplacementText = thisEntry
                        Else
                            replacementsMade += 1
                            thisEntry = searchReplacedText
                            restoreTagsInString(thisEntry)
                        End If
                        Return True
                    End If
                    ' FoundText gives a 1-based position, so zero or less means there is no
                    ' plain-text match.
                    If FoundText(thisEntry, 1, False) <= 0 Then
                        Exit Function
                    End If
                    If preview Then
                        searchReplacementText = thisEntry
                        searchReplacedText = replaceInLine(thisEntry, idx)
                    Else
                        replacementsMade += 1
                        thisEntry = replaceInLine(thisEntry, idx)
                        restoreTagsInString(thisEntry)
                    End If
                    Return True

                Case Else

                    ' Replace in TU field...
                    ' =======================
                    If InStr(tuFields(doReplaceIdx(fileChannel)), ChrW(5)) = 0 Then escapeTagsInString(tuFields(doReplaceIdx(fileChannel)))
                    If replaceRegex(fileChannel) And Not IsNothing(myRegex) Then
                        searchReplacedText = myRegex.Replace(tuFields(doReplaceIdx(fileChannel)), FR_ReplaceText(fileChannel))
                        If StrComp(tuFields(doReplaceIdx(fileChannel)), searchReplacedText) = 0 Then Exit Function
                        If preview Then
                            searchReplacementText = tuFields(doReplaceIdx(fileChannel))
                        Else
                            replacementsMade += 1
                            ' The field path restores tags on the result before storing it, then
                            ' insertFieldIntoTU rebuilds thisEntry from the changed field.
                            restoreTagsInString(searchReplacedText)
                            tuFields(doReplaceIdx(fileChannel)) = searchReplacedText
                            thisEntry = insertFieldIntoTU(doReplaceIdx(fileChannel))
                        End If
                        Return True
                    End If
                    ' A plain match runs replaceInLine before the preview check, so
                    ' searchReplacedText holds the new text in both modes.
                    If FoundText(tuFields(doReplaceIdx(fileChannel)), 1, False) > 0 Then
                        searchReplacedText = replaceInLine(tuFields(doReplaceIdx(fileChannel)), idx)
                        If preview Then
                            searchReplacementText = tuFields(doReplaceIdx(fileChannel))
                        Else
                            tuFields(doReplaceIdx(fileChannel)) = searchReplacedText
                            restoreTagsInString(tuFields(doReplaceIdx(fileChannel)))
                            thisEntry = insertFieldIntoTU(doReplaceIdx(fileChannel))
                            replacementsMade += 1
                        End If
                        Return True
                    End If
            End Select
        Catch ex As Exception
            ' Any exception, including an invalid regex replacement pattern, is reported here and
            ' then falls through to Return False.
            WfMessageBox("There was an error in the operation.~~Possibly, a regex replacement error.", MsgBoxStyle.OkOnly, "+Tools")
            vbBusy = False
        End Try
        Return False

    End Function
    ''' <summary>
    ''' Returns "" when getLanguages fails or when the format code in fnPtr(fileChannel, 3) is not 1
    ''' to 4; each case sets channel 9's format codes before building the header.
    ''' </summary>
    Public Function makeFileHeader() As String
        Dim savedHeader As String = ""
        Select Case fnPtr(fileChannel, 3) ' Defines output format

            Case 1 ' TMX
                ' Both language codes are joined as "source|target" for getLanguages.
                fileAllLanguages = flObject(fileChannel).bSourceLang & "|" & flObject(fileChannel).bTargetLang
                If Not getLanguages() Then Return ""

                flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
                flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
                fnPtr(9, 3) = 3
                fnPtr(9, 5) = 1
                fnPtr(9, 6) = 0
                savedHeader = makeTMXheader

            Case 2 ' Header for TBX file
                If Not getLanguages() Then Return ""

                flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
                flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
                fnPtr(9, 3) = 4
                fnPtr(9, 5) = 1
                fnPtr(9, 6) = 1
                savedHeader = makeTBXheader
                flObject(fileChannel).bBlockPointer = gridHeaderSize

            Case 3 ' TMTX
                With flObject(fileChannel)
                    ' a TMX names its source in the header (srclang) and its target on the first other <tuv>
                    If (.bSourceLang.Length < 2 Or .bTargetLang.Length < 2 Or InStr(1, .bSourceLang, "xx", CompareMethod.Text) = 1) And Len(dataBlock) > 0 Then
                        ' Fills in missing or "xx" languages from the TMX text. For example, with
                        ' <header srclang="en"> and tuvs tagged "en" and then "de", the first tuv
                        ' matches the source, so the loop moves on and the second gives target
                        ' "de". With no srclang, the first xml:lang value becomes the source.
                        Dim src As String = getAttributeByName(Mid(dataBlock, InStr(1, dataBlock, "<header", CompareMethod.Text) + 1, 500), "srclang")
                        Dim p As Integer = InStr(1, dataBlock, "xml:lang=", CompareMethod.Text)
                        ' The scan stops at the first occurrence found at position 20000 or
                        ' beyond, and also when no further one exists.
                        Do While p > 0 And p < 20000
                            Dim v As String = getAttributeByName(Mid(dataBlock, p, 40), "xml:lang")
                            If src.Length < 2 Then src = v
                            If Not v.Equals(src, StringComparison.OrdinalIgnoreCase) Then .bSourceLang = src : .bTargetLang = v : Exit Do
                            p = InStr(p + 9, dataBlock, "xml:lang=", CompareMethod.Text)
                        Loop
                    End If
                End With
                If Not getLanguages() Then Return ""

                fnPtr(9, 3) = 1
                fnPtr(9, 5) = 0
                fnPtr(9, 6) = 0
                flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
                flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
                ' makeTXTheader runs while channel 9 is current, and the caller's channel is
                ' restored right after.
                Dim keepChannel As Integer = fileChannel
                fileChannel = 9
                savedHeader = makeTXTheader()
                fileChannel = keepChannel
                flObject(fileChannel).bBlockPointer = gridHeaderSize
            Case 4 ' GTX
                If Not getLanguages() Then Return ""

                flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
                flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
                fnPtr(9, 3) = 2
                fnPtr(9, 5) = 0
                fnPtr(9, 6) = 1
                Dim keepChannel As Integer = fileChannel
                fileChannel = 9
                savedHeader = makeTXTheader()
                fileChannel = keepChannel
        End Select
        Return savedHeader
    End Function
    ''' <summary>
    ''' Replaces each match of findText with FR_ReplaceText, at most 256 times, and reports the
    ''' count in iCnt. An empty find text returns the input unchanged and leaves iCnt as it was.
    ''' </summary>
    Public Function replaceInLine(ByVal theText As String, ByRef iCnt As Integer) As String

        If findText(fileChannel).Length < 1 Then Return theText
        Dim cPtr As Integer = FoundText(theText, 1, False)
        iCnt = 0
        Do While cPtr > 0 And iCnt < 256
            theText = Mid(theText, 1, cPtr - 1) & FR_ReplaceText(fileChannel) & Mid(theText, cPtr + findText(fileChannel).Length)

            ' The search resumes after the inserted text, so a replacement that contains the find
            ' text is not matched again. For example, "a-b-c" with "-" replaced by "--" gives
            ' "a--b-c", the search resumes at 4, finds 5, and the result is "a--b--c" with iCnt =
            ' 2.
            cPtr += FR_ReplaceText(fileChannel).Length
            iCnt += 1
            cPtr = FoundText(theText, cPtr, False)
        Loop
        Return theText
    End Function
    ''' <summary>
    ''' Quotes a value for CSV. A value with quotes is wrapped and its quotes doubled, so say "hi"
    ''' becomes "say ""hi""". A value with only commas is just wrapped, and any other value is left
    ''' unchanged.
    ''' </summary>
    Public Sub csvConvert(ByRef theText As String)

        If InStr(theText, """") > 0 Then
            theText = """" & theText.Replace("""", """""") & """"
        Else
            If InStr(theText, ",") > 0 Then theText = """" & theText & """"
        End If

    End Sub
    Public Function convertXML_TU_2_WFC_TU() As String

        Dim savedTU As String
        ' When fnPtr(fileChannel, 6) is nonzero, the result is only source, tab, target and three
        ' tabs, with no newline and no check for empty fields.
        If fnPtr(fileChannel, 6) <> 0 Then Return tuFields(tuSourceIdx) & vbTab & tuFields(tuTargetIdx) & vbTab & vbTab & vbTab
        ' A unit missing either side is counted in tuLngError and produces no output.
        If tuFields(tuSourceIdx).Length < 1 Or tuFields(tuTargetIdx).Length < 1 Then
            tuLngError += 1
            Return ""
        End If

        ' Each "T" becomes "-" and the value is cut to 15 characters, so "12345678T123456Z" gives
        ' "12345678-123456".
        tuFields(0) = Mid(tuFields(0).Replace("T", "-"), 1, 15)
        ' The row is stamp, file name, "0", source language, source, target language, target,
        ' three empty columns, and a newline.
        savedTU = tuFields(0) & vbTab & fileName(fileChannel, 0) & vbTab & "0" & vbTab & flObject(fileChannel).bSourceLang & vbTab & tuFields(tuSourceIdx)
        savedTU &= vbTab & flObject(fileChannel).bTargetLang & vbTab & tuFields(tuTargetIdx) & vbTab & vbTab & vbTab & vbNewLine
        Return savedTU
    End Function
End Class
