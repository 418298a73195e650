Imports System.Net
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.Encoding
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports System.Math
Imports PlusTools.NumberToArabicText

Partial Public Module g

    Public sVar As String = ""

    Public Sub downloadFile(ByVal theUri As String, ByVal theFile As String)
        Using client = New WebClient()
            client.DownloadFile(theUri, theFile)
        End Using
    End Sub

    Public Sub copyFileOnDisk(ByVal fileToCopy As String, ByVal fileDestination As String)
        fileExists(fileDestination, True)

        Try
            FileIO.FileSystem.CopyFile(fileToCopy, fileDestination)
        Catch ex As Exception
            FileCopy(fileToCopy, fileDestination)
        End Try

    End Sub

    Public Sub updateZipped()
        '--updates the entries in a a ZIPPED document

        Dim docBlock, tmpFile, idString, otherString, otherFile, pathFile, xmlContent As String
        Dim i, j, k As Integer

        tmpFile = ""

        otherString = ""

        pathFile = ""

        otherFile = ""

        xmlContent = ""

        Dim startChannel As Integer = fileChannel
        Dim theZip As ZipArchiveEntry

        docBlock = dataBlock.Replace(vbCrLf, "")                                '--flatten file for easy parsing
        listReplaceChars(docBlock, vbCrLf, "")

        i = InStr(docBlock, "<!--WFN", vbBinaryCompare)                         '--punch in a new original filename
        If i > 0 Then j = InStr(i, docBlock, "NFW-->", vbBinaryCompare)

        If j > i And i > 0 Then
            pathFile = Mid(docBlock, i + 7, j - i - 7)

            docBlock = Mid(docBlock, 1, i - 1) & Mid(docBlock, i + 6)
        End If

        If Not fileExists(pathFile, False) Then

            If Len(pathFile) > 1 Then
                otherString = "The original file was Not found! Maybe it was moved, renamed, or deleted.Try again."
                otherString = otherString & "~~" & pathFile
            Else
                otherString = "The original file name was not found in~~" & fileName(fileChannel, 0)
            End If

            WfMessageBox(otherString, MsgBoxStyle.OkOnly, "+Tools")

            Exit Sub
        End If

        j = InStrRev(pathFile, ".docx", -1, CompareMethod.Text)

        If j > 0 Then
            tmpFile = Mid(pathFile, 1, j - 1) & "_" & flObject(fileChannel).b2TrgLng & Mid(pathFile, j)

            copyFileOnDisk(pathFile, tmpFile)

            pathFile = tmpFile
        Else
            WfMessageBox("There was an error creating the translated file name!", MsgBoxStyle.OkOnly, "+Tools")

            Exit Sub
        End If

        Try
            Using archive As ZipArchive = ZipFile.Open(pathFile, ZipArchiveMode.Update)

                For k = 0 To 9 '--go through all the DOCX word xml chunks

                    idString = "<!--WFD" & xmlChunks(k, 1) & "DFW-->"                   '--find the chunk that needs to be updated

                    i = InStr(1, docBlock, idString, CompareMethod.Text)        '--get its location

                    j = 0

                    If i > 0 Then j = InStr(i, docBlock, "<!--WFEEFW-->", vbBinaryCompare)

                    If (i > 0 And j > i) Then  '--it's safe to update

                        If Not justPreview Then
                            progressBarCaption = "Updating " & xmlChunks(k, 1) & " - "

                            refreshProgressBar(0, progressBarCaption)
                        End If

                        If processFailedOrCancelled Then Exit For

                        idString = Mid(docBlock, i + idString.Length, j - i - idString.Length) '--get only relevant xml part

                        i = InStr(1, idString, xmlChunks(k, 0) & " ", CompareMethod.Text)

                        If i > 1 Then idString = Mid(idString, i)

                        XLIFF_to_XML(idString)

                        xmlContent = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbCrLf & idString

                        otherFile = "word/" & xmlChunks(k, 1) & ".xml"

                        theZip = archive.GetEntry(otherFile)

                        If theZip IsNot Nothing Then theZip.Delete() '--delete first before replacing it with the new file

                        tmpFile = pathFile & ".tmp"

                        j = fileChannel

                        fileChannel = 9

                        fileName(fileChannel, 0) = tmpFile

                        flObject(fileChannel).bUnicode = 3

                        flObject(fileChannel).bBomSize = 3 '--force utf-8 and no BOM when writing files

                        fileExists(fileName(fileChannel, 0), True)

                        Call openBinaryFile(True)

                        flObject(fileChannel).bFileLenChars = xmlContent.Length * 2

                        writeBinaryText(0, xmlContent, False)

                        closeBinaryFile()

                        ZipFileExtensions.CreateEntryFromFile(archive, fileName(fileChannel, 0),
                                                              "word/" & xmlChunks(k, 1) & ".xml")

                        fileExists(fileName(fileChannel, 0), True)

                        fileName(fileChannel, 0) = ""

                        fileChannel = j
                    End If

                Next

                archive.Dispose()

            End Using

        Catch ex As Exception
            processFailedOrCancelled = True

            fileChannel = startChannel

            WfMessageBox("There was an error accessing " & pathFile, MsgBoxStyle.OkOnly, "+Tools")
        End Try

        If busFormShown Then busFormClose()

        If progressBarShown Then
            closeForm(progressBar)

            progressBarShown = False
        End If

        modelessFormRunning = 0

        blockEvents = False '--end block unwanted events
        '----------------------------------------------------------------------

        If Not processFailedOrCancelled Then Solnorix.ToolStripStatusLabel2.Tag = pathFile

        fileName(fileChannel, 6) = pathFile

        If (Not processFailedOrCancelled) And (Not justPreview) Then

            tmpFile = shortPathFile(pathFile, 80) & "~~is ready. It has a _" & flObject(fileChannel).b2TrgLng & " suffix."

            tmpFile = tmpFile & "~~Click ""OK"" to open the translated file, ""Cancel"" to ignore."

            If WfMessageBox(tmpFile, MsgBoxStyle.OkCancel, "+Tools") = MsgBoxResult.Ok Then openProcess(pathFile)

        End If

        processFailedOrCancelled = False

    End Sub

    Public Sub extractZipped()
        Dim j As Integer
        Dim otherString As String = ""
        Dim tempString As String = ""
        Dim docChunk As String
        Dim tempFile As String = ""
        Dim ndx As Integer
        Dim tempDocBlock As String = ""

        originalDocToMT = ""
        originalDocPtTags = ""
        catSourceChars = 0

        '--activate MT engines before opening a doc
        ndx = 0

        autoMode = -2 '--shutoff pretranslation and batch MT if active

        Do While catTool.nextUsableMT(ndx)

            mtChannel = ndx

            targetDocAfterMT = ""

            getMTparameters()

            If catPretranslateOnOpen Then

                mtIsActive = True

                tempFile = catTool.makeAliFileName(fileName(fileChannel, 0))

                fileExists(tempFile, True)

            End If

            ndx += 1
        Loop
        '------End activate MT block------------------------
        tempFile = fileName(fileChannel, 0)

        ndx = InStrRev(tempFile, folderSeparator, -1)

        If ndx > 0 Then tempFile = applicationDir & Mid(tempFile, ndx + 1)

        docChunk = tempFile & ".ptxlf"

        If fileExists(docChunk, False) Then      '--file already exists

            yesButton = "Import as new"

            noButton = "Resume translation"

            If WfMessageBox("A .ptxlf (XLIFF) file already exists for a document with this name." & _
            "~~You can start all over again (""Import as new""), or continue translation" & _
            "~where you left it (""Resume translation"")", MsgBoxStyle.YesNo, "Opening a document for translation") = MsgBoxResult.No Then
                yesButton = ""

                noButton = ""

                fileName(fileChannel, 0) = docChunk

                Exit Sub
            End If

            yesButton = ""
            noButton = ""
        Else
            WfMessageBox("Do not edit/delete/rename/move the original document:" & "~~  " &
                         shortPathFile(fileName(fileChannel, 0), 60) & "~~during the translation process!" & _
                         " The imported XLIFF file is:~~  " & docChunk, MsgBoxStyle.OkOnly, _
                         "Importing a document for translation")
        End If

        fileExists(docChunk, True)

        waitMilliSeconds(10, False)

        '--open the new XLIFF file

        j = fileChannel

        fileChannel = 9

        fileName(fileChannel, 0) = docChunk

        flObject(fileChannel).bUnicode = 3

        flObject(fileChannel).bBomSize = 3

        flObject(9).bSourceLang = flObject(j).bSourceLang

        flObject(9).bTargetLang = flObject(j).bTargetLang

        openBinaryFile(True)

        waitMilliSeconds(10, False)

        closeBinaryFile()

        fileChannel = j '--return where we started

        docId = 1

        docParId = 1

        docCSS = "" '--currently active CSS attributes

        otherString = Replace(docChunk, ".ptxlf", ".tmp", 1, -1, CompareMethod.Text)

        Using archive As ZipArchive = ZipFile.Open(fileName(fileChannel, 0), ZipArchiveMode.Read)

            Call getZippedArchiveText(tempDocBlock, "word/theme/theme1.xml", otherString, archive)

            If Len(tempDocBlock) > 0 Then Call getOpenXmlStyles(tempDocBlock)

            Call getZippedArchiveText(tempDocBlock, "word/styles.xml", otherString, archive)

            If Len(tempDocBlock) > 0 Then
                catDocumentStyles = tempDocBlock

                Call getOpenXmlStyles(tempDocBlock)
            End If

            Try
                For ndx = 0 To 9 '--all Word files in a DOCX have the same structure (...but google docs don't)

                    tempDocBlock = ""

                    Call getZippedArchiveText(tempDocBlock, "word/" & xmlChunks(ndx, 1) & ".xml", otherString, archive)

                    j = InStr(tempDocBlock, "<?xml", vbBinaryCompare)

                    If j > 0 Then
                        j = InStr(j, tempDocBlock, ">", vbBinaryCompare) 'Charts1.xml has <?xml encoding="UTF-8" standalone="yes"?> on the second line

                        If j > 0 Then tempDocBlock = Mid(tempDocBlock, j + 1)
                    End If

                    If ndx = 0 Then getOpenXmlStyles(tempDocBlock) '--grab styles information at the start of the document

                    If Len(tempDocBlock) > 0 Then
                        tempString = tempString & tempDocBlock

                        XML_to_XLIFF(tempDocBlock, ndx, fileName(fileChannel, 0))
                    End If

                    If Len(tempDocBlock) > 0 Then
                        If ndx = 0 Then
                            tempFile = "<!--WFCN00000000A-00000000B-00000000C-00000000D-NCFW-->"

                            tempDocBlock = tempDocBlock & "<!--WFCSS" & docCSS & "SSCFW-->" & vbCrLf
                        Else '--leave counters and the title CSS attribute alone...except on the first chunk, because files without del/ins prevent updating
                            tempFile = ""
                        End If

                        tempDocBlock = "<!--WFD" & xmlChunks(ndx, 1) & "DFW-->" & tempFile & vbCrLf & tempDocBlock & vbCrLf

                        tempDocBlock = tempDocBlock & "<!--WFEEFW-->" & vbCrLf

                        File.AppendAllText(docChunk, tempDocBlock)
                    End If

                Next

            Catch ex As Exception
                WfMessageBox("There was an error reading the DOCX file!~~Maybe it's locked by another application.",
                             MsgBoxStyle.OkOnly, "+Tools")
            End Try

        End Using

        '-----------------Collect the styles dictionary for future reference---------------------------------
        Call collectAllStyles(tempString)

        tempDocBlock = "<!--WFSTYLES" & catDocumentStyles & "SELYTSFW-->" & vbCrLf

        File.AppendAllText(docChunk, tempDocBlock)

        If docId < 1 Then docId = 1

        catTranslatedChars = 0

        catEmptyTargets = docId - 1

        fnPtr(fileChannel, 7) = docId - 1

        StripMultipleSpaces(originalDocToMT) '--this should have been done earlier

        mtProperties(20).mtDef = ""

        mtProperties(20).mtUrl = ""

        ndx = 0

        If catPretranslateOnOpen And Len(originalDocToMT) > 2 Then '--Pretranslate:

            sourceChunkToMT = originalDocToMT

            If catTool.nextUsableMT(ndx) Then

                mtProperties(20) = mtProperties(ndx)

                mtChannel = 20

                Call getMTparameters()

                MTtimer(20) = DateTimeOffset.Now.ToUnixTimeSeconds

                mtProperties(20).intTimeOut = CInt(safeVal(mtProperties(20).mtTimeOut)) * 5

                ndx = 1

            End If

        End If

        If ndx = 0 Then '--prepare to MT the next chunk, once the first pass is completed

            sourceChunkToMT = ""

            originalDocToMT = ""

        End If

        '--------------------------------------------------------------------------------------------

        If InStr(docCSS, "font-family", vbBinaryCompare) = 0 Then '--default if nothing else is specified
            docCSS = "font-family: 'Arial','Helvetica','Geneva','Tahoma','sans-serif'; "
        End If

        If InStr(docCSS, "font-size", vbBinaryCompare) = 0 Then '--a font size; MS publisher by default doesn't spell it out
            docCSS = docCSS & " font-size: 19; "
        End If

        autoMode = 0

        isMathEquation = False

        fileName(fileChannel, 0) = docChunk '--go back to the xlf file

        If busFormShown Then busFormClose()

        If progressBarShown Then
            closeForm(progressBar)

            progressBarShown = False
        End If

        Solnorix.ToolStripStatusLabel1.Text = "Converting from DOCX OpenXML to XLIFF (100%)"

        fileExists(otherString, True)

    End Sub

    Public Sub getZippedArchiveText(ByRef fileContent As String,
                                          ByVal theArchive As String,
                                          ByVal tmpFile As String,
                                          ByVal archive As ZipArchive)
        Dim theFile As ZipArchiveEntry

        Try
            theFile = archive.GetEntry(theArchive)

            If theFile IsNot Nothing Then

                fileExists(tmpFile, True)

                waitMilliSeconds(1, True)

                theFile.ExtractToFile(tmpFile)

                waitMilliSeconds(1, True)

                fileContent = File.ReadAllText(tmpFile)
            Else
                fileContent = ""
            End If

        Catch ex As Exception
            fileContent = ""

            debugReport("Error in accessing ZIP file " & theArchive, "")
        End Try

    End Sub

    Public Sub getOpenXmlStyles(ByVal fileContent As String)
        '--grabs styling information from an openxml common files
        Dim tempString As String
        Dim tempDocBlock As String = ""
        Dim tagStr As String = "<a:minorFont"
        Dim tagNdx As Integer = 0

        tempString = grabPairedTag(fileContent, tagStr, tagNdx, 1, False)

        If Len(tempString) > 0 Then

            tempString = grabTagIfHasAttribute(tempString, "<a:latin", " typeface=""", True, CompareMethod.Binary)

            tempString = fontFamilyCSS(tempString)

            If Len(tempString) > 0 Then
                docCSS = "font-family: " & tempString & "; "
            End If
        End If

        If InStr(docCSS, "font-size") = 0 Then '--font-size

            tagStr = "<w:docDefaults"

            tagNdx = 0

            tempString = grabPairedTag(fileContent, tagStr, tagNdx, 1, False)

            If Len(tempString) < 2 Then '--use normal style as base
                tempString = grabInnerPairedTagWithAttribute(fileContent, "<w:style", " w:styleId=""NormalWeb""")
            End If

            If Len(tempString) < 2 Then
                tempString = grabInnerPairedTagWithAttribute(fileContent, "<w:style", "w:styleId=""DocumentMap""")
            End If

        End If

        If InStr(docCSS, "font-family") = 0 Then '--font-family

            tagStr = " <w:rFonts"

            tagNdx = 0

            tempDocBlock = grabTagIfHasAttribute(tempString, tagStr, " w:hAnsi=""", True, CompareMethod.Binary)

            tempDocBlock = fontFamilyCSS(tempDocBlock)

            If Len(tempDocBlock) > 0 Then
                docCSS = "font-family: " & tempDocBlock & "; "
            End If

        End If
    End Sub

    Public Function fontFamilyCSS(ByVal theFont As String) As String
        '--prepares a proper CSS font family which says "whatever else, default to the most similar of my favorite fonts"
        Dim tempString As String

        If Len(theFont) < 2 Then
            Return ""
        End If

        If InStr(theFont, " ") > 2 Then
            tempString = "~" & Mid(theFont, 1, 1).ToUpper & Mid(theFont, 2, InStr(theFont, " ") - 2).ToLower & "~"
        Else
            tempString = "~" & Mid(theFont, 1, 1).ToUpper & Mid(theFont, 2).ToLower & "~"
        End If

        theFont = "'" & theFont & "'"

        If InStr(1, theFont, " sans", CompareMethod.Text) = 0 Then '--a Serif font
            If InStr("~Times~Garamond~Goudy~Serif~Palatino~Bodoni~Cambria~Aldhabi~Californian~Waldbaum~Amasis~" & _
                     "Footlight~Playfair~Bembo~Rockwell~Chonburi~Roboto~Tienne~Constantia~Cormorant~Libre~Tinos~" & _
                     "Prata~Merriweather~Baskerville~Lora~Pt~Didot~Noto~Young~Averia~Charis~DM~IBM~Inria~Hedwig~" & _
                     "Crimson~Source~Aleo~Ramaraja~", tempString) > 0 Then '--don't convert font names you don't recognize

                theFont = theFont & ",'Times New Roman','Garamond','Serif'"
            End If
        End If

        If InStr(theFont, ",") = 0 Then '--Not following a more sophisticated CSS specification
            If InStr(1, theFont, "Mono", CompareMethod.Text) + InStr(1, theFont, "Fixed", CompareMethod.Text) + _
            InStr("~Consolas~Cousine~Monaco~Hack~Anonymous~Courier~", tempString) > 0 Then '--a monospace font
                theFont = theFont & ",'Courier New','Monaco','Consolas'"
            Else
                theFont = theFont & ",'Segoe UI','Tahoma','Arial','Futura','Helvetica','Geneva','sans-serif'"
            End If
        End If

        Return theFont

    End Function

    Public Sub busFormClose()

        If busForm.IsHandleCreated Then

            Try
                busForm.Hide()

                busForm.Close()

                busForm.Dispose()
            Catch ex As Exception

            End Try

        End If

        busFormShown = False

        modelessFormRunning = 0 '--activate the main window, after this supporting window closed

    End Sub

    Public Sub updateXlfCounters(ByRef theBlock As String)
        Dim i As Integer
        Dim countersText As String

        i = InStr(theBlock, "<!--WFCN", vbBinaryCompare)

        If Not (i = 0 Or catSourceChars = 0) Then
            countersText = Mid(theBlock, i, 100)

            If InStr(countersText, CStr(catTranslatedChars).PadLeft(8, "0"c) & "A", vbBinaryCompare) = 0 Then

                Mid(theBlock, i + 8, 8) = CStr(catTranslatedChars).PadLeft(8, "0"c)

                catBlockIsDirty = 1

            End If

            If InStr(countersText, CStr(catSourceChars).PadLeft(8, "0"c) & "B", vbBinaryCompare) = 0 Then

                Mid(theBlock, i + 18, 8) = CStr(catSourceChars).PadLeft(8, "0"c)

                catBlockIsDirty = 1

            End If

            If InStr(countersText, CStr(catEmptyTargets).PadLeft(8, "0"c) & "C", vbBinaryCompare) = 0 Then

                Mid(theBlock, i + 28, 8) = CStr(catEmptyTargets).PadLeft(8, "0"c)

                catBlockIsDirty = 1

            End If

            If InStr(countersText, CStr(fnPtr(fileChannel, 7)).PadLeft(8, "0"c) & "D", vbBinaryCompare) = 0 Then

                Mid(theBlock, i + 38, 8) = CStr(fnPtr(fileChannel, 7)).PadLeft(8, "0"c)

                catBlockIsDirty = 1

            End If

        End If
    End Sub

    Public Sub httpClientDispose(ByVal thisChannel As Integer)
        '--http cleanup: an attempt to get the "Cancel requests gracefully"

        flObject(thisChannel).bPreviousHeader = ""

        MTtimer(thisChannel) = 0

        flObject(thisChannel).bDataReturn = Nothing

        MTstatus(thisChannel) = 92

        If flObject(thisChannel).bHttpClient IsNot Nothing Then

            Try
                flObject(thisChannel).bHttpClient.CancelPendingRequests()

                If flObject(thisChannel).bHttpClient IsNot Nothing Then

                    flObject(thisChannel).bHttpClient.Dispose()

                End If

            Catch ex As Exception
                debugReport("Error disposing HTTP client", "")
            End Try

            flObject(thisChannel).bHttpClient = Nothing '--in case ZOMBIE requests!
        End If

    End Sub

    Public Function fileExists(ByVal pathFile As String, ByVal killFile As Boolean) As Boolean

        Dim ndx As Integer
        Dim test As Boolean = False
        Dim otherReply As MsgBoxResult
        '----------------------------------------------------------------------------

        If InStr(pathFile, "://") > 0 And InStr(pathFile, "@") > 0 Then '--FTP

            Return True

        ElseIf InStr(pathFile, "\\\") > 0 Then               '--may be a http website

            Return False

        End If

        For ndx = 1 To 7

            If InStr(pathFile, Mid("<>[];,""", ndx), CompareMethod.Text) > 0 Then Return False

        Next

        Try
            test = File.Exists(pathFile)
        Catch ex As Exception
            debugReport("FileExists() error", pathFile)
        End Try

        Do
            ndx = 0

            otherReply = MsgBoxResult.Ignore

            If test Then

                If killFile Then
                    Try
                        File.Delete(pathFile)
                    Catch ex As Exception
                        debugReport("FileExists() could not delete", pathFile)

                        ndx = -2
                    End Try
                End If

                If ndx = -2 Then
                    otherReply = WfMessageBox(pathFile & "~~could not be deleted. Please check if it's " &
                                              "locked by another application.~~Try again?", MsgBoxStyle.YesNo, "+Tools")
                Else
                    Exit Do

                End If

            Else

                Return False

            End If

        Loop While otherReply = MsgBoxResult.Yes

        If otherReply = MsgBoxResult.No Then
            Return False
        End If

        Return True

    End Function

    Public Sub readFileIntoString(ByVal theFileName As String, ByRef theString As String, Optional ByVal theURI As String = "")
        Dim i, j, k As Integer

        Dim airFileName As String = ""

        For j = 0 To 1

            If theString = Nothing Then theString = ""

            If Not fileExists(theFileName, False) Then
                debugReport("FILE NOT FOUND!", theFileName)

                theString = ""

                If theURI.Length <= 0 Then
                    Exit For
                End If
            Else
                '--file exists

                Try
                    Using thisStream As StreamReader = New StreamReader(theFileName, Encoding.Default)
                        theString = thisStream.ReadToEnd()

                        thisStream.Close()

                        thisStream.Dispose()
                    End Using
                Catch ex As Exception
                    theString = ""

                    debugReport("closeBinaryFile", ex.ToString)
                End Try

                i = InStr(4, theString, vbLf, vbBinaryCompare) '--check if it has the correct line endings

                If i > 0 Then

                    For k = 0 To 3

                        If Mid(theString, i - 1, 1) = vbCr Then Exit For
                        '--line ending attribute was not set properly. Convert to CRLF.

                        theString = Replace(theString, vbLf, vbCrLf, 1, -1, vbBinaryCompare)

                        theString = Replace(theString, vbCr & vbCr, vbCr, 1, -1, vbBinaryCompare)

                        Exit Sub
                    Next

                End If

                Exit Sub

            End If

            Try
                airFileName = theFileName

                i = InStrRev(theFileName, folderSeparator, -1, vbBinaryCompare)

                If i > 0 Then airFileName = Mid(airFileName, i + 1)

                downloadFile(theURI & airFileName, theFileName)

            Catch ex As Exception
                WfMessageBox(theURI & airFileName & vbCrLf & "~~could not be downloaded." & _
                             "~~This download only happens once, and is part of the installation. " & _
                             "Once that is done, +Tools operates online.", MsgBoxStyle.OkOnly, "+Tools")

            End Try

        Next

    End Sub

End Module
