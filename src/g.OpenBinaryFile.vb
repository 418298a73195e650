' Opens the current channel's file for binary reading and writing, works out its text encoding,
' and reads raw text from it by character offset. openBinaryFile fills the flObject(fileChannel)
' fields (streams, bUnicode, bBomSize, bFileLenChars, bStatus); readBinaryTextRaw and HexaEditor
' rely on them, so the file must be opened first. checkCache checks whether dataBlock matches one
' of three cached blocks, keyed by block pointer and channel. getLanguageList supplies the
' comma-delimited table that makeLanguageCode searches to put language codes or names into a
' translation connection string.
Partial Public Module g


    Public Sub openBinaryFile(Optional ByVal createIfMissing As Boolean = False)

        ' note that for the BOMless UTF-8 there is no way to identify this format
        ' for this reason a "bomless UTF-8 file" with lines beginning with bytes below 128
        ' is identified as 7-bit text file (do not add accentuated characters to those lines!), 
        ' while a "bomless UTF-8 file" with lines beginning with accentuated characters/symbols (bytes above 127) 
        ' is identified as 8-bit ASCII text file (Ansi). From this kind of file you have to remove the 
        ' accentuated characters and replace them with the unicode entity &#number;
        ' DO NOT USE any accentuated characters/symbols (byte above 127) in PHP/ASP/JSP FILES!
        ' Either remove the BOM (3 bytes at the beginning of the file) or remove any accentuated characters

        Dim byteData() As Byte, theDate As Integer, theArraySize As Integer, i As Integer

        ' A file name shorter than two characters means no file is selected, so nothing is opened
        ' and the channel state is left as it is.
        If Len(fileName(fileChannel, 0)) < 2 Then Return

        ' Resets lastFilterInspectedBlock to -1 so that no block counts as already inspected for
        ' the new file.
        lastFilterInspectedBlock = -1

        ' A name containing "://" is treated as remote: it is handed to openWFSconnection and none
        ' of the local stream setup below runs.
        If InStr(fileName(fileChannel, 0), ":/" & "/") = 0 Then
            ' A missing file is only created when createIfMissing is True; otherwise the sub
            ' returns before any stream is opened.
            If createIfMissing = False AndAlso fileExists(fileName(fileChannel, 0), False) = False Then Exit Sub
            Try
                ' The creation year is stored for the check further down; if it cannot be read, 0
                ' keeps that check from ever passing.
                theDate = IO.File.GetCreationTime(fileName(fileChannel, 0)).Year
            Catch ex As Exception
                theDate = 0
            End Try
        Else
            openWFSconnection()
            Exit Sub
        End If
        theArraySize = 320

        Try
            ' OpenOrCreate with ReadWrite sharing lets a missing file be created empty here and
            ' leaves it open to other processes while this channel holds it.
            flObject(fileChannel).bStream = New IO.FileStream(fileName(fileChannel, 0), IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)

            Dim tmpFileLen As Long = flObject(fileChannel).bStream.Length
            ' The reader and the writer made below share this one stream and its position, so
            ' every later read or write must seek first.
            flObject(fileChannel).bRead = New IO.BinaryReader(flObject(fileChannel).bStream)

            ' Encoding is only sniffed when the file has more than 3 bytes; a shorter file keeps
            ' whatever bUnicode value the channel already held.
            If tmpFileLen > 3 Then
                flObject(fileChannel).bUnicode = 1
                flObject(fileChannel).bBomSize = 0

                flObject(fileChannel).bRead.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                i = 2000
                ' At most the first 20 bytes are sampled, both for the BOM test and for the no-BOM
                ' check below.
                If tmpFileLen > 20 Then tmpFileLen = 20
                byteData = flObject(fileChannel).bRead.ReadBytes(tmpFileLen)
                ' Pads a short sample to 11 elements so the fixed indexes 0 to 2 in the BOM tests
                ' stay in range.
                If UBound(byteData) < 10 Then ReDim Preserve byteData(10)
                ' FF FE at the start marks UTF-16 little endian with a 2-byte BOM.
                If byteData(0) = 255 And byteData(1) = 254 Then
                    flObject(fileChannel).bUnicode = 2
                    flObject(fileChannel).bBomSize = 2
                End If
                ' FE FF marks UTF-16 big endian; like the LE case it sets bUnicode to a value
                ' whose Mod 2 is 0, which later code uses as the test for UTF-16.
                If byteData(0) = 254 And byteData(1) = 255 Then
                    flObject(fileChannel).bUnicode = -2
                    flObject(fileChannel).bBomSize = 2
                End If
                ' EF BB BF marks UTF-8 with a 3-byte BOM.
                If byteData(0) = 239 And byteData(1) = 187 And byteData(2) = 191 Then
                    flObject(fileChannel).bUnicode = 3
                    flObject(fileChannel).bBomSize = 3
                End If
                ' i started at 2000, so after this step it is 2027 when compared with the creation
                ' year; linePtr(320, 1) records that year only when it is at least i.
                i += 27
                If theDate >= i Then
                    linePtr(theArraySize, 1) = theDate
                Else
                    linePtr(theArraySize, 1) = 0
                End If


                ' this is for the scenario when you have a macro file end in .txt that is Unicode with BOM missing
                ' should be limited to first block only, the detection routine is pretty slow, and Unicode files with BOM missing have their
                ' first 256 characters in the datablock (or less)
                ' here you need to distingush ASCII from Unicode files Little endian and Big endian
                If flObject(fileChannel).bUnicode = 1 Then
                    ' i is reused here as a tally of where zero bytes fall in the 20-byte sample.
                    i = 0
                    Dim z As Integer
                    ' Walks byte pairs from offset 2: a zero in the even byte counts down and a
                    ' zero in the odd byte counts up. Text in the ASCII range stored as UTF-16 LE
                    ' has zeros in its odd bytes, and as BE in its even bytes.
                    For z = 2 To tmpFileLen - 2 Step 2
                        If byteData(z) = 0 Then i -= 1
                        If byteData(z + 1) = 0 Then i += 1

                    Next
                    ' The tally must be more than half the sample length to choose LE without a
                    ' BOM.
                    If i > tmpFileLen / 2 Then
                        flObject(fileChannel).bUnicode = 2
                        flObject(fileChannel).bBomSize = 2
                    End If
                    ' Negating the length makes the threshold negative, so BE is chosen only when
                    ' the tally is below minus half the sample length.
                    tmpFileLen *= -1
                    If i < tmpFileLen / 2 Then
                        flObject(fileChannel).bUnicode = -2
                        flObject(fileChannel).bBomSize = 2
                    End If

                End If
            End If

            flObject(fileChannel).bStatus = 1
            ' overwrite the first detection of file encoding
            If fileUTF8Header = True And flObject(fileChannel).bUnicode = 1 Then flObject(fileChannel).bUnicode = 3
            flObject(fileChannel).bWrite = New IO.BinaryWriter(flObject(fileChannel).bStream)

            ' if the file is bomless UTF-8...
            If flObject(fileChannel).bUnicode = 1 Then isFileUTF8()

            If flObject(fileChannel).bUnicode = 2 Then fileDetails(1) = "UTF-16 LE"
            If flObject(fileChannel).bUnicode = -2 Then fileDetails(1) = "UTF-16 BE"
            ' bBomSize 3 also labels the file UTF-8, even if bUnicode was changed afterwards.
            If flObject(fileChannel).bUnicode = 3 Or flObject(fileChannel).bBomSize = 3 Then fileDetails(1) = "UTF-8"

            ' Any Unicode encoding with no BOM bytes gets the suffix, for example a plain file
            ' forced to 3 by fileUTF8Header.
            If flObject(fileChannel).bUnicode <> 1 AndAlso flObject(fileChannel).bBomSize = 0 Then
                fileDetails(1) += " (BOM-less)"
            End If

            i += 27
        Catch ex As Exception
            ' On any failure the error is logged and bStatus 0 skips the length setup. The pointer
            ' clamping below still runs against the previous bFileLenChars.
            debugReport("openBinaryFile(False)", ex.ToString)
            flObject(fileChannel).bStatus = 0
        End Try

        If flObject(fileChannel).bStatus <> 0 Then

            ' The length starts in bytes, BOM included; for UTF-16 it is halved below, while UTF-8
            ' and plain files keep one character per byte.
            flObject(fileChannel).bFileLenChars = flObject(fileChannel).bStream.Length

            ' for Unicode files convert bytes to chars
            If (flObject(fileChannel).bUnicode Mod 2) = 0 Then flObject(fileChannel).bFileLenChars /= 2
            savedEOF = flObject(fileChannel).bFileLenChars

            ' a file (even just created one) is not allowed have a filesize less than 8 chars
            ' any file needs a BOM/siganture, so that 8 chars are already implemented
            ' for Unicode files add a couple of CRLF
            If flObject(fileChannel).bFileLenChars < 8 And (flObject(fileChannel).bUnicode Mod 2) = 0 Then
                ReDim byteData(15)
                For i = 2 To 11 Step 2
                    byteData(i) = 32
                    byteData(i + 1) = 0
                Next
                byteData(0) = 255
                byteData(1) = 254
                byteData(12) = 13
                byteData(13) = 0
                byteData(14) = 10
                byteData(15) = 0
                flObject(fileChannel).bWrite.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                flObject(fileChannel).bWrite.Write(byteData)
                flObject(fileChannel).bFileLenChars = 8
                flObject(fileChannel).bBomSize = 2
            End If

            ' A UTF-8 file with a BOM and fewer than 8 bytes gets a similar 10-byte stub: the BOM,
            ' five spaces and CR LF.
            If flObject(fileChannel).bFileLenChars < 8 And flObject(fileChannel).bBomSize = 3 Then
                ReDim byteData(9)
                byteData(0) = 239
                byteData(1) = 187
                byteData(2) = 191
                byteData(3) = 32
                byteData(4) = 32
                byteData(5) = 32
                byteData(6) = 32
                byteData(7) = 32
                byteData(8) = 13
                byteData(9) = 10
                flObject(fileChannel).bWrite.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                flObject(fileChannel).bWrite.Write(byteData)
                flObject(fileChannel).bFileLenChars = 10
                flObject(fileChannel).bBomSize = 3
            End If

        End If

        ' A block pointer beyond the end is moved back half a block from the end. For example,
        ' with a length of 1000 and fileBlockSize 4000 the result is -1000, which the next line
        ' clamps to 0.
        If flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars Then flObject(fileChannel).bBlockPointer = CInt(flObject(fileChannel).bFileLenChars - CDbl(fileBlockSize) / 2)
        If flObject(fileChannel).bBlockPointer < 0 Then flObject(fileChannel).bBlockPointer = 0
        ' fnPtr slots 2 and 9 are clamped by the same rule, so they stay within the file.
        If fnPtr(fileChannel, 2) > flObject(fileChannel).bFileLenChars Then fnPtr(fileChannel, 2) = CInt(flObject(fileChannel).bFileLenChars - CDbl(fileBlockSize) / 2)
        If fnPtr(fileChannel, 2) < 0 Then fnPtr(fileChannel, 2) = 0

        If fnPtr(fileChannel, 9) > flObject(fileChannel).bFileLenChars Then fnPtr(fileChannel, 9) = CInt(flObject(fileChannel).bFileLenChars - CDbl(fileBlockSize) / 2)
        If fnPtr(fileChannel, 9) < 0 Then fnPtr(fileChannel, 9) = 0

        ' Runs only when the year check above stored a year and securityWarning is still nearly
        ' empty. It then builds securityWarning from the base64 constant, one Chr per decoded
        ' byte.
        If linePtr(theArraySize, 1) > 0 And Len(securityWarning) < 2 Then
            byteArray1 = Convert.FromBase64String("RXhwaXJlZCBiZXRhICtUb29scy4=")
            securityWarning = ""
            For i = 0 To byteArray1.Length - 1
                securityWarning &= Chr(byteArray1(i))
            Next

        End If

    End Sub

    ''' <summary>
    ''' Reads howManyCharacters from a zero-based character offset and decodes them into theResult
    ''' by the channel's encoding. Nothing is returned if the file is not open or the offset is
    ''' negative.
    ''' </summary>
    Public Sub readBinaryTextRaw(ByVal theOffset As Long, ByVal howManyCharacters As Integer, ByRef theResult As String)

        ' this is a "single" offset only function
        ' theOffset starts at zero

        If flObject(fileChannel).bStatus < 1 Then Exit Sub
        ' For UTF-16 both the offset and the count are doubled into bytes. For example, character
        ' offset 10 with count 5 becomes byte 20 and 10 bytes, then 22 after the BOM is added.
        If flObject(fileChannel).bUnicode Mod 2 = 0 Then
            theOffset *= 2
            howManyCharacters *= 2
        End If

        ' never seek before BOM
        theOffset += flObject(fileChannel).bBomSize

        If theOffset < 0 Then Exit Sub
        ' The seek is repeated before each read because the reader and the writer share one stream
        ' position.
        flObject(fileChannel).bRead.BaseStream.Seek(theOffset, IO.SeekOrigin.Begin)
        byteArray1 = flObject(fileChannel).bRead.ReadBytes(howManyCharacters)

        flObject(fileChannel).bRead.BaseStream.Seek(theOffset, IO.SeekOrigin.Begin)
        If flObject(fileChannel).bUnicode Mod 2 = 0 Then
            ' Both UTF-16 variants are decoded with Encoding.Unicode, which is the little-endian
            ' decoder.
            theResult = System.Text.Encoding.Unicode.GetString(flObject(fileChannel).bRead.ReadBytes(howManyCharacters))
        Else
            If flObject(fileChannel).bUnicode = 3 Then
                flObject(fileChannel).bRead.BaseStream.Seek(theOffset, IO.SeekOrigin.Begin)
                ' For UTF-8 the offset and count are bytes, not characters, so a multi-byte
                ' character can be cut at either end.
                theResult = System.Text.Encoding.UTF8.GetString(flObject(fileChannel).bRead.ReadBytes(howManyCharacters))
            Else
                ' Files that are neither UTF-16 nor UTF-8 are decoded with the system's default
                ' ANSI code page.
                theResult = System.Text.Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(howManyCharacters))
            End If
        End If

        If fnPtr(fileChannel, 3) = 5 Then changeVbLfOnlyToVbCrLf(dataBlock)

    End Sub

    ''' <summary>
    ''' Builds a hex dump of the current line, starting 16 characters before it, and appends it to
    ''' theResult as text.
    ''' </summary>
    Public Sub HexaEditor(ByVal howManyCharacters As Integer, ByRef theResult As String)

        Dim i As Integer, j As Integer, hexa As String = "", rawText As String = "", hByte As Integer, lByte As Integer, str2 As String = "", str3 As String = ""
        Dim startPoint As Integer

        ' linePtr(…, 0) holds the character offset of the line indexed by fnPtr(fileChannel, 0);
        ' backing up 16 gives one row of context before it.
        startPoint = linePtr(fnPtr(fileChannel, 0), 0) - 16
        readBinaryTextRaw(startPoint, howManyCharacters, rawText)

        ' Only full rows of 16 characters are shown; a trailing partial row is dropped.
        For i = 1 To rawText.Length - 15 Step 16
            For j = 0 To 15
                lByte = AscW(Mid(rawText, i + j, 1)) Mod 256
                hByte = AscW(Mid(rawText, i + j, 1)) \ 256
                ' Each character becomes low byte, "0", then high byte. For example, "A" (65)
                ' gives "41000 ".
                str2 &= Hex(lByte).PadLeft(2, "0"c) & "0" & Hex(hByte).PadLeft(2, "0"c) & " "
                hexa &= Mid(rawText, i + j, 1) & "    "
                str3 &= Mid(rawText, i + j, 1)
            Next
            ' ChrW(1) marks row and column breaks; the ListReplace call at the end turns it into
            ' CRLF.
            theResult &= str2 & ChrW(1) & hexa & "  " & str3 & ChrW(1) & ChrW(1)
            ' After the first row, which is the context row, a header line giving the line's
            ' offset is added, padded with dots to 79 characters.
            If i = 1 Then
                str3 = "HEXA VIEW OF LINE AT OFFSET " & CStr(startPoint + 16) & ":   "
                str3 = Mid(str3 & StrDup(99, "."), 1, 79) & "   TEXT  .........." & ChrW(1) & ChrW(1)
                theResult &= str3
            End If
            str3 = ""
            hexa = ""
            str2 = ""
        Next
        ' The comma-separated list pairs each control character with its display replacement. Null
        ' and backspace become spaces, tab, CR and LF become visible symbols, and ChrW(1) becomes
        ' a line break.
        ListReplace(theResult, vbNullChar & ": ," & vbBack & ": ," & vbTab & ":" & ChrW(&H2B7E) & "," & vbCr & ":" & ChrW(&HB6) & "," & vbLf & ":" & ChrW(&H21B2) & "," & ChrW(1) & ":" & vbCrLf, CompareMethod.Binary)

    End Sub

    ''' <summary>
    ''' Returns True when dataBlock can be served from cache, and in that case may first overwrite
    ''' dataBlock with the cached copy.
    ''' </summary>
    Public Function checkCache() As Boolean

        ' returns TRUE if the cached datablock are fine to use

        If readBuilder = True Or fileChannel > 7 Then Return False

        ' Cache slots come in pairs: an even index holds block text and the next odd index holds
        ' the key, Str(pointer) & Str(channel). Str adds a leading space, so pointer 0 on channel
        ' 2 gives " 0 2". Slots 0/1 are for the first block, 2/3 for the last block and 4/5 for
        ' any other.
        If flObject(fileChannel).bBlockPointer = 0 AndAlso InStr(dataBlockCache(1), Str(flObject(fileChannel).bBlockPointer) & Str(fileChannel)) > 0 Then
            ' If dataBlock already starts like the cached text and has the same length it is kept;
            ' otherwise it is replaced. Both paths report the cache as usable.
            If InStr(dataBlockCache(0), Mid(dataBlock, 1, 256)) = 1 And dataBlock.Length = dataBlockCache(0).Length Then
                Return True
            Else
                dataBlock = dataBlockCache(0)
                Return True
            End If
        ElseIf flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - fileBlockSize AndAlso InStr(dataBlockCache(3), Str(flObject(fileChannel).bBlockPointer) & Str(fileChannel)) > 0 Then
            If InStr(dataBlockCache(2), Mid(dataBlock, 1, 256)) = 1 And dataBlock.Length = dataBlockCache(2).Length Then
                Return True
            Else
                dataBlock = dataBlockCache(2)
                Return True
            End If
        ElseIf InStr(dataBlockCache(5), Str(flObject(fileChannel).bBlockPointer) & Str(fileChannel)) > 0 Then
            If InStr(dataBlockCache(4), Mid(dataBlock, 1, 256)) = 1 And dataBlock.Length = dataBlockCache(4).Length Then
                Return True
            Else
                dataBlock = dataBlockCache(4)
                Return True
            End If
        End If
        Return False

    End Function


    Public Function getLanguageList() As String
        ' Entries are comma-separated, and the list starts and ends with a comma. Each entry is a
        ' code, a space, a name and one trailing digit, which makeLanguageCode strips off.
        Return ",ab-RU Abkhaz2,aa-ET Afar2,af-ZA Afrikaans1,ak Akan2,sq-SQ Albanian1,am-ET Amharic2,grc* Ancient Greek2,ar Arabic2,ar-AE Arabic (UAE)2,ar-BH Arabic (Bahrein)2,ar-DZ Arabic (Algeria)2,ar-EG Arabic (Egypt)2,ar-IQ Arabic (Iraq)2,ar-JO Arabic (Jordan)2,ar-KW Arabic (Kuwait)2,ar-LB Arabic (Lebanon)2,ar-LY Arabic (Lybia)2,ar-MA Arabic (Morocco)2,ar-OM Arabic (Oman)2,ar-QA Arabic (Quatar)2,ar-SA Arabic (Saudi Arabia)2,ar-SY Arabic (Syria)2,ar-TU Arabic (Tunisia)2,ar-YE Arabic (Yemen)2,hy-AM Armenian2,as-IN Assamese2,st-ES Asturian2,ae-IR Avestan2,ay-BO Aymara2,az-AZ Azerbaidjani2,ba-RU Bashkir2,eu-ES Basque0,be-BY Belarusian2,bn-IN Bengali2,al-IR Bhutani2,bh-IN Bihari2,bi-VU Bislama2,bs-BA Bosnian2,bs-BS Bosnian (Cyr.)2,br-FR Breton0,bg-BG Bulgarian2,my-BU Burmese2,ca-AD Catalan1,ch-US Chamorro2,ce-RU Chechen2,ny-MW Chichewa2,zh-CN Chinese PRC3,zh-HK Chinese HK3,zh-SG Chinese Sing3,zh-TW Chinese Taiwan3,cv-RU Chuvash2,kw-GB Cornish2,co-FR Corsican0,hr-BA Croatian (B. & H.)2,hr-HR Croatian (Croatia)2,cs-CZ Czech1,da-DK Danish1,rs-AF Dari2,dv-MV Dihevi (Maldives)2,dv-IN Divehi2,nl-BE Dutch (Belgium)0,nl-NL Dutch(Netherlands)0,dz-BT Dzongkha2,en English0,en-US English (USA)0,en-GB English (UK)0,en-AU English (Australia)0,en-BZ English (Belize)0,en-CA (Canada)0,en-IE English (Ireland)0,en-JM English (Jamaica)0,en-NZ English(New Zealand)0,en-TT English (Trinidad)0,en-ZA English(South Africa)0,eo-01 Esperanto0,et-EE Estonian1,fo-FO Faroese1,fa-IR Farsi2,fj-FJ Fijian1,fi-FI Finnish1,nl-BE Flemish1,fr French1,fr-FR French (France)1,fr-BE French (Belgium)1,fr-CA French (Canada)1,fr-CH French (Switzerland)1,fr-LU French (Luxembourg)1," &
                "fy-NL Frisian1,gl-ES Galician1,ka-GE Georgian2,de German1,de-DE German (Germany)1,de-AT German (Austria)1,de-LI German(Liechtenstein)1,de-LU German(Luxembourg)1,de-CH German(Switzerland)1,el-GR Greek2,kl-GL Greenlandic1,gn-PY Guarani2,gu-IN Gujarati2,ht-HT Haitian2,ha-NG Hausa2,he-IL Hebrew2,hz-01 Herero2,hi-IN Hindi2,ho-01 Hiri Motu2,hu-HU Hungarian1,is-IS Icelandic1,io-01 Ido2,id-ID Indonesian2,iu-CA Inuktitut2,ik-01 Inupiaq2,ga-IE Irish0,it-IT Italian (Italy)0,it-CH Italian(Switzerland)0,ja-JP Japanese3,jv-ID Javanese2,kl-01 Kalaallisut2,kn-IN Kannada2,ks-IN Kashmiri2,kk-KZ Kazakh2,km-KH Khmer2,kg-CG Kikongo1,rw-RW Kinyarwanda1,ky-KG Kirghiz2,sw-KE Kiswahili1,kv-01 Komi1,ok-IN Konkani1,ko-KR Korean2,ku-TR Kurdish2,lo-LA Lao1,lo-LA Laotian1,la-01 Latin0,lv-LV Latvian1,li-LU Limburgish1,ln-CG Lingala1,lt-LT Lithuanian1,lb-LU Luxembourgish1,mk-MK Macedonian2,mg-MG Malagasy2,ms-BN Malay (Brunei)2,ms-MY Malay (Malaysia)2,ml-IN Malayalam2,mt-MT Maltese2,gv-GB Manx2,mi-NZ Maori1,mr-IN Marathi2,mh-MH Marshallese1,mo-MD Moldavian2,mn-MN Mongolian2,la-ME Montenegrin1,na-NR Nauru1,nd-ZW Ndebele1,ng-NA Ndonga1,ne-NP Nepali2,ns-ZA Northern Sotho1,no-NO Norwegian1,oc-FR Occitan0,or-IN Oriya1,om-ET Oromo1,os-01 Ossetian2,pi-01 Pali2,pa-IN Panjabi/Punjabi2,fa-IR Persian2,pl-PL Polish1,pt-PT (Portugal)0,pt-BR Brazilian Portuguese1,ps-AF Pushto/Pashto2,qu-PE Quechua (Bolivia)1,qu-EC Quechua (Ecuador)1,qu-PE Quechua (Peru)1," &
                "rm-CH Rhaeto-Romance0,ro-RO Romanian1,rn-BI Rundi1,ru-RU Russian2,se-FI Sami (Finland)1,se-NO Sami (Norway)1,se-SE Sami (Sweden)1,sm-WS Samoan1,sg-CF Sango1,sa-IN Sanskrit2,sc-IT Sardinian0,gd-GB Scottish0,sr-BA Serbian (B & H)2,sr-YU Serbian (S & M)2,tn-ZA Setswana1,sn-SW Shona1,sd-PK Sindhi2,si-LK Singhalese2,si-IN Sinhalese2,sk-SK Slovak1,sl-SI Slovenian1,so-SO Somali1,sb-DE Sorbian2,sb-DE Sorbian2,es Spanish1,es-ES Spanish (Spain)1,es-AR Spanish (Argentina)1,es-BO Spanish (Bolivia)1,es-CL Spanish (Chile)1,es-CO Spanish (Colombia)1,es-CR Spanish (Costa Rica)1,es-DO Spanish (Dominican Rep.)1,es-EC Spanish (Ecuador)1,es-GT Spanish (Guatemala)1,es-HN Spanish (Honduras)1,es-MX Spanish (Mexico)1,es-NI Spanish (Nicaragua)1,es-PA Spanish (Panama)1,es-PE Spanish (Peru)1,es-PR Spanish (Puerto-Rico)1,es-PY Spanish (Paraguay)1,es-SV Spanish (El Salvador)2,es-UY Spanish (Uruguay)2,es-VE Spanish (Venezuela)2,pd-SD Sudanese2,su-IN Sundanese2,sw-KE Swahili (Kenya)1,sv-SE Swedish1,sv-FI Swedish (Finn)1,yr-TR Syriac2,tl-PH Tagalog1,ty-FR Tahitian1,tg-TJ Tajik2,ta-IN Tamil2,tt-RU Tatar2,te-IN Telugu2,et-ID Tetum2,th-TH Thai2,bo-CN Tibetan2,ti-ET Tigrinya1,to-TO Tonga1,ts-ZA Tsonga1,tn-BW Tswana1,tr-TR Turkish1,tk-TM Turkmen2,tw-01 Twi1,ug-01 Uighur2,uk-UA Ukrainian2,ur-PK Urdu2,ug-CN Uyghur2,uz-UZ Uzbek2,vi-VN Vietnamese1,vo-01 Volapük2,wa-BE Walloon1,cy-GB Welsh1,wo-01 Wolof2,xh-ZA Xhosa1,yi-01 Yiddish1,yo-NG Yoruba2,zu-ZA Zulu1,2,"
    End Function

    ''' <summary>
    ''' Puts language codes into mtConnection in place of a placeholder. Inputs shorter than two
    ''' characters leave it unchanged.
    ''' </summary>
    Public Sub makeLanguageCode(ByRef mtConnection As String, ByVal theCode As String, ByVal theLanguage As String)

        Dim p As Integer, k As Integer, languageList As String = "", langDefCode As String = ""
        If theLanguage Is Nothing Then theLanguage = ""
        If theLanguage.Length < 2 Then Exit Sub

        ' When the engine definition mentions openai.com, the {sl} and {tl} placeholders get
        ' language names from the list instead of codes; theCode is not used in this branch.
        If InStr(1, mtProperties(mtChannel).mtDef, "openai.com", CompareMethod.Text) > 0 Then
            languageList = getLanguageList()
            ' The source language is matched on its first five characters.
            p = InStr(1, languageList, "," & Mid(flObject(fileChannel).b2SrcLng, 1, 5), CompareMethod.Text)
            If p > 0 Then
                k = InStr(p, languageList, " ")
                ' If the space is more than 7 characters after the comma, k falls back to p + 4.
                If k > p + 7 Then k = p + 4
                If k = 0 Then k = p
                langDefCode = Mid(languageList, k + 1, 32)
                p = InStr(langDefCode, ",")
                If p > 0 Then
                    ' Cutting at p - 2 drops the comma and the trailing digit. For example, ",de
                    ' German1," leaves Mid = "German1,…" with p = 8, which yields "German".
                    langDefCode = Mid(langDefCode, 1, p - 2)

                    mtConnection = Replace(mtConnection, "{sl}", langDefCode)

                End If
            End If
            ' The target language is matched only on its first two characters, so the first entry
            ' starting with that code wins.
            p = InStr(1, languageList, "," & Mid(flObject(fileChannel).b2TrgLng, 1, 2), CompareMethod.Text)
            If p > 0 Then
                k = InStr(p, languageList, " ")
                If k > p + 7 Then k = p + 4
                If k = 0 Then k = p
                langDefCode = Mid(languageList, k + 1, 32)
                p = InStr(langDefCode, ",")
                If p > 0 Then
                    langDefCode = Mid(langDefCode, 1, p - 2)

                    mtConnection = Replace(mtConnection, "{tl}", langDefCode)

                End If
            End If
        Else

            ' Other services get the two-letter lowercase code; "tw" or "hk" anywhere in the input
            ' marks Traditional Chinese.
            langDefCode = Mid(theLanguage, 1, 2).ToLower
            Dim traditional As Boolean = (InStr(1, theLanguage, "tw", CompareMethod.Text) + InStr(1, theLanguage, "hk", CompareMethod.Text)) > 0

            ' these codes are specific for GOOGLE and WL only
            If (InStr(1, mtConnection, "google", CompareMethod.Text) + InStr(1, mtConnection, "worldlingo", CompareMethod.Text)) > 0 And InStr(1, langDefCode, "zh", CompareMethod.Text) > 0 Then
                langDefCode = "zh-CN"
                If traditional Then langDefCode = "zh-TW"
            End If

            ' these codes are specific for MT1 only
            If InStr(1, mtConnection, "microsoft", CompareMethod.Text) > 0 Then
                ' For this service the connection is also switched from http to https.
                ReplaceIfFound(mtConnection, "http:", "https:", CompareMethod.Text)
                If InStr(1, langDefCode, "zh", CompareMethod.Text) > 0 Then
                    langDefCode = "zh-CHS"
                    If traditional Then langDefCode = "zh-CHT"
                End If
            End If

            ' these codes are specific for WL only and CAT only
            If InStr(1, mtConnection, "worldlingo", CompareMethod.Text) > 0 Then
                ' Codes not in this fixed list get the "lwa_" prefix.
                If InStr(1, ",de,en,es,fr,it,pt,ru,ja,zh,zh-tw,ko,el,nl,ar,sv,", "," & langDefCode & ",", CompareMethod.Text) = 0 Then
                    langDefCode = "lwa_" & langDefCode
                End If
            End If

            ' for DeepL codes are uppercase
            If InStr(1, mtConnection, "deepl", CompareMethod.Text) > 0 Then
                langDefCode = langDefCode.ToUpper
            End If

            ' The result replaces the caller's placeholder theCode, ignoring case.
            ReplaceIfFound(mtConnection, theCode, langDefCode, CompareMethod.Text)
        End If

    End Sub

End Module
