' Scores translation-memory units against the current document segment and publishes the best ones
' through module-level state such as catScore and catProposedTarget. ScanTmIndex looks up a
' segment signature in the in-memory indexes, filters candidates by stored lengths and character
' similarity, reads each surviving record from the TM file and passes it on. WeHaveAHit splits a
' tab-separated unit and normalizes both sides with stripDownSegmentNoTagsNoNumbers, which turns
' digit runs into &pA;-style placeholders through makeSegRawNoNumbers. It then scores the unit,
' and getRemoteTMmatches fills tmTUs from a server reply.
Imports System.Text.RegularExpressions
Partial Public Module catTool
	''' <summary>
	''' catScore, catProposedTarget, tmSourceRaw and tmTargetRaw are cleared first, so an early exit
	''' leaves no stale match from a previous unit.
	''' </summary>
	Public Sub WeHaveAHit(ByRef tmUnit As String)
		Dim pa, pb, pc As Integer
		Dim di As Integer = 0
		Dim itemScore As Integer
		Dim stemSegScore As Integer
		Dim tmSource, tmTarget, myReadText As String
		itemScore = 0
		catProposedTarget = ""
		tmTargetRaw = ""
		catScore = 0
		tmSourceRaw = ""
		' A tab within the first three characters marks a short prefix line, which is dropped when
		' a line break follows within seven characters.
		pa = InStr(tmUnit, vbTab)
		If pa > 0 And pa < 4 Then
			di = InStr(tmUnit, vbLf)
			If di = 0 Then
				di = InStr(tmUnit, vbCr)
			End If
			If di > 0 And di < 8 Then
				tmUnit = Mid(tmUnit, di + 1)
			End If
		End If
		If InStr(tmUnit, "&nbsp;") > 0 Then
			tmUnit = Replace(tmUnit, "&nbsp;", Chr(160))
		End If

		myReadText = tmUnit
		' Index 4 holds the source and index 6 the target, so fewer than seven fields is not a
		' usable unit.
		zh = Split(tmUnit, vbTab)
		If zh.Length < 7 Then Exit Sub

		If zh(4) Is Nothing Then Exit Sub
		tmSource = zh(4).Trim(allWhite)
		If zh(6) Is Nothing Then Exit Sub
		tmTargetRaw = zh(6).Trim(allWhite)
		tmTarget = tmTargetRaw
		If InStr(tmSource, "&nbsp;") > 0 Then
			tmSource = Replace(tmSource, "&nbsp;", Chr(160))
		End If
		If tmSource.Length < 1 Or tmTarget.Length < 1 Then Exit Sub

		tmSourceRaw = tmSource
		If InStr(tmUnit, "&tA") + InStr(tmUnit, "&fA") > 0 Then
			tmUnit = removeWFCTags(tmUnit)
		End If
		' Both sides are normalized alike so numbers and tags don't affect the comparison; the
		' target keeps its tags and records its placeholders in regularTags columns 2 and 3.
		stripDownSegmentNoTagsNoNumbers(tmSource)
		If InStr(tmSource, ";") > 0 Then
			Call DeleteTagsFromString(tmSource, "p=")
		End If
		stripDownSegmentNoTagsNoNumbers(tmTarget, True, 2)
		If InStr(tmTarget, ";") > 0 Then
			Call DeleteTagsFromString(tmSource, "p=")
		End If

		' A TM source beginning with the whole document source, case-insensitively, scores 100 and
		' jumps to scoreDone, where tag penalties can still lower it.
		If InStr(1, tmSource, docSourceToScore, vbTextCompare) = 1 Then
			itemScore = 100
			catScore = 100
			catProposedTarget = tmTarget
			GoTo scoreDone
		End If
		' Sources under three characters score 100 only on full case-insensitive equality; unequal
		' short pairs still go through fuzzy scoring.
		If tmSource.Length < 3 Or docSourceToScore.Length < 3 Then
			If StrComp(tmSource, docSourceToScore, vbTextCompare) = 0 Then
				itemScore = 100
				catScore = 100
				GoTo scoreDone
			End If
		End If
		pa = di
		pa = InStr(pa + 1, tmUnit, vbTab)
		If pa > 0 Then
			di = InStr(pa + 1, tmUnit, vbTab)
		End If
		If di = 0 Then di = tmUnit.Length + 1
		' fuzzy scoring begins here
		pc = CInt(tmSource.Length / 7)
		If pc < 2 Then pc = 2
		pa = 1
		pb = 0
		Do
			pb += 3
			If InStr(1, docSourceToScore, Mid(tmSource, pa, pc), vbTextCompare) > 0 Then
				itemScore += 3
			End If
			pa += pc
		Loop While pa <= tmSource.Length - 2
		If pb > 0 Then
			itemScore = CInt(itemScore / pb * 100)
		Else
			itemScore = 0
		End If
		' The reverse pass reuses the chunk size from the TM source, so extra text on either side
		' lowers the average, and the cap at 99 keeps fuzzy results below an exact match.
		pa = 1
		pb = 0
		Do
			pb += 3
			If InStr(1, tmSource, Mid(docSourceToScore, pa, pc), vbTextCompare) > 0 Then
				stemSegScore += 3
			End If
			pa += pc
		Loop While pa <= docSourceToScore.Length - 2
		If pb > 0 Then
			stemSegScore = CInt(stemSegScore / pb * 100)
		Else
			stemSegScore = 0
		End If
		itemScore = CInt((itemScore + stemSegScore) / 2)
		If itemScore > 99 Then
			itemScore = 99
		End If
		' fuzzy scoring ends here
