''' <summary>
''' Reads and writes bridge deal files in two text formats: PBN files whose [Deal] tags list four
''' hands of dot-separated suits, and DLM files whose Board lines pack the owners of two cards into
''' each letter. Both readers fill the shared arrays mCards and mCardsStatic, indexed as hand (N, E,
''' S, W), suit (spades, hearts, diamonds, clubs) and deal, each slot holding rank characters.
''' Because fRotateMcards and fSetLastDealToSpecific write only mCards, mCardsStatic keeps the cards
''' as read. From mCards, fMakeAllPBNformattedData builds the deal tags that fSaveSimplePBN prints,
''' and fMakeBernasconiArray builds the per-card owner list that fSaveToDLM encodes. Before writing,
''' fSaveSimplePBN calls fMakeScoreString, which reads a results file into sScStringpbn for the
''' score lines under each deal.
''' </summary>
Public Module SimplePBNandDLM
    ''' <summary>
    ''' Deal tags indexed by deal: sDealInPBNformat lists North first, and sDealInPBNformatSTD
    ''' starts at the seat taken from the deal index. fMakeAllPBNformattedData fills both, and the
    ''' PBN reader also writes sDealInPBNformat directly.
    ''' </summary>
    Public sDealInPBNformat() As String, sDealInPBNformatSTD() As String, sOneDealString() As String
    Public Const sDealTag As String = "[Deal "
    ''' <summary>
    ''' Marker placed in front of each deal tag so Split can cut the file into deals; the file text
    ''' must not already contain this character, or extra pieces appear.
    ''' </summary>
    Public Const sMySplit As String = "ì"
    ''' <summary>
    ''' Owner of each card in one deal: slots 1 to 13 are spades, 14 to 26 hearts, 27 to 39 diamonds
    ''' and 40 to 52 clubs, ordered within a suit by rank position in BerIndex, each holding 1 to 4
    ''' for N, E, S, W.
    ''' </summary>
    Public aBernasconiArray(52) As Integer
    ''' <summary>
    ''' Seat letters in the order of the first mCards index, so InStr on this string gives 1 for N
    ''' up to 4 for W.
    ''' </summary>
    Public Const myHands As String = "NESW"
    ''' <summary>
    ''' Extensions that fSaveDealFile compares against after trimming and lowercasing.
    ''' </summary>
    Public sCOdlm As String = "dlm", sCOpbn As String = "pbn"
    ''' <summary>
    ''' Loads a PBN file by keeping only the [Deal] tag of each game, rotating it to North-first
    ''' form and parsing it into mCards and mCardsStatic, one deal index per tag in file order. Any
    ''' raised error, including a tag shorter than 78 characters, shows a message and returns False.
    ''' </summary>
    Public Function fReadSimplePBN(sOpenFile As String) As Boolean
        On Error GoTo L0
        fReadSimplePBN = False
        ' FreeFile returns the next unused file number, so it is taken just before FileOpen.
        Dim iFromFile As Integer = FreeFile(), lLength As Long, sFullData() As String, ii As Integer, sSimpleLowd As String
        lLength = FileLen(sOpenFile)
        ' FileGet into a string reads as many characters as the string already holds, so the
        ' buffer is pre-filled to the file length to read the whole file in one call.
        sSimpleLowd = Space(lLength)
        FileOpen(iFromFile, sOpenFile, OpenMode.Binary)
        FileGet(iFromFile, sSimpleLowd)
        FileClose(iFromFile)
        ' With the marker in front of every tag, Split yields the text before the first deal at
        ' index 0 and one piece per deal after it.
        sSimpleLowd = Replace(sSimpleLowd, sDealTag, sMySplit & sDealTag)
        Debug.WriteLineIf(False, sMySplit & sDealTag)
        Debug.WriteLineIf(False, sSimpleLowd)
        sFullData = Split(sSimpleLowd, sMySplit)
        If sFullData.GetUpperBound(0) >= 2 Then Debug.WriteLineIf(False, sFullData(2))
        Debug.WriteLineIf(False, sFullData.GetUpperBound(0).ToString)
        sSimpleLowd = ""
        ' The upper bound equals the number of deal tags because index 0 is the preamble; for
        ' example, three tags give four pieces and a count of 3.
        iDealCountInFile = sFullData.GetUpperBound(0)
        ' Sizes the shared deal arrays for this count before any deal is written into them.
        bOK = fReSetArrays(iDealCountInFile)
        If bOK = False Then Exit Function
        ' Shifts every deal down one place to drop the preamble; the ReDim then trims the
        ' duplicated last element.
        For ii = 0 To iDealCountInFile - 1
            sFullData(ii) = sFullData(1 + ii)
        Next
        ReDim Preserve sFullData(iDealCountInFile - 1)
        For ii = 0 To iDealCountInFile - 1
            ' A full tag is exactly 78 characters: 6 for the tag name, a quote, the seat letter, a
            ' colon, 67 for the hands (52 cards, 12 dots, 3 spaces), then a closing quote and
            ' bracket. Everything after it in the piece, such as other tags, is dropped, and a
            ' shorter piece raises an error that ends the read.
            sFullData(ii) = sFullData(ii).Substring(0, 78)
            Debug.WriteLineIf(False And ii < 100, sFullData(ii) & "  in  " & ii.ToString)
            ' Normalizing puts North first, which fMake_mCard_array below needs, since it accepts
            ' only tags whose seat letter is N.
            sFullData(ii) = fNormalizePBNdeal(sFullData(ii), False)
            Debug.WriteLineIf(False And ii < 100, sFullData(ii) & " Out " & ii.ToString)
            sDealInPBNformat(ii) = sFullData(ii)
            ' The last two arguments select tag parsing with dealer info and no debug output.
            bOK = fMake_mCard_array(sDealInPBNformat(ii), ii, 0, 0)
        Next
        Debug.WriteLineIf(False, "fReadSimplePBN: " & sOpenFile)
        fReadSimplePBN = True
        Exit Function
L0:
        fReadSimplePBN = False
        MsgBox("freadsimplepbn" & vbCrLf & Err.Description, , "error")
        On Error Resume Next
        ' Closes the file in case the error came between FileOpen and FileClose; Resume Next keeps
        ' a failing close from raising again.
        FileClose(iFromFile)
    End Function
    ''' <summary>
    ''' Loads a DLM file, whose Board lines carry 26 lowercase letters after the equals sign, and
    ''' fills mCards, mCardsStatic and both deal tag arrays for every board. Each letter a to p
    ''' stands for a value 0 to 15 that names the owners of two consecutive cards.
    ''' </summary>
    Public Function fReadSimpleDLM(sOpenfile As String) As Boolean
        Dim iCnt As Integer, kkDeal As Integer, iBoardNoDLM As Integer
        Dim iFirstHand As Integer, iSecondHand As Integer, bOnlyOnce As Boolean
        Dim sStringMain As String = " "
        Dim iReadFromFile As Integer, sFullData As String, iFileLength As Integer
        Dim bTraceDBG As Boolean = 0, sMessageToUser As String

        ' Before the file is read the counts are set to m99deals, which sizes sLowDeals below; the
        ' arrays are reset again once the real board count is known.
        iDealCountInFileDLM = m99deals
        iDealCountInFile = m99deals
        sMessageToUser = " before reset arrays"
        bOK = fReSetArrays(iDealCountInFileDLM - 1)
        If bOK = False Then Exit Function
        sMessageToUser = " after reset arrays"
        ' Holds indices 0 to m99deals, so a file with more Board lines than that raises an index
        ' error in the loop below.
        Dim sLowDeals(iDealCountInFileDLM) As String
        Dim sPBNarray() As String
        bOnlyOnce = True

        On Error GoTo L0
        sMessageToUser = " before file read"
        iReadFromFile = FreeFile()
        iFileLength = FileLen(sOpenfile)
        sFullData = Space(iFileLength)
        FileOpen(iReadFromFile, sOpenfile, OpenMode.Binary)
        FileGet(iReadFromFile, sFullData)
        FileClose(iReadFromFile)

        ' Split is case sensitive here, so header keys written in lowercase, such as "From board",
        ' do not split. Index 0 is the header, and each later piece starts with a board number and
        ' its equals sign.
        sPBNarray = Split(sFullData, vbCrLf & "Board")
        iDealCountInFileDLM = sPBNarray.GetUpperBound(0)
        iDealCountInFile = iDealCountInFileDLM
        sMessageToUser = " another reset reset arrays " & iDealCountInFileDLM.ToString

        bOK = fReSetArrays(iDealCountInFileDLM)
        If bOK = False Then Exit Function
        sMessageToUser = " before zero bound"
        ' InStr is 1-based while Substring is 0-based, so starting at the InStr result takes the
        ' 26 characters right after the equals sign; the checksum digits that follow are ignored.
        For kkDeal = 1 To sPBNarray.GetUpperBound(0)
            iCnt = InStr(sPBNarray(kkDeal), "=", CompareMethod.Binary)
            sLowDeals(kkDeal - 1) = sPBNarray(kkDeal).Substring(iCnt, 26)
        Next
        sMessageToUser = " after zero bound"

        For kkDeal = 0 To iDealCountInFileDLM - 1
            Debug.WriteLineIf(bTraceDBG, kkDeal.ToString)
            ' Bernasconi holds one digit per card, 52 in all, each the owner 1 to 4, in the card
            ' order of aBernasconiArray.
            Bernasconi = Space(52)
            For iCnt = 1 To 26
                ' Subtracting 97 from the letter code gives 0 to 15. Integer division by 4 gives
                ' the owner of the first card of the pair, and the remainder gives the second,
                ' both shifted to 1 to 4. For example, g is 6, which gives owners 2 and 3, written
                ' as "23".
                iBoardNoDLM = (Asc(Mid(sLowDeals(kkDeal), iCnt, 1)) - 97)
                iFirstHand = 1 + (iBoardNoDLM \ 4)
                iSecondHand = 1 + (iBoardNoDLM Mod 4)
                ' Splices the two digits into positions 2*(iCnt-1) and 2*(iCnt-1)+1 and keeps the
                ' rest of the 52-character string; the first and last pairs are handled apart only
                ' because one side is empty.
                If iCnt = 1 Then
                    Bernasconi = iFirstHand.ToString & iSecondHand.ToString & Bernasconi.Substring(iCnt * 2, 52 - iCnt * 2)
                ElseIf iCnt = 26 Then
                    Bernasconi = Bernasconi.Substring(0, (iCnt - 1) * 2) & iFirstHand.ToString & iSecondHand.ToString
                Else
                    Bernasconi = Bernasconi.Substring(0, (iCnt - 1) * 2) & iFirstHand.ToString & iSecondHand.ToString & Bernasconi.Substring(iCnt * 2, 52 - iCnt * 2)
                End If
                Debug.WriteLineIf(bTraceDBG, Bernasconi & "<--" & iCnt.ToString)
            Next iCnt
            Debug.WriteLineIf(bTraceDBG, Bernasconi & "<--deal:" & kkDeal.ToString)

            Debug.WriteLineIf(True, "mcards dimension " & mCards.GetUpperBound(2).ToString & " fReadSimpleDLM")
            For iCnt = 1 To 52
                ' The digit converts implicitly to the owner 1 to 4, and subtracting one gives the
                ' mCards hand index.
                iBoardNoDLM = Bernasconi.Substring(iCnt - 1, 1)
                ' The rank comes from the position within the suit, so each run of 13 cards
                ' follows BerIndex order.
                sStringMain = BerIndex.Substring((iCnt - 1) Mod 13, 1)
                If iCnt >= 1 And iCnt <= 13 Then
                    sMessageToUser = "spades"
                    ' Ranks are appended, so each hand-suit slot must be empty when this deal
                    ' starts; the cards then arrive in BerIndex order.
                    mCards(iBoardNoDLM - 1, 0, kkDeal) &= sStringMain
                    mCardsStatic(iBoardNoDLM - 1, 0, kkDeal) &= sStringMain
                ElseIf iCnt >= 14 And iCnt <= 26 Then
                    sMessageToUser = "hearts"
                    mCards(iBoardNoDLM - 1, 1, kkDeal) &= sStringMain
                    mCardsStatic(iBoardNoDLM - 1, 1, kkDeal) &= sStringMain
                ElseIf iCnt >= 27 And iCnt <= 39 Then
                    sMessageToUser = "diamonds"
                    mCards(iBoardNoDLM - 1, 2, kkDeal) &= sStringMain
                    mCardsStatic(iBoardNoDLM - 1, 2, kkDeal) &= sStringMain
                ElseIf iCnt >= 40 And iCnt <= 52 Then
                    sMessageToUser = "clubs"
                    mCards(iBoardNoDLM - 1, 3, kkDeal) &= sStringMain
                    mCardsStatic(iBoardNoDLM - 1, 3, kkDeal) &= sStringMain
                End If
            Next iCnt


            sMessageToUser = " before fMakeAllPBNformattedData"
            ' Builds the North-first and dealer-first tags for this deal from the mCards entries
            ' just filled.
            bOK = fMakeAllPBNformattedData(kkDeal)
            sMessageToUser = " after fMakeAllPBNformattedData"
        Next kkDeal


        fReadSimpleDLM = True
        Debug.WriteLineIf(bTraceDBG, "fReadsimpleDLM: " & sOpenfile)
        Exit Function
L0:
        ' The file may still be open if the error came during the read; the message names the deal
        ' and the last step reached, as held in sMessageToUser.
        On Error Resume Next
        FileClose(iReadFromFile)

        If bOnlyOnce = True Then
            MsgBox("Problem with file " & vbCrLf & sOpenfile & vbCrLf & Err.Description & vbCrLf & "Deal#: (0...98) " & kkDeal.ToString & vbCrLf & "Place:" & sMessageToUser & vbCrLf & "you'll get this message only once", vbCritical, "VELTAZO informs of error")
            bOnlyOnce = False
        End If
        fReadSimpleDLM = False
        Exit Function

    End Function
    ''' <summary>
    ''' Rewrites a 78-character deal tag so its hands are listed from North and returns the new tag.
    ''' It returns an empty string when the input or the result is not 78 characters long.
    ''' </summary>
    Public Function fNormalizePBNdeal(sDealInPBNLongForm As String, bDBG As Boolean) As String
        On Error GoTo L0
        Dim sValue As String, sBreakWord As String, iNFromWhere As Integer, sToNtransform() As String
        fNormalizePBNdeal = CStr(False)
        ' Only the exact 78-character shape is accepted, because the seat letter and the hands are
        ' read from fixed positions.
        If Len(sDealInPBNLongForm) <> 78 Then
            fNormalizePBNdeal = ""
            Debug.WriteLine("data error for deal: -->" & sDealInPBNLongForm & "<--DealNo: " & sDealInPBNLongForm.Length.ToString)
            ' The two ruler lines line up under the rejected tag in the debug output to show its
            ' column positions.
            Debug.WriteLine("data error for deal: -->0        1         2         3         4         5         6         7")
            Debug.WriteLine("data error for deal: -->12345678901234567890123456789012345678901234567890123456789012345678901234567890")
        Else
            sBreakWord = sDealInPBNLongForm.Substring(7, 1)
            Debug.WriteLineIf(bDBG, sBreakWord)
            sValue = sDealInPBNLongForm.Substring(9, 67)
            Debug.WriteLineIf(bDBG, sValue)
            ' InStr gives 1 to 4 for N, E, S, W, so the offset is 4, 3, 2 or 1, and modulo 4 it is
            ' North's position in the list. For a tag starting at E, the hands are E, S, W, N at 0
            ' to 3 and the offset is 3, so reading positions 3, 0, 1, 2 yields N, E, S, W.
            iNFromWhere = (4 - InStr(myHands, sBreakWord) + 1)
            ' Exactly four hands are expected; fewer cause an index error that goes to the
            ' handler.
            sToNtransform = Split(sValue, " ")
            fNormalizePBNdeal = sDealTag & """" & "N:" & sToNtransform((0 + iNFromWhere) Mod 4) & " " & sToNtransform((1 + iNFromWhere) Mod 4) & " " _
            & sToNtransform((2 + iNFromWhere) Mod 4) & " " & sToNtransform((3 + iNFromWhere) Mod 4) & """" & "]"
            ' The rebuilt tag reuses the same pieces and separators, so its length differs only
            ' when the hands did not split into four parts.
            If Len(fNormalizePBNdeal) <> 78 Then
                Debug.WriteLine("conversion error for deal. " & sDealInPBNLongForm)
                fNormalizePBNdeal = ""
                Exit Function
            End If
        End If
        Debug.WriteLineIf(bDBG, "fNormalizePBNdeal was ok")
        Exit Function
L0:
        MsgBox("input deal" & vbCrLf & ">>>" & sDealInPBNLongForm & "<<<" & vbCrLf & Err.Description, vbCritical, "Error in fNormalizePBNDeal")
    End Function

    ''' <summary>
    ''' Chooses the DLM or PBN writer: with bNormal by the option flags, otherwise by
    ''' sLocalExtension compared with sCOdlm and sCOpbn. Returns the writer's result, or False when
    ''' no format matched.
    ''' </summary>
    Public Function fSaveDealFile(sMyFile As String, bNormal As Boolean, sLocalExtension As String) As Boolean
        MsgBox("Not Used in SydeVik, perhaps can be deleted")
        'localExtension is sCOpbn  or sCOdlm    use those!!

        fSaveDealFile = False
        MsgBox("is this needed fSaveDealFile", , "check if code used")
        ' Any existing file is removed before a writer is chosen; both writers also delete it
        ' themselves.
        If IO.File.Exists(sMyFile) Then Kill(sMyFile)
        bOK = False
        If bNormal = True Then
            If boptDLMchecked = True Then
                ' DLM gets boards 1 to iDealCountInFileDLM with headline index 1; PBN gets index
                ' 3, which makes fSaveSimplePBN build score lines first.
                bOK = fSaveToDLM(sMyFile, 1, iDealCountInFileDLM, 1, 0)
            ElseIf boptPBNchecked = True Then
                bOK = fSaveSimplePBN(sMyFile, 3, 1)
            End If
        Else
            If sLocalExtension.Trim.ToLower = sCOdlm Then
                bOK = fSaveToDLM(sMyFile, 1, iDealCountInFileDLM, 1, 0)
            ElseIf sLocalExtension.Trim.ToLower = sCOpbn Then
                bOK = fSaveSimplePBN(sMyFile, 3, 1)
            Else
                MsgBox("Extension error " & vbCrLf & vbCrLf & sLocalExtension, vbCritical, "error")
            End If
        End If
        fSaveDealFile = bOK

    End Function

    ''' <summary>
    ''' Writes a DLM file with a fixed header, one Duplicates, Property and Board line for each
    ''' board from 1 to m99deals, and a fixed [STARTUP] section. Boards outside iFirstDeal to
    ''' iLastDeal get a placeholder deal, and the others are encoded from mCards through
    ''' fMakeBernasconiArray.
    ''' </summary>
    Public Function fSaveToDLM(sSaveFile As String, iFirstDeal As Integer, iLastDeal As Integer, iIndexToText As Integer, bdbg As Boolean) As Boolean
        Dim iWriteToFile As Integer, iLastDealBeingWritten As Integer
        Dim sDealNumber As String, sChecksum As String, sMoreStrings As String
        Dim sStringMain As String = ""
        Dim ii As Integer, kk As Integer, jj As Integer, uu As Integer, ww As Integer, zz As Integer
        Dim iSumToHex As Integer = 0, bDBGsavedlm As Boolean = bdbg
        On Error GoTo L5
        '
        If iLastDeal > m99deals Then iLastDealBeingWritten = m99deals Else iLastDealBeingWritten = iLastDeal
        iWriteToFile = FreeFile()
        If IO.File.Exists(sSaveFile) Then Kill(sSaveFile)
        FileOpen(iWriteToFile, sSaveFile, OpenMode.Output)
        PrintLine(iWriteToFile, "; These deals are converted from " & sFromProgram)
        PrintLine(iWriteToFile, "; and file name " & sReadFromFile & ".")
        PrintLine(iWriteToFile, "; Program copyright 2015; Sample Author, Sampletown.")
        PrintLine(iWriteToFile, "; Program version " & sVersion & ".")
        PrintLine(iWriteToFile, "; This file was written  " & Now & ".")
        PrintLine(iWriteToFile, "[DOCUMENT]")
        ' iIndexToText picks the headline: 4 and 13 both name the source file, and any value not
        ' listed gets the generic text.
        If iIndexToText = 0 Then
            PrintLine(iWriteToFile, "Headline=Truly random generated file")
        ElseIf iIndexToText = 1 Then
            PrintLine(iWriteToFile, "Headline=This is not a truly random file it has been selected manually")
        ElseIf iIndexToText = 2 Then
            PrintLine(iWriteToFile, "Headline=Converted from MagicC played on BridgeAreena inn Finland")
        ElseIf iIndexToText = 3 Then
            PrintLine(iWriteToFile, "Headline=this index is not supported")
        ElseIf iIndexToText = 4 Then
            PrintLine(iWriteToFile, "Headline=Original file: " & sReadFromFile)
        ElseIf iIndexToText = 13 Then
            PrintLine(iWriteToFile, "Headline=Original file: " & sReadFromFile)
        Else
            PrintLine(iWriteToFile, "Headline=no deal informnation available")
        End If
        ' The zeros and the paired ones cancel, so this is iFirstDeal Xor last Xor 1. For boards 1
        ' to 32 it is 1 Xor 32 Xor 1 = 32, and for 1 to 1 it is 1, padded to "01".
        iSumToHex = 0 Xor iFirstDeal Xor iLastDealBeingWritten Xor 1 Xor 1 Xor 1 Xor 0 Xor 0
        sChecksum = iSumToHex.ToString
        If sChecksum.Length = 1 Then sChecksum = "0" & sChecksum
        ' The constant conditions make the status always Show.
        If False Then
            PrintLine(iWriteToFile, "Status=Sealed")
        ElseIf True Then
            PrintLine(iWriteToFile, "Status=Show")
        ElseIf False Then
            PrintLine(iWriteToFile, "Status=Edit")
        End If
        PrintLine(iWriteToFile, "Duplicates=" & 1.ToString)
        PrintLine(iWriteToFile, "From board=" & iFirstDeal.ToString)
        PrintLine(iWriteToFile, "To board=" & iLastDealBeingWritten.ToString)
        PrintLine(iWriteToFile, "Dealing method=" & 1.ToString)
        PrintLine(iWriteToFile, "Next board to duplimate=" & 1.ToString)
        PrintLine(iWriteToFile, "PrintOuts=" & 0.ToString)
        PrintLine(iWriteToFile, "Crypto key=" & 0.ToString)
        PrintLine(iWriteToFile, "Checksum=" & sChecksum)

        Debug.WriteLineIf(bDBGsavedlm, "Start of fsavetodlm")
        Debug.WriteLineIf(bDBGsavedlm, "firstdeal " & iFirstDeal.ToString)
        Debug.WriteLineIf(bDBGsavedlm, "lastdeal " & iLastDeal.ToString)
        ' Every board slot up to m99deals is written, in range or not, so the file always has the
        ' same number of Board lines.
        For jj = 0 To m99deals - 1
            ' Pads board numbers 1 to 9 to two digits, so jj 0 gives "01".
            If jj <= 8 Then
                sDealNumber = 0 & (jj + 1).ToString
            Else
                sDealNumber = (jj + 1).ToString
            End If
            If (jj + 1) < iFirstDeal Or (jj + 1) > iLastDeal Then
                PrintLine(iWriteToFile, "Duplicates " & sDealNumber & "=0")
                PrintLine(iWriteToFile, "Property " & sDealNumber & "=1")
                ' The placeholder letters Xor to 14, because each six-letter run cancels and
                ' leaves b Xor l = 98 Xor 108. So 14 Xor the board number is the same checksum the
                ' encoded path computes. Decoded as in fReadSimpleDLM, the letters give North all
                ' spades, East all hearts, South all diamonds and West all clubs.
                sChecksum = (14 Xor (jj + 1)).ToString
                ' Pads the checksum to three digits, so 5 becomes "005" and 42 becomes "042".
                If sChecksum.Length = 1 Then sChecksum = "00" & sChecksum Else If sChecksum.Length = 2 Then sChecksum = "0" & sChecksum
                PrintLine(iWriteToFile, "Board " & sDealNumber & "=aaaaaabffffffkkkkkklpppppp" & sChecksum)
            Else
                ' Fills aBernasconiArray(1 to 52) with the owner 1 to 4 of each card of deal jj.
                bOK = fMakeBernasconiArray(jj, 0)
                sStringMain = ""
                For ii = 1 To 52
                    sStringMain &= Chr(65 + aBernasconiArray(ii))
                Next ii
                sMoreStrings = ""
                ' The checksum starts from the board number and folds in each letter code by Xor.
                iSumToHex = jj + 1
                ' Each pair of consecutive cards becomes one letter: 4 times (first owner - 1)
                ' plus (second owner - 1) plus 97, the inverse of the split in fReadSimpleDLM.
                ' Owners 2 and 3 give 4 + 2 + 97 = 103, the letter g.
                For kk = 1 To 26
                    uu = aBernasconiArray(2 * kk - 1)
                    ww = aBernasconiArray(2 * kk)
                    zz = 4 * (uu - 1) + (ww - 1) + 97
                    iSumToHex = iSumToHex Xor zz
                    sMoreStrings &= Chr(zz)
                Next kk
                sChecksum = iSumToHex.ToString
                If sChecksum.Length = 1 Then sChecksum = "00" & sChecksum Else If sChecksum.Length = 2 Then sChecksum = "0" & sChecksum
                PrintLine(iWriteToFile, "Duplicates " & sDealNumber & "=0")
                PrintLine(iWriteToFile, "Property " & sDealNumber & "=1")
                PrintLine(iWriteToFile, "Board " & sDealNumber & "=" & sMoreStrings & sChecksum)
            End If
        Next jj
        ' Fixed settings section written after all boards.
        PrintLine(iWriteToFile, "[STARTUP]")
        PrintLine(iWriteToFile, "Statistics=Yes")
        PrintLine(iWriteToFile, "SuppressDeals=No")
        PrintLine(iWriteToFile, "Add filename=Yes")
        PrintLine(iWriteToFile, "Makeable=0")
        PrintLine(iWriteToFile, "Reversed=0")
        PrintLine(iWriteToFile, "All copies=1")
        PrintLine(iWriteToFile, "Auto board=0")
        Debug.WriteLineIf(bDBGsavedlm, "before fileclose in fsavetodlm: " & sSaveFile)
        FileClose(iWriteToFile)
        Debug.WriteLineIf(bDBGsavedlm, "after write of dlm file")
        fSaveToDLM = True
        Debug.WriteLineIf(True, "successfully out of fSavetoDLM")
        Exit Function
L5:
        MsgBox("error in fsavetodlm" & vbCrLf & Err.Description, vbCritical, "Error")
        Debug.WriteLineIf(True, "error in fSavetoDLM")
        On Error Resume Next
        FileClose(iWriteToFile)

    End Function
    ''' <summary>
    ''' Writes every deal as a PBN game: fixed tags with "?" values, dealer and vulnerability from
    ''' the board number, and the North-first deal tag. Unless iIndextoText is 13, it also writes a
    ''' score table built by fMakeScoreString, and after an edit it appends one fixed extra deal.
    ''' </summary>
    Public Function fSaveSimplePBN(sSaveFile As String, iIndextoText As Integer, bDBG As Boolean) As Boolean
        'index to text is 13 when "saving result" and is 3 when saving joinfile.common
        fSaveSimplePBN = False
        On Error GoTo L3
        Dim iWriteToFile As Integer, sPersonAtCompass As String
        Dim iDealNumber As Integer, sLastErrorPoint As String = "before fMakeScoreString"
        Dim iDuplicate1 As Integer
        ' Fills sScStringpbn from the join file in the per-pair layout, which matches the
        ' ScoreTable columns written below; with 13 no score lines are printed, so none are built.
        If iIndextoText <> 13 Then bOK = fMakeScoreString(0, 1)
        sLastErrorPoint = "before freefile, file: " & sSaveFile
        iWriteToFile = FreeFile()
        If IO.File.Exists(sSaveFile) Then Kill(sSaveFile)
        FileOpen(iWriteToFile, sSaveFile, OpenMode.Output)
        sLastErrorPoint = "after file open: " & sSaveFile
        PrintLine(iWriteToFile, "% PBN2.1")
        PrintLine(iWriteToFile, "% EXPORT")
        If iIndextoText = 3 Then
            PrintLine(iWriteToFile, "% These deals were played some time at BridgeAreena in Finland")
        ElseIf iIndextoText = 13 Then
            PrintLine(iWriteToFile, "% These deals are converted from " & sFromProgram)
            PrintLine(iWriteToFile, "% and file name " & sReadFromFile & ".")
            PrintLine(iWriteToFile, "% Program copyright 2015; Sample Author, Sampletown.")
            PrintLine(iWriteToFile, "% Program version " & sVersion & ".")
            PrintLine(iWriteToFile, "% This file was written  " & Now & ".")

        End If
        sLastErrorPoint = "after first prints: " & sSaveFile


        Dim iKounter As Integer

        sLastErrorPoint = "inputdata read from: " & sReadFromFile

        ' After an edit, the extra deal goes to index iDealCountInFile, one past the last deal
        ' read, and is counted in iKounter.
        If bAtLeastOneDealEditedInThisFile = True Then
            Debug.WriteLineIf(bDBG, "bAtLeastOneDealEditedInThisFile " & bAtLeastOneDealEditedInThisFile.ToString)
            PrintLine(iWriteToFile, "% This is not a truly random file it has been")
            PrintLine(iWriteToFile, "% edited manually by " & My.Computer.Name)
            PrintLine(iWriteToFile, "% " & My.Application.Info.Title)
            ' ReDim Preserve can only change the last dimension, which here is the deal index, so
            ' one extra deal slot is added for the fixed deal, which is written after the others.
            ReDim Preserve mCards(3, 3, iDealCountInFile)
            bOK = fSetLastDealToSpecific(iDealCountInFile)
            ' Must run after the fixed deal is set, because the tag is built from mCards.
            bOK = fMakeAllPBNformattedData(iDealCountInFile)
            iKounter = iDealCountInFile + 1
        Else
            Debug.WriteLineIf(bDBG, "bAtLeastOneDealEditedInThisFile " & bAtLeastOneDealEditedInThisFile.ToString)
            iKounter = iDealCountInFile
        End If
        Debug.WriteLineIf(bDBG, "before deal loop: " & iDealCountInFile.ToString)

        sLastErrorPoint = "before deal loop: " & iDealCountInFile.ToString
        Debug.WriteLineIf(True, "mcards dimension " & mCards.GetUpperBound(2).ToString & " fSaveSimplePBN")
        For iDealNumber = 0 To iKounter - 1
            PrintLine(iWriteToFile, "{Control " & (iDealNumber + 1).ToString & "}")
            PrintLine(iWriteToFile, "[Event " & """" & "?" & """" & "]")
            PrintLine(iWriteToFile, "[Site " & """" & "?" & """" & "]")
            PrintLine(iWriteToFile, "[Date " & """" & "?" & """" & "]")
            PrintLine(iWriteToFile, "[Board " & """" & (iDealNumber + 1).ToString & """" & "]")
            PrintLine(iWriteToFile, "[West " & """" & "?" & """" & "]")
            PrintLine(iWriteToFile, "[North " & """" & "?" & """" & "]")
            PrintLine(iWriteToFile, "[East " & """" & "?" & """" & "]")
            PrintLine(iWriteToFile, "[South " & """" & "?" & """" & "]")
            Debug.WriteLineIf(bDBG, "before sDealerArray")
            sLastErrorPoint = "before sDealerArray, loopindex: " & iDealNumber.ToString
            ' The dealer cycles with the board: index 0 takes the first entry of sDealerArray, and
            ' index 4 takes it again.
            sPersonAtCompass = sDealerArray(iDealNumber Mod 4).Substring(0, 1)
            PrintLine(iWriteToFile, "[Dealer " & """" & sPersonAtCompass & """" & "]")
            Debug.WriteLineIf(bDBG, "before svulnerable")
            ' The index repeats every 16 boards. Boards 1 to 4 give 0 to 3, board 5 (index 4)
            ' gives (1 + 4) Mod 4 = 1, board 9 gives (2 + 8) Mod 4 = 2, and board 17 gives 0 like
            ' board 1.
            PrintLine(iWriteToFile, "[Vulnerable " & """" & sVulnerable(((iDealNumber \ 4) + (iDealNumber Mod 16)) Mod 4) & """" & "]")
            sPersonAtCompass &= ":"
            Debug.WriteLineIf(bDBG, "before rotate")
            sLastErrorPoint = "before rotate"
            ' Always prints the North-first tag, whatever the Dealer line above says; the
            ' dealer-first form in sDealInPBNformatSTD is not used here.
            PrintLine(iWriteToFile, sDealInPBNformat(iDealNumber))

            PrintLine(iWriteToFile, "[Scoring " & """" & "?" & """" & "]")
            PrintLine(iWriteToFile, "[Declarer " & """" & "?" & """" & "]")
            PrintLine(iWriteToFile, "[Contract " & """" & "?" & """" & "]")
            PrintLine(iWriteToFile, "[Result " & """" & "?" & """" & "]")
            PrintLine(iWriteToFile, "[Score " & """" & "?" & """" & "]")
            sLastErrorPoint = "after score"
            If iIndextoText <> 13 Then
                If False Then
                    PrintLine(iWriteToFile, "[ScoreTable " & """" & "Score_NS\4R;Score_EW\5R;MP_NS\3R;MP_EW\3R];Multiplicity\2R" & """" & "]")
                Else
                    PrintLine(iWriteToFile, "[ScoreTable " & """" & "PairId_NS\2R;PairId_EW\2R;Score_NS\4R;Score_EW\4R;MP_NS\2R;MP_EW\2R" & """" & "]")
                End If
                '
                sLastErrorPoint = "before loop"
                ' Prints the non-empty score lines of this deal; sScStringpbn must have a row for
                ' every deal written, or the index error goes to the handler.
                For iDuplicate1 = 0 To sScStringpbn.GetUpperBound(1)
                    If sScStringpbn(iDealNumber, iDuplicate1) <> "" Then PrintLine(iWriteToFile, sScStringpbn(iDealNumber, iDuplicate1))
                Next
            End If
            sLastErrorPoint = "after loop"
            ' A blank line follows every deal read from the file, the last included; the fixed
            ' deal added after an edit gets none.
            If iDealNumber <> iDealCountInFile Then PrintLine(iWriteToFile, "")
        Next iDealNumber
        Debug.WriteLineIf(bDBG, "before fileclose in fsavetopbn: " & sSaveFile)
        FileClose(iWriteToFile)
        fSaveSimplePBN = True
        Debug.WriteLineIf(True, "before fileclose in fSaveSimplePBN: " & sSaveFile & " write was ok")
        Exit Function