scoreDone:
		' Fields are re-split from the unstripped text so the tag checks and proposed target use
		' the original tagged fields.
		zh = Split(myReadText & vbTab & vbTab, vbTab)
		If zh.Length < 6 Then
			ReDim Preserve zh(6)
		End If
		' Each four-character &t or &f code in the TM source that the document source lacks costs
		' one point.
		If InStr(myReadText, "&") > 0 Then
			'penalize for the ones not having tags in the source
			pa = InStr(1, zh(4), "&t")
			Do While pa > 0
				If InStr(docSourceRawWithTags, Mid(zh(4), pa, 4)) = 0 Then
					itemScore -= 1
				End If
				pa = InStr(pa + 2, zh(4), "&t")
			Loop
			pa = InStr(1, zh(4), "&f")
			Do While pa > 0
				If InStr(docSourceRawWithTags, Mid(zh(4), pa, 4)) = 0 Then
					itemScore -= 1
				End If
				pa = InStr(pa + 2, zh(4), "&f")
			Loop
		End If
		' Each regularTags row whose column 1 holds an &p placeholder costs one point when its
		' column 0 text is absent from the unit.
		If InStr(docSourceRawWithTags, "&p") > 0 Then
			For pa = 0 To 99
				If InStr(regularTags(pa, 1), "&p") > 0 Then
					If InStr(myReadText, regularTags(pa, 0)) = 0 Then
						itemScore -= 1
					End If
				End If
			Next pa
		End If
		If itemScore >= catFuzzyThreshold And catFoundTUs < 50 And tmTarget.Length > 0 Then
			If itemScore > 100 Then
				itemScore = 100
			End If
			catScore = itemScore
			catProposedTarget = zh(6)
			If theJob <> 2 Then substituteNumbers("&p", zh(6))
			If InStr(catProposedTarget, "&tA") > 0 Then
				catProposedTarget = convertWFCtagsToXLIFF(catProposedTarget)
			End If
			tmUnit = myReadText
			' The bonus applies only when this target is not already in catListOfTMmatches and the
			' score is under 92. Each third of the stripped source found in the document source
			' adds 1; for 30 characters pa is 10 and pieces start at 1, 10 and 20, so 91 can
			' become 94.
			If InStr(1, catListOfTMmatches, vbTab & catProposedTarget & Chr(3), vbTextCompare) = 0 Then
				If catScore < 92 Then
					pa = CInt(tmSource.Length / 3)
					If InStr(1, docSourceToScore, Mid(tmSource, 1, pa), vbTextCompare) > 0 Then
						itemScore += 1
					End If
					If InStr(1, docSourceToScore, Mid(tmSource, pa, pa), vbTextCompare) > 0 Then
						itemScore += 1
					End If
					If InStr(1, docSourceToScore, Mid(tmSource, pa * 2, pa), vbTextCompare) > 0 Then
						itemScore += 1
					End If
					catScore = itemScore
				End If
			End If
		End If
	End Sub


	''' <summary>
	''' Returns the 1-based position of the source number in the target, ignoring which separators
	''' each side uses, or 0. On a hit MemSourceNumber becomes the same-length slice of the original
	''' target: source 1.234,5 and target text 1,234.5 both normalize to 1 234 5, so MemSourceNumber
	''' becomes 1,234.5.
	''' </summary>
	Public Function NumericFoundIn(ByVal MemTarget As String, ByRef MemSourceNumber As String) As Integer
		Dim mp, mpp As Integer
		Dim segNumberFound As String = ""
		Dim OrigTarget As String = ""
		Dim listOfSeparators As String = ", .:  -/" & Chr(160)
		' search for the special separators
		If MemSourceNumber Like "*[,.:/" & Chr(160) & "]*" = False Then
			If InStr(MemSourceNumber, "-") = 0 Then
				Return 0
			End If
		End If
		segNumberFound = MemSourceNumber
		Dim foundSeparators As Boolean = False
		mp = 1

		For Each TarSegFrac As Char In segNumberFound
			If InStr(listOfSeparators, TarSegFrac) > 0 Then
				Mid$(segNumberFound, mp, 1) = " "
				foundSeparators = True
			End If
			mp += 1
		Next TarSegFrac
		If foundSeparators = False Then
			Return 0
		End If
		OrigTarget = MemTarget
		foundSeparators = False

		mp = 1
		For Each TarSegFrac As Char In listOfSeparators
			mpp = 0
			' At most 16 occurrences of each separator are replaced; MemTarget is a local copy,
			' and OrigTarget keeps the original for slicing.
			While InStr(MemTarget, TarSegFrac) > 0 And mpp < 16
				Mid$(MemTarget, InStr(MemTarget, TarSegFrac), 1) = " "
				mpp += 1
				foundSeparators = True
			End While
			mp += 1
		Next TarSegFrac
		If foundSeparators = False Then
			Return 0
		End If
		mp = InStr(MemTarget, segNumberFound)
		If mp > 0 Then
			MemSourceNumber = Mid$(OrigTarget, mp, Len(MemSourceNumber))
		End If
		Return mp
	End Function


	''' <summary>
	''' On Error Resume Next lets a failing lookup or read continue with the next statement.
	''' scanTMcache records signatures already scanned and index positions already accepted, so
	''' neither is processed twice.
	''' </summary>
	Public Sub ScanTmIndex(ByVal segSignature As String)
		On Error Resume Next
		Dim searchFrom, ix, thisSig As Integer
		Dim foundInCache, foundInIndex As Integer
		Dim whichIndex As Integer = 0
		Dim dbScanResult As Long
		Dim dbScanScore As Int32
		Dim tmDensity, tmSimilarity As Double
		Dim maxTU, maxTMscan As Integer
		Dim readText As String = ""
		subLoops = 0
		If Len(segSignature) < 2 Then Exit Sub
		Dim tuCount As Integer = 0
		' The loop stops after 1801 index hits or once 601 records have been passed on.
		maxTU = 1800
		maxTMscan = 600
		' The Mid statement overwrites in place and never grows the buffer, hence the limit on the
		' write position.
		If InStr(scanTMcache, " " & segSignature & " ") = 0 And scanTMidx < 9990 Then
			Mid$(scanTMcache, scanTMidx) = segSignature
			scanTMidx += segSignature.Length + 2
			searchFrom = 1
			Do
				' Index 0 is searched first; on a miss the search restarts in index 1, and a miss
				' there ends the scan.
				foundInCache = InStr(searchFrom, thisTMindex(whichIndex), segSignature)
				If foundInCache = 0 Then
					If whichIndex = 1 Then
						Exit Sub
					End If
					searchFrom = 1
					whichIndex = 1
					foundInCache = InStr(searchFrom, thisTMindex(1), segSignature)
				End If
				If foundInCache < 1 Then Exit Sub
				' After the next Chr(1), two characters encode the file offset, and the third
				' after it packs the stored signature length in its high byte and a value compared
				' with catSegLength in its low byte.
				foundInIndex = InStr(foundInCache, thisTMindex(whichIndex), Chr(1))
				dbScanResult = 0
				searchFrom = foundInCache + segSignature.Length
				If InStr(scanTMcache, " " & foundInIndex & " ") > 0 Then foundInIndex = 0
				If foundInIndex > 1 And foundInIndex < Len(thisTMindex(whichIndex)) - 2 Then
					ix = AscW(Mid(thisTMindex(whichIndex), foundInIndex + 3, 2))
					thisSig = ix \ 256
					If catSignatureLength < 8 Then
						If Math.Abs(catSignatureLength - thisSig) > 2 Then
							foundInCache = 0
							foundInIndex = 0
						End If
					Else
						If Math.Abs(catSignatureLength - thisSig) > 8 Then
							foundInCache = 0
							foundInIndex = 0
						End If
					End If
					' catSegLength divided by the low byte must lie in 0.65..1.35, or 0.5..2 when
					' both are under 3: 5 against 4 gives 1.25 and passes; 2 against 1 gives 2 and
					' passes only under the loose rule.
					If foundInIndex > 0 And thisSig < 4 Then
						thisSig = ix Mod 256
						If thisSig > 0 Then
							tmDensity = catSegLength / thisSig
							If tmDensity < 0.65 Or tmDensity > 1.35 Then
								If catSegLength < 3 And thisSig < 3 Then
									If tmDensity < 0.5 Or tmDensity > 2 Then
										foundInCache = 0
										foundInIndex = 0
									End If
								Else
									foundInCache = 0
									foundInIndex = 0
								End If
							End If
						End If
					End If
				Else
					foundInCache = 0
					foundInIndex = 0
				End If

				If foundInIndex > 1 Then
					If foundInIndex < foundInCache + 33 Then
						' Two base-65501 digits, each a character code offset by 33: codes 34 and
						' 133 give 1 * 65501 + 100 = 65601.
						dbScanResult = AscW(Mid(thisTMindex(whichIndex), foundInIndex + 1, 1)) - 33
						dbScanResult *= 65501
						dbScanResult += AscW(Mid(thisTMindex(whichIndex), foundInIndex + 2, 1)) - 33
					End If
				End If
				tmSimilarity = 0
				If InStr(scanTMcache, " " & foundInIndex & " ") > 0 Then foundInIndex = 0
				If dbScanResult > 10 And dbScanResult < flObject(mtFnnb).bFileLenChars + 1000 Then
					ix = foundInCache
					' With a leading Chr(2) the span is measured from the Chr(2) at or before the
					' hit; span length versus catSignatureLength, smaller over larger, must exceed
					' 0.6.
					If AscW(segSignature) = 2 Then
						ix = InStrRev(thisTMindex(whichIndex), Chr(2), foundInCache)
					End If
					thisSig = foundInIndex - ix
					If foundInCache > 0 And thisSig > 0 And thisSig < 40 Then
						If AscW(Mid(thisTMindex(whichIndex), foundInCache, 1)) = 2 Then foundInCache += 1
						If AscW(Mid(thisTMindex(whichIndex), foundInCache + thisSig - 1, 1)) = 1 Then thisSig -= 1
						If thisSig > 0 Then
							If thisSig <= catSignatureLength Then
								tmSimilarity = thisSig / catSignatureLength
							Else
								tmSimilarity = catSignatureLength / thisSig
							End If
						End If
					End If
					If tmSimilarity > 0.6 Then
						readText = Mid(thisTMindex(whichIndex), foundInCache, thisSig)
						tmSimilarity = 0
						ix = 0
						thisSig = 1
						' Characters of each string found in the other are counted, divided by
						' len(readText) + catSignatureLength, less the length difference over that
						' total. With both lengths 10 and a 9-character span sharing every
						' character: (10 + 9) / 19 - 1 / 19 = 0.947.
						For Each TarSegFrac As Char In segSignature
							If InStr(readText, TarSegFrac) > 0 Then
								ix += 1
							End If
							thisSig += 1
						Next TarSegFrac
						thisSig = 1
						For Each TarSegFrac As Char In readText
							If InStr(segSignature, TarSegFrac) > 0 Then
								ix += 1
							End If
							thisSig += 1
						Next TarSegFrac
						thisSig += catSignatureLength - 1
						tmSimilarity = ix / thisSig
						' applying length penalty
						ix = Math.Abs(catSignatureLength - Len(readText))
						If ix > 0 Then
							tmSimilarity -= ix / thisSig
						End If
						If catSignatureLength < 6 Then
							If tmSimilarity < 0.4 Then
								tmSimilarity = 0
							End If
						Else
							If tmSimilarity < 0.5 Then
								tmSimilarity = 0
							End If
						End If
					End If
				End If

				If tmSimilarity > 0 Then
					' Str adds a leading space, so the write position advances exactly past the
					' stored entry.
					Mid(scanTMcache, scanTMidx) = " " & foundInIndex & " "
					scanTMidx += Len(Str(foundInIndex)) + 1
					' A larger read follows when the first 1000 characters hold no line feed from
					' position 48 on.
					dbScanResult -= 24  ' subtract the metadata length in the db
					Call readBinaryTextRaw(dbScanResult, 1000, readText)
					If InStr(48, readText, vbLf) = 0 Then
						Call readBinaryTextRaw(dbScanResult, 32000, readText)
					End If
					' dbScanResult advances with every character dropped from readText, so it
					' stays the file offset of readText's first character.
					ix = InStr(readText, Chr(10) & "2")
					If ix > 0 And ix < 64 Then
						readText = Mid(readText, ix + 1)
						dbScanResult += ix
					End If
					If ix = 0 Then
						ix = InStr(readText, vbLf)
						If ix > 0 And ix < 8 Then
							readText = Mid(readText, ix + 1)
							dbScanResult += ix
						End If
					End If
					ix = 1
					While InStr(vbCr & vbLf & vbTab & " " & Chr(160), Mid(readText, ix, 1)) > 0 And ix < 32
						If "0123456789xX".IndexOf(Mid(readText, ix, 1)) > -1 Then Exit While
						ix += 1
						dbScanResult += 1
					End While
					If ix > 1 Then
						readText = Mid(readText, ix)
					End If
					' The record ends at the first CR or LF from position 24 on; only lines
					' starting with 1 or 2 are passed on.
					thisSig = InStr(24, readText, vbLf)
					ix = InStr(24, readText, vbCr)
					If ix > 0 And (ix < thisSig Or thisSig = 0) Then thisSig = ix
					If thisSig > 1 Then
						If InStr(readText, "2") = 1 Or InStr(readText, "1") = 1 Then
							wrapWeHaveAHit(Mid(readText, 1, thisSig - 1), dbScanResult)
							dbScanScore += 1
							If dbScanScore > maxTMscan Then
								Exit Sub
							End If
						End If
					End If
				End If
				tuCount += 1
			Loop Until tuCount > maxTU
		End If
	End Sub

	''' <summary>
	''' segHasNumbers is reset on every call and set only when digits are found, so callers must
	''' read it before the next call.
	''' </summary>
	Public Sub stripDownSegmentNoTagsNoNumbers(ByRef theSeg As String, Optional ByVal keepTags As Boolean = False, Optional ByVal theRank As Integer = 0)

		segHasNumbers = False
		If theSeg Is Nothing Then
			theSeg = ""
			Exit Sub
		End If
		Do While theSeg.IndexOf("  ") > -1
			theSeg = Replace(theSeg, "  ", " ")
		Loop
		If theSeg Is Nothing Then
			theSeg = ""
			Exit Sub
		End If
		If Len(theSeg) < 1 Then Exit Sub
		Try
			If myRegexQAD.Match(theSeg).Success Then
				Call SimpleQuotesDashesApostrophes(theSeg)
			End If
		Catch ex As Exception
			debugReport("stripDownSegmentNoTagsNoNumbers() Regex error", "")
		End Try

		' Segments over 1024 characters are cut to their first 512.
		If theSeg.Length > 1024 Then
			theSeg = Mid(theSeg, 1, 512)
		End If
		If theSeg.IndexOf(lessThan) > -1 And keepTags = False Then
			theSeg = removePlusToolsTags(theSeg, False)
		End If

		' &t#; and &t9; become spaces rather than vanishing, so neighbouring words stay apart.
		If theSeg.IndexOf("&t") > -1 Then
			If theSeg.IndexOf("&t#;") > -1 Then
				theSeg = Replace(theSeg, "&t#;", " ")
			End If
			If theSeg.IndexOf("&t9;") > -1 Then
				theSeg = Replace(theSeg, "&t9;", " ")
			End If
			If keepTags = False Then
				theSeg = removeWFCTags(theSeg)
			End If
		End If

		If theSeg.IndexOf("&f") > -1 Then Call DeleteTagsFromString(theSeg, "f=")
		' Existing &p tags are deleted before numbers are replaced, so the new placeholders
		' survive.
		If theSeg.IndexOf("&p") > -1 Then Call DeleteTagsFromString(theSeg, "p=")

		If listOfNumbers.IndexOf(Mid(theSeg, 1, 1)) > -1 Then
			segHasNumbers = True
			theSeg = makeSegRawNoNumbers(theSeg, keepTags, theRank)
			Exit Sub
		End If
		If theSeg Like "*[0123456789]*" Then
			segHasNumbers = True
			theSeg = makeSegRawNoNumbers(theSeg, keepTags, theRank)
		End If
	End Sub

	''' <summary>
	''' The loop walks the unchanged copy tmpTag by position ix while replacements go into theSeg;
	''' si skips the rest of a run already captured, and text between lessThan and moreThan
	''' characters is skipped.
	''' </summary>
	Public Function makeSegRawNoNumbers(ByVal theSeg As String, ByVal recordTags As Boolean, ByVal rank As Integer) As String
		Dim ix As Integer = 1
		Dim il, si As Integer
		Dim found As Boolean
		Dim match As String = ""
		Dim tmpTag As String = theSeg
		For Each segChar As Char In theSeg
			If si < 1 Then
				If lessThan.IndexOf(segChar) > -1 Then
					found = True
				End If
				If moreThan.IndexOf(segChar) > -1 Then
					found = False
				End If

				If found = False Then
					If listOfNumbers.IndexOf(segChar) > -1 Then
						match = CStr(segChar)
						si = 1
						For Each wht As Char In Mid(tmpTag, ix + 1)
							If listOfNumbersPlusPunctuation.IndexOf(wht) = -1 Then Exit For
							match += wht
							si += 1
						Next wht

						Call trimWhiteSpaces(match, "-.,:/", 0)
						If theSeg.IndexOf(match) > -1 Then
							' Only the first occurrence is replaced, so a repeated number gets a
							' new placeholder each time it is met.
							theSeg = Replace(theSeg, match, "&p" & Chr(65 + il) & ";", , 1)
							If recordTags Then
								regularTags(il, rank + 1) = "&p" & Chr(65 + il) & ";"
								regularTags(il, rank) = match
							End If
							il += 1
						End If
						If il > 30 Then Exit For
					End If
				End If
			End If
			If si > 0 Then si -= 1
			ix += 1
		Next segChar
		' Clears leftover rows after the last one written, so a shorter segment does not inherit a
		' longer one's placeholders.
		If recordTags And il < 30 Then
			If regularTags(il, rank).Length > 0 Then
				regularTags(il, rank) = ""
				regularTags(il + 1, rank) = ""
			End If
			If regularTags(il, rank + 1).Length > 0 Then
				regularTags(il, rank + 1) = ""
				regularTags(il + 1, rank + 1) = ""
			End If
		End If
		makeSegRawNoNumbers = theSeg
	End Function

	''' <summary>
	''' The reply part after Chr(16) is returned through remoteGlossaryTerms; fileBlockSize is set
	''' to 20000000 on both exit paths.
	''' </summary>
	Public Sub getRemoteTMmatches(ByRef remoteGlossaryTerms As String)
		Dim pa As Integer
		Dim ix As Integer
		Dim allMatches As String = ""
		' the server's slot, as openWFSconnection and postCommandWFR take it, not the last MT engine's
		mtChannel = getFileNumberToDisk()
		If flObject(mtChannel).bHttpClient Is Nothing Then
			Call openWFSconnection()
		End If
		If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Then
			fileBlockSize = 20000000
			Exit Sub
		End If

		allMatches = postCommandWFR(5, docSourceWFCTags)

		ix = InStr(allMatches, Chr(16))
		If ix > 0 Then
			remoteGlossaryTerms = Mid(allMatches, ix + 1)
			allMatches = Mid(allMatches, 1, ix - 1)
		End If
		ix = 0
		' With no empty slot among 0..22, ix stays 0 and writing starts at slot 0.
		For pa = 0 To 22
			If Len(tmTUs(pa)) < 1 Then
				ix = pa
				Exit For
			End If
		Next pa
		catListOfRemoteTargets = vbTab
		' A reply starting with 000 or of at most 16 characters has no matches; otherwise each
		' CR-separated line is a three-character prefix plus a tab-separated unit.
		If InStr(allMatches, "000") <> 1 And Len(allMatches) > 16 Then
			allMatches = Replace(allMatches, vbLf, "")
			zh = Split(allMatches, vbCr)
			For pa = 0 To zh.Length - 1
				Dim qx As String = Mid(zh(pa), 1, 3)
				safeIntVal(qx)
				zg = Split(Mid(zh(pa), 4), vbTab)
				If catRemoteInitialTU.Length < 1 Then
					catRemoteInitialTU = Mid(zh(pa), 4)
				End If
				If zg.Length > 6 Then
					If ix >= tmTUs.Length Then Exit For
					tmTUs(ix) = "RT " & Mid(zh(pa), 1, 3) & convertWFCtagsToXLIFF(zg(6)) & Chr(3) & Mid(zh(pa), 4)
					ix += 1
					catListOfRemoteTargets &= zg(6) & vbTab
				End If
			Next pa
		End If
		fileBlockSize = 20000000
	End Sub
End Module