L3:
        MsgBox("Error in fSaveSimplePBN" & vbCrLf & Err.Description & vbCrLf & vbCrLf & sLastErrorPoint, vbCritical, "add more errorplaces Now")
        Debug.WriteLineIf(True, "Error in fSaveSimplePBN")
        On Error Resume Next
        ' Closes the file if the error left it open.
        FileClose(iWriteToFile)
        fSaveSimplePBN = False

    End Function

    ''' <summary>
    ''' Copies the 4 by 4 hand/suit strings of sCard into deal kD of both mCards and mCardsStatic;
    ''' sTestString only collects them for the debug line.
    ''' </summary>
    Public Function fMakeCardArray(kD As Integer, bDBG As Boolean) As Boolean

        MsgBox("is this needed for sydevik", , "fMakeCardArray")
        fMakeCardArray = False
        On Error GoTo L0
        Dim ii As Integer, jj As Integer, sTestString As String = ""
        For ii = 0 To 3
            For jj = 0 To 3
                mCards(ii, jj, kD) = sCard(ii, jj)
                mCardsStatic(ii, jj, kD) = sCard(ii, jj)
                sTestString &= sCard(ii, jj)
            Next jj
        Next ii
        Debug.WriteLineIf(bDBG, sTestString & " in fmakecardarray")
        Debug.WriteLineIf(True, "mcards dimension " & mCards.GetUpperBound(2).ToString & " fMakeCardArray")
        Return True
L0:
        MsgBox("Error in fmakecardarray" & vbCrLf & kD & vbCrLf & ii & vbCrLf & jj, vbCritical, "error")
        Return False

    End Function

    ''' <summary>
    ''' Turns deal iCurrentDealBA of mCards into aBernasconiArray, the owner of each card by suit
    ''' and rank, which fSaveToDLM then packs two cards to a letter.
    ''' </summary>
    Public Function fMakeBernasconiArray(iCurrentDealBA As Integer, bdbg As Boolean) As Boolean

        Dim kk As Integer, ii As Integer, iThisLength As Integer, jj As Integer, iPositionNo As Integer, sPrintToUser As String, CardOnWork As String
        On Error GoTo L0
        ' Clears every slot first, so cards missing from the deal leave 0 rather than a value from
        ' an earlier deal.
        For kk = 0 To 52
            aBernasconiArray(kk) = 0
        Next kk

        Debug.WriteLineIf(True, "mcards dimension " & mCards.GetUpperBound(2).ToString & " fMakeBernasconiArray start")

        sPrintToUser = ""
        For ii = 0 To 3
            For jj = 0 To 3
                sPrintToUser = ii.ToString & " " & jj.ToString & " "
                iThisLength = mCards(ii, jj, iCurrentDealBA).Length
                If iThisLength >= 1 Then
                    For kk = 0 To iThisLength - 1
                        sPrintToUser &= iThisLength.ToString & " " & kk.ToString
                        CardOnWork = mCards(ii, jj, iCurrentDealBA).Substring(kk, 1)
                        ' The rank's position 1 to 13 in BerIndex, plus 13 per suit, gives the
                        ' slot. For hearts (jj 1), the third rank held by East (ii 1) puts 2 into
                        ' slot 16.
                        iPositionNo = InStr(BerIndex, CardOnWork)
                        aBernasconiArray(iPositionNo + 13 * jj) = ii + 1
                    Next kk
                Else
                End If
            Next jj
        Next ii

        fMakeBernasconiArray = True
        Debug.WriteLineIf(True, "mcards dimension " & mCards.GetUpperBound(2).ToString & " fMakeBernasconiArray end")
        Exit Function

L0:
        MsgBox("error in fmake bernasconi" & vbCrLf & Err.Description, vbCritical, "Error" & vbCrLf & sPrintToUser)
        Debug.WriteLineIf(True, "error in fMakeBernasconiArray " & sPrintToUser)
        Exit Function

    End Function

    ''' <summary>
    ''' Loads one deal from mCardsStatic, turns the four hands by a step chosen from the deal number
    ''' and writes the result into mCards, so repeated calls always start from the cards as read.
    ''' </summary>
    Public Function fRotateMcards(iDealNumberL As Integer, bDBGlo As Boolean, sFrom As String) As Boolean

        Dim kk As Integer, ii As Integer, jj As Integer, sPrintToUser As String
        Dim sTemporaryTransform(0 To 3, 0 To 3) As String
        Dim sSpaceJustInCase(3) As String, iTypeOFsChange As Integer

        fRotateMcards = False
        On Error GoTo L0

        ' For this caller the passed number is raised by one and used as the array index itself;
        ' for other callers it is taken as a 1-based board, and the index one below it is used.
        If sFrom = "fSaveSimplePBN" Then iDealNumberL += 1


        Debug.WriteLineIf(bDBGlo, "read to temporary " & iDealNumberL.ToString)

        sPrintToUser = " deal number " & iDealNumberL.ToString & "  " & sFrom

        For ii = 0 To 3        'ii = nesw
            For jj = 0 To 3    'jj = spades, h d c
                If sFrom = "fSaveSimplePBN" Then
                    sTemporaryTransform(ii, jj) = mCardsStatic(ii, jj, iDealNumberL)
                Else
                    sTemporaryTransform(ii, jj) = mCardsStatic(ii, jj, iDealNumberL - 1)
                End If
            Next jj
        Next ii
        sPrintToUser = "first temporary ok"

        Debug.WriteLineIf(bDBGlo, "read to temporary ok")

        ' (3 + n) Mod 4 gives 0 for n 1 (no change), then 1 for n 2, 2 for n 3 and 3 for n 4,
        ' repeating every four.
        iTypeOFsChange = (1 + 2 + iDealNumberL) Mod 4


        If iTypeOFsChange = 0 Then
            'nothing happens here, it is the original data anyway
            sPrintToUser = " Modulus 0  deal number: " & iDealNumberL.ToString
            Debug.WriteLineIf(bDBGlo, iDealNumberL.ToString & " no rotation")
        ElseIf iTypeOFsChange = 3 Then
            sPrintToUser = " Modulus 3  deal number: " & iDealNumberL.ToString
            Debug.WriteLineIf(bDBGlo, iDealNumberL.ToString & " rotate one step clockwise")
            ' Each hand takes the cards of the hand before it: North gets West's, East gets
            ' North's, and so on.
            For ii = 0 To 3
                sSpaceJustInCase(ii) = sTemporaryTransform(0, ii)
                sTemporaryTransform(0, ii) = sTemporaryTransform(3, ii)
                sTemporaryTransform(3, ii) = sTemporaryTransform(2, ii)
                sTemporaryTransform(2, ii) = sTemporaryTransform(1, ii)
                sTemporaryTransform(1, ii) = sSpaceJustInCase(ii)
            Next ii
        ElseIf iTypeOFsChange = 2 Then
            sPrintToUser = " Modulus 2  deal number: " & iDealNumberL.ToString
            Debug.WriteLineIf(bDBGlo, iDealNumberL.ToString & " switch e<>w and n<>s")
            ' Swaps North with South and East with West.
            For ii = 0 To 3
                sSpaceJustInCase(ii) = sTemporaryTransform(1, ii)
                sTemporaryTransform(1, ii) = sTemporaryTransform(3, ii)
                sTemporaryTransform(3, ii) = sSpaceJustInCase(ii)
                sSpaceJustInCase(ii) = sTemporaryTransform(0, ii)
                sTemporaryTransform(0, ii) = sTemporaryTransform(2, ii)
                sTemporaryTransform(2, ii) = sSpaceJustInCase(ii)
            Next ii
        ElseIf iTypeOFsChange = 1 Then
            sPrintToUser = " Modulus 0  deal number: " & iDealNumberL.ToString
            Debug.WriteLineIf(bDBGlo, iDealNumberL.ToString & " rotate one step counterclockwise")
            ' Each hand takes the cards of the hand after it: North gets East's, and West gets
            ' North's.
            For ii = 0 To 3
                sSpaceJustInCase(ii) = sTemporaryTransform(0, ii)
                sTemporaryTransform(0, ii) = sTemporaryTransform(1, ii)
                sTemporaryTransform(1, ii) = sTemporaryTransform(2, ii)
                sTemporaryTransform(2, ii) = sTemporaryTransform(3, ii)
                sTemporaryTransform(3, ii) = sSpaceJustInCase(ii)
            Next ii
        End If

        sPrintToUser = " before switch back, deal number: " & iDealNumberL.ToString
        ' Only mCards is written, so mCardsStatic keeps the unrotated deal.
        For ii = 0 To 3        'ii = nesw
            For jj = 0 To 3    'jj = spades, h d c
                If sFrom = "fSaveSimplePBN" Then
                    mCards(ii, jj, iDealNumberL) = sTemporaryTransform(ii, jj)
                Else
                    mCards(ii, jj, iDealNumberL - 1) = sTemporaryTransform(ii, jj)
                End If
            Next jj
        Next ii

        Return True


L0:
        MsgBox("error in rotate" & vbCrLf & Err.Description & vbCrLf & sPrintToUser, vbCritical, "error")
        Debug.WriteLineIf(True, "error in fRotateMcards")
        Exit Function

    End Function

    ''' <summary>
    ''' Writes a fixed deal into mCards at iDealToSet, leaving mCardsStatic untouched. Each hand
    ''' holds 13 cards (North 8+5, East 2+2+9, South 2+6+5, West 1+4+8), each suit's four strings
    ''' hold all 13 ranks once, and voids are empty strings.
    ''' </summary>
    Public Function fSetLastDealToSpecific(iDealToSet As Integer) As Boolean

        fSetLastDealToSpecific = False
        mCards(0, 0, iDealToSet) = "AKQ87432"
        mCards(0, 1, iDealToSet) = "KQJ76"
        mCards(0, 2, iDealToSet) = ""
        mCards(0, 3, iDealToSet) = ""

        mCards(1, 0, iDealToSet) = "J9"
        mCards(1, 1, iDealToSet) = "T8"
        mCards(1, 2, iDealToSet) = "T98765432"
        mCards(1, 3, iDealToSet) = ""

        mCards(2, 0, iDealToSet) = "65"
        mCards(2, 1, iDealToSet) = "A95432"
        mCards(2, 2, iDealToSet) = ""
        mCards(2, 3, iDealToSet) = "AKQJT"

        mCards(3, 0, iDealToSet) = "T"
        mCards(3, 1, iDealToSet) = ""
        mCards(3, 2, iDealToSet) = "AKQJ"
        mCards(3, 3, iDealToSet) = "98765432"

        fSetLastDealToSpecific = True
    End Function

    ''' <summary>
    ''' Reads sJoinFile, one line per deal with the results after a | separator, and groups equal
    ''' results. It gives each group matchpoints and writes printable score lines into sScStringpbn,
    ''' one row per deal. bUseMultilicity chooses one line per group with its count; otherwise there
    ''' is one line per result with pair numbers.
    ''' </summary>
    Public Function fMakeScoreString(bUseMultilicity As Boolean, bDBGlo As Boolean) As Boolean
        MsgBox("where is this in use", , "can fMakeScoreString be deleted")
        fMakeScoreString = False
        On Error GoTo L0
        Dim ii As Integer, mmResult As Integer, nnDeal As Integer, jj As Integer, kk As Integer, ll As Boolean, iFileNumber As Integer
        Dim iInsert1 As Integer, iInsert2 As Integer
        Dim sResultstringINmain As String, sInsert1 As String, sInsert2 As String, sInsert3 As String, sInsert4 As String
        Dim sInsert5 As String, sInsert6 As String, sInsert7 As String, sTempo() As String, sSplitTemp() As String, sTopScoreString As String, iArray1(,) As Integer, iArray2(,) As Integer
        Dim iArray3(,) As Integer, iArray4(,) As Integer, sArrayKnots1(,) As String, sArrayKnots2(,) As String
        Dim iLengthOfThatFile As Long, sLastErrorPoint As String, sTopScore() As Integer
        Dim sResString() As String
        sLastErrorPoint = "simplest way to read again"
        ' Reads the whole file into a pre-sized string, as the readers do.
        iLengthOfThatFile = FileLen(sJoinFile)
        sTopScoreString = Space(iLengthOfThatFile)
        iFileNumber = FreeFile()
        FileOpen(iFileNumber, sJoinFile, OpenMode.Binary, OpenAccess.Read)
        FileGet(iFileNumber, sTopScoreString)
        FileClose(iFileNumber)

        sLastErrorPoint = "split in deal and result"

        ' Line breaks at the end of the file are dropped first, so no empty last line is taken
        ' for a deal.
        sTempo = Split(sTopScoreString.TrimEnd(vbCr, vbLf), vbCrLf)
        nnDeal = sTempo.GetUpperBound(0)
        ReDim sResString(0 To nnDeal)
        '
        sLastErrorPoint = "take away extra spaces in string"
        '

        For ii = 0 To nnDeal
            ' Every line must contain a "|", or reading the second field raises an error.
            sSplitTemp = Split(sTempo(ii), "|")
            sResString(ii) = sSplitTemp(1)
            sResString(ii) = Replace(sResString(ii), vbTab, " ")
            ' Replacing runs from 10 spaces down to 1 collapses most runs to one space; for
            ' example, 11 spaces become 2 after the first pass and 1 at the pass for 2.
            For kk = 10 To 1 Step -1
                sResString(ii) = Replace(sResString(ii), Space(kk), " ")
            Next kk
        Next
        '
        sLastErrorPoint = "split into separate results"
        '
        sTempo = Split(sResString(1), " ")
        mmResult = sTempo.GetUpperBound(0)
        ReDim sArrayKnots1(0 To nnDeal, 0 To mmResult), sArrayKnots2(0 To nnDeal, 0 To mmResult)
        ReDim iArray1(0 To nnDeal, 0 To mmResult), iArray2(0 To nnDeal, 0 To mmResult)
        ' sScStringpbn is the shared output that fSaveSimplePBN reads, with one column per result.
        ReDim sScStringpbn(0 To nnDeal, 0 To mmResult), iArray3(0 To nnDeal, 0 To mmResult)
        ReDim iArray4(0 To nnDeal, 0 To mmResult), sTopScore(0 To nnDeal)
        sLastErrorPoint = "make multiplity kkDeals: " & nnDeal.ToString & "  mmResults: " & mmResult.ToString
        For ii = 0 To nnDeal
            sTempo = Split(sResString(ii), " ")
            For jj = 0 To mmResult

                sArrayKnots1(ii, jj) = sTempo(jj).Trim
                iArray1(ii, jj) = 0
                iArray2(ii, jj) = 0
                sArrayKnots2(ii, jj) = ""
            Next jj
        Next ii

        '
        sLastErrorPoint = "calculate multiplicity"
        '
        For ii = 0 To nnDeal
            ' Counts runs of equal neighbouring results, walking from the end: each run's count
            ' ends up on its first element, and the rest of the run gets 0. For results b, b, c
            ' the counts become 2, 0, 1.
            iArray1(ii, mmResult) = 1
            For jj = (mmResult - 1) To 1 Step -1
                If sArrayKnots1(ii, jj) <> sArrayKnots1(ii, (jj - 1)) Then
                    If iArray1(ii, jj) = 0 Then iArray1(ii, jj) = 1
                ElseIf sArrayKnots1(ii, jj) = sArrayKnots1(ii, (-1 + jj)) And sArrayKnots1(ii, jj) <> sArrayKnots1(ii, (1 + jj)) Then
                    iArray1(ii, jj - 1) = 2
                    iArray1(ii, jj) = 0
                ElseIf sArrayKnots1(ii, jj) = sArrayKnots1(ii, (jj - 1)) Then
                    iArray1(ii, jj - 1) = 1 + iArray1(ii, jj)
                    iArray1(ii, jj) = 0
                Else
                End If
            Next
        Next ii

        '

        sLastErrorPoint = "delete zero multiplicy"

        ' Packs the non-zero counts and their results to the high end of iArray2 and sArrayKnots2,
        ' keeping their order: 2, 0, 1 for b, b, c becomes 0, 2, 1 with results "", b, c.
        For ii = 0 To nnDeal
            kk = mmResult

            For jj = mmResult To 0 Step -1
                If iArray1(ii, jj) > 0 Then
                    iArray2(ii, kk) = iArray1(ii, jj)
                    sArrayKnots2(ii, kk) = sArrayKnots1(ii, jj)
                    kk -= 1
                End If
            Next jj
        Next ii

        sLastErrorPoint = "calculate mpscores amd topscore"

        ' Walking from the last group, each group's matchpoints are its count plus the previous
        ' group's count and matchpoints: two for each result in later groups, one for each other
        ' result in its own group. For "", b twice, c once, c gets 1 + 1 - 2 = 0 and b gets 2 + 1
        ' + 0 = 3; empty slots get -9999.
        For ii = 0 To nnDeal
            iInsert1 = -2
            iInsert2 = 1
            kk = 0
            For jj = mmResult To 0 Step -1
                If iArray2(ii, jj) = 0 Then
                    iArray3(ii, jj) = -9999
                Else
                    iArray3(ii, jj) = iArray2(ii, jj) + iInsert2 + iInsert1
                    iInsert1 = iArray3(ii, jj)
                    iInsert2 = iArray2(ii, jj)
                    kk = kk + iArray2(ii, jj)

                End If
            Next jj
            ' The top is two per other result, so 3 results give 4; b's opposite side then gets 4
            ' - 3 = 1, and c's gets 4.
            sTopScore(ii) = 2 * (kk - 1)

        Next ii

        For jj = 0 To mmResult
            Debug.WriteLineIf(bDBGlo, "fourth nn: " & jj.ToString & "  mult: " & iArray2(0, jj).ToString & "<<>>" & iArray3(0, jj) & "<<>>" & sTopScore(0).ToString)
        Next jj
        If bUseMultilicity Then
            sLastErrorPoint = "make to string"
            ' Writes one line per group: the score right-aligned in 4 characters in the positive
            ' column or, negated, in the negative column, then matchpoints and opposite
            ' matchpoints in 3 each and the count in 2. These widths match the ScoreTable list
            ' with Multiplicity, which fSaveSimplePBN has switched off.
            For ii = 0 To nnDeal
                For jj = 0 To mmResult
                    sInsert1 = "    "
                    sInsert2 = "    "
                    sInsert3 = "   "
                    sInsert4 = "   "
                    sInsert5 = "  "
                    If iArray3(ii, jj) = -9999 Then
                        sScStringpbn(ii, jj) = ""

                    Else
                        If CInt(sArrayKnots2(ii, jj)) >= 0 Then
                            sInsert1 &= sArrayKnots2(ii, jj)
                            sInsert1 = sInsert1.Substring(sInsert1.Length - 4, 4)
                        Else
                            kk = -CInt(sArrayKnots2(ii, jj))
                            sInsert2 &= kk.ToString
                            sInsert2 = sInsert2.Substring(sInsert2.Length - 4, 4)
                        End If
                        sInsert3 &= iArray3(ii, jj).ToString
                        sInsert3 = sInsert3.Substring(sInsert3.Length - 3, 3)
                        kk = sTopScore(ii) - iArray3(ii, jj)
                        sInsert4 &= kk.ToString
                        sInsert4 = sInsert4.Substring(sInsert4.Length - 3, 3)
                        sInsert5 &= iArray2(ii, jj).ToString
                        sInsert5 = sInsert5.Substring(sInsert5.Length - 2, 2)
                    End If
                    sScStringpbn(ii, jj) = sInsert1 & sInsert2 & sInsert3 & sInsert4 & sInsert5
                    ' An empty group leaves only the 4+4+3+3+2 = 16 default spaces, and removing
                    ' them gives an empty string.
                    sScStringpbn(ii, jj) = Replace(sScStringpbn(ii, jj), Space(16), "")
                Next jj
            Next ii

        Else
            sLastErrorPoint = "topscore no multiple"
            ' Recomputes the same top as above from the packed counts.
            For ii = 0 To nnDeal
                kk = 0
                For jj = mmResult To 0 Step -1
                    kk = kk + iArray2(ii, jj)
                Next
                sTopScore(ii) = 2 * (kk - 1)
            Next ii
            ' Finds each original result's matchpoints by locating its group in sArrayKnots2,
            ' scanning from the end.
            For ii = 0 To nnDeal
                For jj = mmResult To 0 Step -1
                    ll = False
                    sResultstringINmain = (sArrayKnots1(ii, jj))
                    '
                    If ll = False Then
                        For kk = mmResult To 0 Step -1
                            If sResultstringINmain = sArrayKnots2(ii, kk) Then
                                iArray4(ii, jj) = iArray3(ii, kk)
                                ll = True
                                Exit For
                            End If
                        Next kk
                    End If
                Next jj

            Next ii
            sLastErrorPoint = "make to string no multiple"
            For ii = 0 To nnDeal
                For jj = 0 To mmResult
                    Debug.WriteLineIf(bDBGlo And ii = 0, ">>" & sArrayKnots1(0, jj) & "<<>>" & iArray4(0, jj) & "<<")
                Next jj
            Next ii
            For ii = 0 To nnDeal
                For jj = 0 To mmResult
                    If iArray4(ii, jj) <> -9999 Then
                        ' Pair numbers come from the column: column 0 gives 10 and 81, column 1
                        ' gives 11 and 80.
                        sInsert1 = (10 + jj).ToString
                        sInsert2 = (81 - jj).ToString
                        sInsert3 = "     "
                        sInsert4 = "     "
                        sInsert5 = "    "
                        sInsert6 = "    "
                        sInsert7 = "   "
                        ' A zero or positive score fills the NS column and puts - in the EW
                        ' column; a negative one is written without its sign in the EW column.
                        If CInt(sArrayKnots1(ii, jj)) >= 0 Then
                            sInsert3 &= sArrayKnots1(ii, jj)
                            sInsert3 = sInsert3.Substring(sInsert3.Length - 4, 4)
                            sInsert4 = "   -"
                        Else
                            kk = -CInt(sArrayKnots1(ii, jj))
                            sInsert4 &= kk.ToString
                            sInsert4 = sInsert4.Substring(sInsert4.Length - 4, 4)
                            sInsert3 = "   -"
                        End If
                        sInsert5 &= iArray4(ii, jj).ToString
                        ' Matchpoints and the opposite value keep only their last two characters.
                        sInsert5 = sInsert5.Substring(sInsert5.Length - 2, 2)
                        kk = sTopScore(ii) - iArray4(ii, jj)
                        sInsert6 &= kk.ToString
                        sInsert6 = sInsert6.Substring(sInsert6.Length - 2, 2)
                        sScStringpbn(ii, jj) = sInsert1 & " " & sInsert2 & " " & sInsert3 & " " & sInsert4 & " " & sInsert5 & " " & sInsert6
                        sScStringpbn(ii, jj) = Replace(sScStringpbn(ii, jj), Space(21), "")
                    Else
                        sScStringpbn(ii, jj) = ""
                    End If
                Next jj
            Next ii
            For jj = 0 To mmResult
                Debug.WriteLineIf(bDBGlo, "fifth nn: " & jj.ToString & " res: " & sArrayKnots1(0, jj) & "<<>>" & iArray4(0, jj) & "<<>>" & sTopScore(0).ToString)
            Next jj
        End If


        For jj = 0 To mmResult
            Debug.WriteLineIf(bDBGlo, "sixth deal nn: " & jj.ToString & ">>" & sScStringpbn(0, jj) & "<<")
        Next jj

        fMakeScoreString = True
        Exit Function
L0:
        '

        MsgBox("Error in fMakeScoreString" & vbCrLf & Err.Description & vbCrLf & "correct upto  " & sLastErrorPoint & vbCrLf & "ii: " & ii.ToString & "  nn: " & jj.ToString & "  pp: " & kk.ToString, vbCritical, "add more errorplaces")
        '
        On Error Resume Next
        ' Closes the join file if the error came while reading it.
        FileClose(iFileNumber)
        Exit Function

    End Function
    ''' <summary>
    ''' Parses one deal into mCards and mCardsStatic at iDealNu: hands are split on spaces in N, E,
    ''' S, W order and suits on dots. With bNodealerInfo the argument is the bare hand list.
    ''' Otherwise it is a 78-character tag whose seat letter must be N, or the function returns
    ''' False without writing.
    ''' </summary>
    Public Function fMake_mCard_array(sPBNdealWithDealer As String, iDealNu As Integer, bNodealerInfo As Boolean, bDBG As Boolean) As Boolean
        fMake_mCard_array = False
        Dim sDealString As String, sDealerInfo As String
        If bNodealerInfo = True Then
            sDealString = sPBNdealWithDealer
            sDealerInfo = "N"
        Else
            sDealerInfo = sPBNdealWithDealer.Substring(7, 1)
            sDealString = sPBNdealWithDealer.Substring(9, 67)
        End If
        If sDealerInfo <> "N" Then Exit Function
        Dim sAllparts() As String, sFourparts() As String, ii As Integer, jj As Integer
        sAllparts = Split(sDealString, " ")
        For ii = 0 To sAllparts.GetUpperBound(0)
            ' A void is an empty part between dots, so "AKQ.JT9..8765432" gives spades AKQ, hearts
            ' JT9, no diamonds and clubs 8765432.
            sFourparts = Split(sAllparts(ii), ".")
            For jj = 0 To sFourparts.GetUpperBound(0)
                mCards(ii, jj, iDealNu) = sFourparts(jj)
                mCardsStatic(ii, jj, iDealNu) = sFourparts(jj)
            Next jj
        Next ii
        Debug.WriteLineIf(True, "mcards dimension " & mCards.GetUpperBound(2).ToString & " fMake_mCardArray")
        fMake_mCard_array = True
    End Function

    ''' <summary>
    ''' Builds both deal tags for deal iIndex2DealdataMAP from mCards: the North-first tag in
    ''' sDealInPBNformat and the dealer-first tag in sDealInPBNformatSTD.
    ''' </summary>
    Public Function fMakeAllPBNformattedData(iIndex2DealdataMAP As Integer) As Boolean
        fMakeAllPBNformattedData = False
        On Error GoTo L0
        iUBh = 3
        jUBs = 3
        Dim ii As Integer, jj As Integer, sStringToWatch As String = ""

        ' This first pass only builds a string for the debug line.
        For ii = 0 To iUBh
            For jj = 0 To jUBs
                sStringToWatch &= mCards(ii, jj, iIndex2DealdataMAP) & " "
            Next jj
        Next ii

        sStringToWatch = sStringToWatch.Trim
        Debug.WriteLineIf(True, "         " & sStringToWatch & " fMakeAllPBNformattedData mcards")
        sStringToWatch = ""
        For ii = 0 To iUBh
            For jj = 0 To (jUBs - 1)
                sStringToWatch &= mCards(ii, jj, iIndex2DealdataMAP) & "."
            Next jj
            ' After the inner loop jj holds jUBs, so this appends the clubs string followed by the
            ' space between hands.
            sStringToWatch &= mCards(ii, jj, iIndex2DealdataMAP) & " "
        Next ii
        sStringToWatch = sStringToWatch.Trim
        sDealInPBNformat(iIndex2DealdataMAP) = sDealTag & """" & "N:" & sStringToWatch & """" & "]"
        Debug.WriteLineIf(True, sDealInPBNformat(iIndex2DealdataMAP) & " fMakeAllPBNformattedData input ")
        sStringToWatch = ""
        For ii = 0 To 3
            For jj = 0 To (jUBs - 1)
                ' Hands start at index deal Mod 4, so deal 1 lists E, S, W, N.
                sStringToWatch &= mCards((ii + iIndex2DealdataMAP) Mod 4, jj, iIndex2DealdataMAP) & "."
            Next jj
            sStringToWatch &= mCards((ii + iIndex2DealdataMAP) Mod 4, jj, iIndex2DealdataMAP) & " "
        Next ii
        sStringToWatch = sStringToWatch.Trim
        ' The seat letter follows the same index: deal 0 gives N, deal 1 gives E, and deal 4 gives
        ' N again.
        Dim sStringString As String = myHands.Substring(iIndex2DealdataMAP Mod 4, 1)
        sDealInPBNformatSTD(iIndex2DealdataMAP) = sDealTag & """" & sStringString & ":" & sStringToWatch & """" & "]"
        Debug.WriteLineIf(True, sDealInPBNformatSTD(iIndex2DealdataMAP) & " fMakeAllPBNformattedData input STD")
        fMakeAllPBNformattedData = True
        Debug.WriteLineIf(True, "mcards dimension " & mCards.GetUpperBound(2).ToString & " fMakeAllPBNformattedData")
        Exit Function
L0:
        MsgBox("error in fMakeAllPBNformattedData" & vbCrLf & Err.Description, , "error")
        Exit Function

    End Function

End Module
