''' <summary>
''' Converts bridge deal files by extension. The entry routine names the outputs beside the input,
''' reads a PPL, PBN, DLM, LIN or TXT file into module-wide arrays, then writes the other formats
''' (or a chosen list). A PPL file is two header bytes followed by one fixed 772-byte record per
''' deal. Reading decodes each record's 32 card bytes into a PBN-style hand string and takes the
''' dealer and vulnerability from the record. Saving re-encodes each PBN hand into those bytes and
''' writes a full record with fixed filler and a quoted comment. All state lives in public fields,
''' so on the PPL path fReSetArrays sizes the arrays before fParseBaron fills them, and fSetUP fills
''' the lookup tables before any decoding.
''' </summary>
Public Module baron
    Public iDealCountInFile As Integer, sFromProgram As String, sReadFromFile As String
    Public Const iiStructure = &H304  'Length structure and which deal
    ''' <summary>
    ''' Record layout as offsets into one 772-byte deal record: 0 quoted deal name (10 bytes), 10
    ''' quoted file description (35), 46 card bytes (32), 78 dealer index, 79 vulnerability index,
    ''' 80 zeroed area (38), 118 area of 53s (52), 170 six filler bytes, 176 spaces (56), 232 quoted
    ''' comment (540), ending exactly at 772.
    ''' </summary>
    Public Const iiStartFN = 0
    Public Const iiStartFD = 10 '10 Filename = &H0A
    Public Const iiStartDE = 46 '46 DEAL = &H2E
    Public Const iiStartGI = 78 '78 Game = &H4E
    Public Const iiStartVU = 79 '79 Vulnerability = &H4F
    Public Const iiStartBI = 80 '80 Bidding start = &H50
    Public Const iiStartPL = 118
    Public Const iiStartNUFF = 170
    Public Const iiStartSP = 176  'Space
    Public Const iiStartCO = 232
    ''' <summary>
    ''' Begins with a double quote; fWriteOneBaronDeal appends the source details, pads with spaces
    ''' and adds the closing quote so the comment fills 540 bytes.
    ''' </summary>
    Public sLongCommentSTD As String = """This program only converts deal data, dealer and vulnerability to Bridge Baron PPL file format. Mostly the deal number starts at one. Program copyright 2015; Jon Q Sample, Sampletown, Exampleland "
    Public bBaronWasRead As Boolean
    ''' <summary>
    ''' Set only by fVELTAZOSendTypesToConvert; once set, it stays set for the rest of the run, and
    ''' fCommonSave writes only the formats listed in sMyTypes.
    ''' </summary>
    Public bGotTypes As Boolean = False, sMyTypes As String
    ''' <summary>
    ''' bBaronData holds the PPL file without its first two bytes, so the record for deal k starts
    ''' at k * iiStructure.
    ''' </summary>
    Public sLongComment As String, bBaronData() As Byte
    Public sDS() As String, sVS() As String, sPBNonlyCardInfo() As String
    Public sPBNsave As String, sBaronSave As String, sDLMsave As String, sLINsave As String, sDeepFinesseSave As String
    Public bOK As Boolean, iDealCountInFileDLM As Integer
    ''' <summary>
    ''' First index is card byte 0..31 of a record, second is the deal index; fPBNstring2BaronByte
    ''' fills it and fWriteOneBaronDeal copies it to the file.
    ''' </summary>
    Public bDealDataFromPBN(,) As Byte  'used as temporary array
    Public sVersion As String = "2015-10-22A"
    ''' <summary>
    ''' sCardDir has three leading spaces so that positions 3..15 line up with a 16-character bit
    ''' string, 'A' at bit 12 down to '2' at bit 0; InStr on sCardRev gives ranks 1..13 that index
    ''' iCardValue.
    ''' </summary>
    Public sDealer(3) As String, sVulnerable(3) As String, sCardDir As String = "   AKQJT98765432", sCardRev As String = "23456789TJQKA"
    Public iCardValue(13) As Integer
    ''' <summary>
    ''' Limits the information box to the first conversion of a run.
    ''' </summary>
    Public bShowOnce As Boolean = True
    ''' <summary>
    ''' Returns True only when both the reader and the writers succeed; every path stores its
    ''' results in the shared module fields.
    ''' </summary>
    Function fKGBdealConvert(sInputFileNameWithPathandExtension As String) As Boolean  '1) select type of file, 2) read the data
        fKGBdealConvert = False
        On Error GoTo err_handler
        Dim ii As Integer, jj As Integer, sExtension As String, sName_body As String, sDum2 As String, bOK As Boolean
        ' fSetUP refills the dealer, vulnerability and card-bit tables on every call, so later
        ' steps can rely on them.
        Dim bSetUp As Boolean = fSetUP()
        sPublicInputFileNameWithPathAndExtension = sInputFileNameWithPathandExtension
        ' InStrRev gives the 1-based position of the last dot, so Substring(ii) is the text after
        ' the dot and Substring(0, ii - 1) is everything before it. A name with no dot makes
        ' Substring fail and sends control to the error handler.
        ii = InStrRev(sInputFileNameWithPathandExtension, ".")
        sExtension = sInputFileNameWithPathandExtension.Substring(ii, sInputFileNameWithPathandExtension.Length - ii).ToUpper
        Debug.WriteLineIf(True, "Extension: " & sExtension)
        sName_body = sInputFileNameWithPathandExtension.Substring(0, ii - 1)
        Debug.WriteLineIf(True, "body_name: " & sName_body)
        jj = InStrRev(sPublicInputFileNameWithPathAndExtension, "\")
        ' Bare file name without its folder; fWriteOneBaronDeal puts it in the description and
        ' comment fields.
        sReadFromFile = sPublicInputFileNameWithPathAndExtension.Substring(jj, sPublicInputFileNameWithPathAndExtension.Length - jj)
        Debug.WriteLineIf(True, "from file: " & sPublicInputFileNameWithPathAndExtension)
        ' A body ending in "Z1" (any case) is renamed to end in "#1", e.g. "cupZ1" becomes
        ' "cup#1".
        sDum2 = sName_body.Substring(sName_body.Length - 2, 2).ToUpper
        If sDum2 = "Z1" Then
            sName_body = sName_body.Substring(0, sName_body.Length - 2) & "#1"
        End If
        sPBNsave = sName_body & ".pbn"
        sDLMsave = sName_body & "#1.dlm"
        ' Keeps the marker from doubling: for body "cup#1", "cup#1#1.dlm" becomes "cup#1.dlm".
        sDLMsave = sDLMsave.Replace("#1#1", "#1")
        sLINsave = sName_body & ".lin"
        sBaronSave = sName_body & ".ppl"
        sDeepFinesseSave = sName_body & ".txt"
        If bShowOnce = True Then
            sDum2 = ""
            sDum2 &= "Bridge file converter, copyright Jon Q Sample" & vbCrLf
            sDum2 &= "Sampletown, Exampleland 2015. Program version" & vbCrLf
            sDum2 &= sVersion & ". Only deal information is " & vbCrLf
            sDum2 &= "converted. Deals always start 1/N/None, " & vbCrLf
            sDum2 &= "Next deals is 2/E/NS etc. New files are in" & vbCrLf
            sDum2 &= "the same folder as the original one. '#1' is" & vbCrLf
            sDum2 &= "added to the new name for Duplimate files" & vbCrLf & vbCrLf
            sDum2 &= "File to be converted: " & vbCrLf
            sDum2 &= sPublicInputFileNameWithPathAndExtension
            MsgBox(sDum2, vbInformation, "For Your Information")
            bShowOnce = False
        End If
        ' Only the PPL path sizes the arrays and runs fParseBaron here; each of the other readers
        ' goes straight to fCommonSave.
        If sExtension = "PPL" Then
            sFromProgram = "BridgeBaron"
            bOK = fReadBaroPPL(sPublicInputFileNameWithPathAndExtension)
            bOK = bOK AndAlso fReSetArrays(iDealCountInFile)
            ' The function result is still False from the start, so this exit reports failure
            ' without saving.
            If bOK = False Then Exit Function
            ' bOK is already True at this point, so And gives the same result that AndAlso would.
            bOK = bOK And fParseBaron()
            bOK = bOK AndAlso fCommonSave(sExtension)
        ElseIf sExtension = "PBN" Then
            sFromProgram = "PBN"
            bOK = fReadSimplePBN(sPublicInputFileNameWithPathAndExtension)
            bOK = bOK AndAlso fCommonSave(sExtension)
        ElseIf sExtension = "DLM" Then
            sFromProgram = "Duplimate"
            bOK = fReadSimpleDLM(sPublicInputFileNameWithPathAndExtension)
            bOK = bOK AndAlso fCommonSave(sExtension)
        ElseIf sExtension = "LIN" Then
            sFromProgram = "BridgeBaseOL"
            bOK = fReadLIN(sPublicInputFileNameWithPathAndExtension, False)
            Debug.WriteLineIf(True, "return from fReadLIN: " & bOK.ToString)
            bOK = bOK AndAlso fCommonSave(sExtension)
        ElseIf sExtension = "TXT" Then
            sFromProgram = "DeepFinesse"
            bOK = fReadDeepFinesse(sPublicInputFileNameWithPathAndExtension, False)
            bOK = bOK AndAlso fCommonSave(sExtension)
        Else
            MsgBox("Wrong extension!", vbCritical, "Error exiting routine")
            Exit Function
        End If
        Return bOK
ExitFunction:
        Exit Function
' Any runtime error in the readers or writers called from here ends up in this handler and returns
' False.
err_handler:
        MsgBox("error in fbaroncommon" & vbCrLf & Err.Description, vbCritical, "Error")
        Return False
    End Function

    Public Function fSetUP() As Boolean
        On Error GoTo err_handler
        sDealer(0) = "N" : sDealer(1) = "E" : sDealer(2) = "S" : sDealer(3) = "W"
        sDealerArray(0) = "North" : sDealerArray(1) = "East" : sDealerArray(2) = "South" : sDealerArray(3) = "West"
        sVulnerable(0) = "None" : sVulnerable(1) = "NS" : sVulnerable(2) = "EW" : sVulnerable(3) = "All"
        ' Ranks 1..8 (cards 2..9) map to bits 0x01..0x80 of the low-card byte, and ranks 9..13
        ' (T..A) map to 0x01..0x10 of the high-card byte. Index 0, the InStr result for an unknown
        ' character, adds nothing.
        iCardValue(0) = &H0 : iCardValue(1) = &H1 : iCardValue(2) = &H2 : iCardValue(3) = &H4
        iCardValue(4) = &H8 : iCardValue(5) = &H10 : iCardValue(6) = &H20 : iCardValue(7) = &H40
        iCardValue(8) = &H80 : iCardValue(9) = &H1 : iCardValue(10) = &H2 : iCardValue(11) = &H4
        iCardValue(12) = &H8 : iCardValue(13) = &H10
        myBTN = &H12
        Return True
ExitFunction:
        Exit Function
err_handler:
        MsgBox(Err.Description, vbCritical, "in fSetUP")
        Return False
    End Function

    ''' <summary>
    ''' Reads the whole file byte by byte into bBaronData, dropping the two header bytes, and sizes
    ''' the shared arrays for the deal count.
    ''' </summary>
    Public Function fReadBaroPPL(sFN As String) As Boolean   'reads binary deal data
        On Error GoTo err_handler
        fReadBaroPPL = False
        Dim bTempByte As Byte, iHDL As Integer
        Dim iFilelength As Integer = FileLen(sFN), ii As Integer
        iHDL = FreeFile()
        ' Each deal takes iiStructure (772) bytes after the two header bytes; for example, a
        ' 1546-byte file gives (1546 - 2) / 772 = 2 deals.
        iDealCountInFile = (iFilelength - 2) / iiStructure
        ReDim bBaronData(iFilelength - 2 - 1)
        bOK = fReSetArrays(iDealCountInFile)
        If bOK = False Then fReadBaroPPL = False : Exit Function
        FileOpen(iHDL, sFN, OpenMode.Binary, OpenAccess.Read)
        ' Reads past the two header bytes so that bBaronData(0) is offset 0 of the first record.
        For ii = 0 To 1
            FileGet(iHDL, bTempByte)
        Next

        For ii = 2 To iFilelength - 1
            FileGet(iHDL, bTempByte)
            bBaronData(ii - 2) = bTempByte
        Next
        FileClose(iHDL)
        fReadBaroPPL = True
ExitFunction:
        Exit Function
err_handler:
        MsgBox("error in fReadBaroPPL" & vbCrLf & Err.Description, vbCritical, "Error")
        On Error Resume Next
        FileClose(iHDL)
        Return False
    End Function

    ''' <summary>
    ''' For each deal, decodes the card bytes, lets the shared helpers build the card grid and the
    ''' PBN text, then reads the dealer and vulnerability bytes into sDS and sVS.
    ''' </summary>
    Function fParseBaron() As Boolean
        'resets sDS, sVS, sPBNonlyCardInfo
        'sPBNonlyCardInfo is PBN without deal number, ie fCardInfo which is used in fMake_mCard_array()
        On Error GoTo err_handler
        Dim ii As Integer, dum As Integer
        For ii = 0 To iDealCountInFile - 1
            sPBNonlyCardInfo(ii) = "************"
            sPBNonlyCardInfo(ii) = fDecodeParsedBaronDeal(ii)
            bOK = fMake_mCard_array(sPBNonlyCardInfo(ii), ii, True, False)  'needed to find dealer and vulnerability
            bOK = fMakeAllPBNformattedData(ii)
            ' The byte at offset 78 indexes sDealer (0..3 = N, E, S, W), and offset 79 indexes
            ' sVulnerable (0..3 = None, NS, EW, All).
            dum = bBaronData(ii * iiStructure + iiStartGI)
            sDS(ii) = sDealer(dum)
            dum = bBaronData(ii * iiStructure + iiStartVU)
            sVS(ii) = sVulnerable(dum)
            ' The list line is dealer, tab, vulnerability, tab, the four hands.
            sForListbox(ii) = sDS(ii) & vbTab & sVS(ii) & vbTab & sPBNonlyCardInfo(ii)
        Next
        Debug.WriteLineIf(True, "mcards dimension " & mCards.GetUpperBound(2).ToString & " fParseBaron")
        Return True
ExitFunction:
        Exit Function
err_handler:
        MsgBox("error in fParseBaron" & vbCrLf & Err.Description, vbCritical, "Error")
        Return False
    End Function


    ''' <summary>
    ''' Turns the 32 card bytes of one record into four space-separated hands, with suits in each
    ''' hand separated by dots. Each suit is two bytes: a low-card byte followed by a high-card
    ''' byte.
    ''' </summary>
    Function fDecodeParsedBaronDeal(kkSEL As Integer) As String  'Binary to PBN, takes ONE DEAL kkSEL is deal number 0-...
        fDecodeParsedBaronDeal = ""
        On Error GoTo err_handler
        Dim ii As Integer, jj As Integer, kk As Integer
        Dim bytetmp(31) As Byte, stmp(31) As String, sstmp(63) As String, sBinary(15) As String
        For ii = 0 To 31
            stmp(ii) = Convert.ToString(bBaronData(ii + kkSEL * iiStructure + iiStartDE), 2) 'iiStartDE = 46 in Bareb.vb
            Debug.WriteLineIf(False, "binary " & stmp(ii))
            kk = Len(stmp(ii))
            ' Left-pads the binary text to 8 digits: byte 5 gives "101", and
            ' "00000000101".Substring(3, 8) gives "00000101".
            stmp(ii) = ("00000000" & stmp(ii)).Substring(kk, 8)
            Debug.WriteLineIf(False, stmp(ii))
            ' Splits each byte into two 4-digit nibbles, so byte ii becomes sstmp(2ii) and
            ' sstmp(2ii+1).
            sstmp((2 * ii)) = stmp(ii).Substring(0, 4) : sstmp((2 * ii) + 1) = stmp(ii).Substring(4, 4)
            Debug.WriteLineIf(False, kkSEL = 0, stmp(ii))   'OK to here, forget the rest
            Debug.WriteLineIf(False, kkSEL = 0, sstmp(ii) & " " & sstmp(ii + 1))
            Debug.WriteLineIf(False, kkSEL = 0, "****************")
        Next
        ' Each suit's pair is rebuilt high byte first, giving a 16-digit string for byte(2k+1)*256
        ' + byte(2k). The pair with the highest offsets in each group of eight is printed first in
        ' the hand, matching the reversed suit index used by fPBNstring2BaronByte.
        sBinary(3) = sstmp(2) & sstmp(3) & sstmp(0) & sstmp(1)   'spades
        sBinary(2) = sstmp(6) & sstmp(7) & sstmp(4) & sstmp(5)   'H
        sBinary(1) = sstmp(10) & sstmp(11) & sstmp(8) & sstmp(9)  'd
        sBinary(0) = sstmp(14) & sstmp(15) & sstmp(12) & sstmp(13)  'C
        sBinary(7) = sstmp(18) & sstmp(19) & sstmp(16) & sstmp(17)   'spades
        sBinary(6) = sstmp(22) & sstmp(23) & sstmp(20) & sstmp(21)   'H
        sBinary(5) = sstmp(26) & sstmp(27) & sstmp(24) & sstmp(25)  'd
        sBinary(4) = sstmp(30) & sstmp(31) & sstmp(28) & sstmp(29)  'C
        sBinary(11) = sstmp(34) & sstmp(35) & sstmp(32) & sstmp(33)   'spades
        sBinary(10) = sstmp(38) & sstmp(39) & sstmp(36) & sstmp(37)   'H
        sBinary(9) = sstmp(42) & sstmp(43) & sstmp(40) & sstmp(41)  'd
        sBinary(8) = sstmp(46) & sstmp(47) & sstmp(44) & sstmp(45)  'C
        sBinary(15) = sstmp(50) & sstmp(51) & sstmp(48) & sstmp(49)    'spades
        sBinary(14) = sstmp(54) & sstmp(55) & sstmp(52) & sstmp(53)   'H
        sBinary(13) = sstmp(58) & sstmp(59) & sstmp(56) & sstmp(57)  'd
        sBinary(12) = sstmp(62) & sstmp(63) & sstmp(60) & sstmp(61)  'C
        Dim sFixedLine As String = ""
        ' Positions 3..15 of each 16-digit string are checked against sCardDir, and the top three
        ' digits are ignored. For example, high byte 0x18 with low byte 0x01 gives
        ' "0001100000000001", which decodes to "AK2".
        For ii = 0 To 15
            For jj = 3 To 15
                If sBinary(ii).Substring(jj, 1) = "1" Then
                    sFixedLine &= sCardDir.Substring(jj, 1)
                End If
            Next
            ' A space follows suits 3, 7 and 11 to close a hand and a dot follows the others, so a
            ' full deal is 52 cards, 12 dots and 3 spaces; a void leaves two adjacent separators.
            If ii = 3 Or ii = 7 Or ii = 11 Then
                sFixedLine &= " "
            ElseIf ii = 15 Then
            Else
                sFixedLine &= "."
            End If
        Next
        Return sFixedLine
        Exit Function
err_handler:
        fDecodeParsedBaronDeal = ""
        MsgBox("error in fReadBaroPPL" & vbCrLf & Err.Description, vbCritical, "Error")
    End Function

    ''' <summary>
    ''' Writes one complete 772-byte record for deal index iFileIndex. Integer arguments to FilePut
    ''' take four bytes each, and each following write at the next position overwrites the spill, so
    ''' only the low byte of each survives.
    ''' </summary>
    Function fWriteOneBaronDeal(iHDL As Integer, iFileIndex As Integer)    'writes one deal
        On Error GoTo err_handler
        Dim ii As Integer, xxxx As Integer
        ' FilePut positions are 1-based, so position 3 is the first byte after the two header
        ' bytes. Deal index 1 starts at 3 + 772 = 775.
        Dim ifN As Integer = 3 + iFileIndex * iiStructure
        ' Three-digit 1-based deal number: index 0 gives "0001", its last three characters "001",
        ' then "Deal_001"; with the quotes it fills the 10 bytes before offset 10.
        Dim sPart As String = "000" & (iFileIndex + 1).ToString
        sPart = sPart.Substring(sPart.Length - 3, 3)
        sPart = "Deal_" & sPart
        Dim sLastErrorPoint As String
        sLastErrorPoint = sPart
        If sPart.Length <> 8 Then
            MsgBox("length error " & vbCrLf & sPart, vbOKOnly, "fWriteOneBaronDeal")
        End If
        FilePut(iHDL, Chr(34) & sPart & Chr(34), ifN + iiStartFN)   'iiStartFN = 0 in Bareb.vb
        sPart = sReadFromFile
        sLastErrorPoint = sPart
        xxxx = sPart.Length
        ' Forces the description to 33 characters (35 with quotes, filling offsets 10..44). Names
        ' over 33 characters are cut; 28..33 become "File: " plus 27 characters; 19..27 become
        ' "Original file: " plus 18 characters; shorter names are padded, e.g. a 7-character name
        ' gets 11 trailing spaces.
        If xxxx > 33 Then
            sPart = sPart.Substring(0, 33)
        ElseIf xxxx > 27 Then
            sPart = "File: " & sPart.Substring(0, 27)
        ElseIf xxxx > 18 Then
            sPart = "Original file: " & sPart.Substring(0, 18)
        Else
            sPart = "Original file: " & sPart & Space(18 - xxxx)
        End If
        If sPart.Length <> 33 Then
            MsgBox(ii.ToString & " " & sPart & vbCrLf & "length error", vbOKOnly, sPart.Length.ToString)
        End If
        FilePut(iHDL, Chr(34) & sPart & Chr(34), ifN + iiStartFD)   'iiStartFD = 10 in Bareb.vb
        ' Zeroes offset 45, between the description and the card bytes; the rest of this four-byte
        ' write is overwritten by the card loop.
        FilePut(iHDL, 0, ifN - 1 + iiStartDE)   'iiStartDE = 46 in Bareb.vb
        sLastErrorPoint = " before loop 1"
        For ii = 0 To 31
            FilePut(iHDL, bDealDataFromPBN(ii, iFileIndex), ii + ifN + iiStartDE)
        Next
        ' The dealer comes from the position in the file, not from the source data: index 0 is
        ' North, index 1 is East, and so on.
        xxxx = iFileIndex Mod 4
        Debug.WriteIf(False, "   DealerHex: " & Hex(xxxx) & " " & Chr(xxxx) & "  ")
        FilePut(iHDL, Chr(xxxx), ifN + iiStartGI)   'iiStartGI = 78 in Bareb.vb
        ' Repeats the 16-board vulnerability cycle: index 0 gives 0 (None), 1 gives 1 (NS), 4
        ' gives (1 + 4) Mod 4 = 1 (NS), 5 gives 6 Mod 4 = 2 (EW), and 16 gives 4 Mod 4 = 0 again.
        xxxx = ((iFileIndex \ 4) + iFileIndex Mod 16) Mod 4
        Debug.WriteLineIf(False, "    VulnerableHex: " & Hex(xxxx) & " " & Chr(xxxx) & "   deal index: " & iFileIndex.ToString)
        FilePut(iHDL, Chr(xxxx), ifN + iiStartVU)
        sLastErrorPoint = " before loop 2"
        For ii = 0 To 37
            FilePut(iHDL, 0, ifN + ii + iiStartBI)   'iiStartBI = 80 in Bareb.vb
        Next
        sLastErrorPoint = " before loop 3"
        For ii = 0 To 51
            FilePut(iHDL, 53, ifN + ii + iiStartPL)  'iiStartPL = 118 in Bareb.vb
        Next
        ' Offsets 170..175 receive bytes 0, 0, 255, 255, 255, 0; the spill from the last write is
        ' overwritten by the spaces from offset 176.
        FilePut(iHDL, 0, ifN + iiStartNUFF)
        FilePut(iHDL, 0, ifN + 1 + iiStartNUFF)
        FilePut(iHDL, 255, ifN + 2 + iiStartNUFF)
        FilePut(iHDL, 255, ifN + 3 + iiStartNUFF)
        FilePut(iHDL, 255, ifN + 4 + iiStartNUFF)
        FilePut(iHDL, 0, ifN + 5 + iiStartNUFF)     'iiStartNUFF = 170 in bareb.vb
        sLastErrorPoint = " before loop 4"
        For ii = 0 To 55   'iiStartSP = 176 in bareb.vb
            FilePut(iHDL, 32, ifN + ii + iiStartSP)
        Next
        sLongComment = sLongCommentSTD & "The original file " & sReadFromFile & " was written by " & sFromProgram & ". "
        sLongComment &= "Conversion was done " & Now & "."
        ' Pads to 539 characters and closes with a quote, so that with the opening quote from
        ' sLongCommentSTD the comment fills offsets 232..771.
        ii = sLongComment.Length : sLongComment &= Space(539 - ii) & """"  ' 540-1
        If sLongComment.Length <> 540 Then
            MsgBox(sLongComment, vbCritical, "Length error, exiting")
        End If
        sLastErrorPoint = " before loop 5"
        For ii = 0 To 539
            FilePut(iHDL, (sLongComment.Substring(ii, 1)), ii + ifN + iiStartCO, False)
        Next
        Return True
        Exit Function
err_handler:
        MsgBox("error in fWriteOneBaronDeal" & vbCrLf & Err.Description & vbCrLf & sLastErrorPoint, vbOKOnly, "index ii:" & ii.ToString)
        Return False
    End Function

    ''' <summary>
    ''' Encodes one PBN hand string (four hands, suits separated by dots) into the 32 card bytes for
    ''' deal mmDeal in bDealDataFromPBN. At least four hands of four suits each are required.
    ''' </summary>
    Public Function fPBNstring2BaronByte(mmDeal As Integer, sPBNst As String) As Boolean
        'called from saveDLM, structure!!
        Dim ii As Integer, jj As Integer, kk As Integer, ll As Integer, i3 As Integer, sSuit() As String, sCard() As String
        Dim sCards(3, 3) As String, bCardsBin(3, 3, 1) As Byte, s As String
        fPBNstring2BaronByte = False
        On Error GoTo err_handler
        On Error GoTo 0
        sPBNst = sPBNst.Trim   'Maybe have to code this
        sSuit = Split(sPBNst, " ")       'the deal string 11 $BARON parsed goes here
        iUBh = 3 : jUBs = 3
        For ii = 0 To iUBh
            sCard = Split(sSuit(ii), ".")
            For jj = 0 To jUBs
                ' Stores suit jj at index 3 - jj, so the first PBN suit goes to index 3 and the
                ' last to index 0.
                sCards(3 - jj, ii) = sCard(jj).Trim
            Next
        Next
        For ii = 0 To iUBh   'h
            For jj = 0 To jUBs   'sd
                bCardsBin(ii, jj, 0) = 0 : bCardsBin(ii, jj, 1) = 0
                kk = sCards(ii, jj).Length
                For ll = 0 To kk - 1
                    s = sCards(ii, jj).Substring(ll, 1)
                    ' Maps each card to rank 1..13 ('2' = 1, '9' = 8, 'T' = 9, 'A' = 13). Ranks
                    ' above 8 set bits in the high-card byte, the rest in the low-card byte; "AK2"
                    ' gives high 0x10 + 0x08 = 0x18 and low 0x01.
                    i3 = InStr(sCardRev, s)                '123456789TJQKA each bit starts from lowest (0) bit being two in value
                    If i3 > 8 Then
                        bCardsBin(ii, jj, 0) += iCardValue(i3)
                    Else
                        bCardsBin(ii, jj, 1) += iCardValue(i3)
                    End If
                    Debug.WriteLineIf(mmDeal = -1, s & "<-->" & i3.ToString)
                Next
                Debug.WriteLineIf(mmDeal = -1, bCardsBin(ii, jj, 0).ToString & "<===>" & bCardsBin(ii, jj, 1).ToString & "   " & Hex(bCardsBin(ii, jj, 0)) & "<==>" & Hex(bCardsBin(ii, jj, 1)))
            Next
            Debug.WriteLineIf(mmDeal = -1, "------------------")
        Next
        '' Next can be a function via simpleDeal
        kk = 0
        ' For each hand, suits go in index order 0..3, and in each suit the low-card byte is
        ' stored before the high-card byte, so bytes 2k and 2k+1 are the layout
        ' fDecodeParsedBaronDeal reads.
        For ii = 0 To iUBh  'h
            For jj = 0 To jUBs  'sd
                For i3 = 1 To 0 Step -1
                    Debug.WriteLineIf(mmDeal = -1, ii & " " & jj & " " & i3)
                    bDealDataFromPBN(kk, mmDeal) = bCardsBin(jj, ii, i3)   'mDeal from Save to Baron (deal index)
                    kk += 1
                Next
            Next
        Next
        For kk = 0 To 31
            Debug.WriteLineIf(mmDeal = -1, (48 + kk).ToString & " " & Hex(bDealDataFromPBN(kk, mmDeal)))
        Next
        Return True
        Exit Function
err_handler:
        MsgBox("error in fpbnstring2baronbyte" & vbCrLf & Err.Description, vbCritical, "Error")
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the PBN hand strings from sDealInPBNformat, then writes the header and one record
    ''' per deal to a new file.
    ''' </summary>
    Function fSaveBaron(sSaveFile As String) As Boolean
        On Error GoTo err_handler
        ReDim sPBNonlyCardInfo(iDealCountInFile - 1)
        Dim ii As Integer, iHDL As Integer, bOK As Boolean
        For ii = 0 To iDealCountInFile - 1
            ' Skips the first nine characters and takes 67: 52 cards, 12 suit dots and 3 hand
            ' spaces.
            sPBNonlyCardInfo(ii) = sDealInPBNformat(ii).Substring(9, 67)   'the numbering starts from index zero
        Next
        iHDL = FreeFile()
        If (System.IO.File.Exists(sSaveFile)) Then Kill(sSaveFile)
        FileOpen(iHDL, sSaveFile, OpenMode.Binary, OpenAccess.Write)
        ' Both values are four-byte Integers, and the second write overlays the first, leaving
        ' bytes 1 and 4 as the two header bytes that fReadBaroPPL skips.
        FilePut(iHDL, 1, 1)
        FilePut(iHDL, 4, 2)
        bOK = True
        For ii = 0 To iDealCountInFile - 1
            ' And, not AndAlso, so every deal is still encoded and written after one fails; the
            ' result reports whether all succeeded.
            bOK = bOK And fPBNstring2BaronByte(ii, sPBNonlyCardInfo(ii))  'provides the bytes for deal data
            bOK = bOK And fWriteOneBaronDeal(iHDL, ii)
        Next
        FileClose(iHDL)
        fSaveBaron = bOK
        Exit Function
err_handler:
        MsgBox("error in fSaveBaron" & vbCrLf & Err.Description & vbCrLf & "ii: " & ii.ToString & vbCrLf & _
               "iDealCountInFile: " & iDealCountInFile.ToString, vbCritical, "Error")
        On Error Resume Next
        FileClose(iHDL)
        Return False
    End Function
    ''' <summary>
    ''' Reads a DLL's last-write time in the application folder and formats it in the sortable "s"
    ''' pattern, yyyy-MM-ddTHH:mm:ss. Dropping the last three characters removes ":ss" before the
    ''' value replaces sVersion.
    ''' </summary>
    Function fMyVersion() As String
        Dim vDLLfilename As String = My.Application.Info.DirectoryPath & IO.Path.DirectorySeparatorChar & "SydeVik.dll"
        Dim vTimeDLL As Date = FileDateTime(vDLLfilename)
        sVersionDate = vTimeDLL.ToString("s", System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
        sVersion = sVersionDate.Substring(0, sVersionDate.Length - 3)
        fMyVersion = "    The SydeVik.dll was compiled " & vTimeDLL.ToString("s", System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
    End Function
    ''' <summary>
    ''' Stores the semicolon-separated list of formats that fCommonSave should write.
    ''' </summary>
    Public Function fVELTAZOSendTypesToConvert(sTE As Object) As Boolean
        sMyTypes = sTE
        fVELTAZOSendTypesToConvert = True
        bGotTypes = True
    End Function
    ''' <summary>
    ''' Resizes every per-deal array to a fixed 192 entries whatever the actual count, clearing
    ''' earlier contents, so later code has to skip unused entries.
    ''' </summary>
    Public Function fReSetArrays(iDealsIn As Integer) As Boolean
        fReSetArrays = True
        Dim ilicenseLimit As Integer
        ' The limit is 3 * 4 * 16 = 192 deals; a larger count shows a message and returns False.
        If iDealsIn <= 3 * 4 * 16 Then
            ilicenseLimit = 192  '192 is limit in demo version
        Else
            MsgBox("Too meny deals in file", vbCritical, "Cannot convert")
            fReSetArrays = False
        End If
        ReDim sDS(ilicenseLimit - 1)
        ReDim sVS(ilicenseLimit - 1)
        ReDim sPBNonlyCardInfo(ilicenseLimit - 1)
        ReDim sDealInPBNformat(ilicenseLimit - 1)
        ReDim sDealInPBNformatSTD(ilicenseLimit - 1)
        ReDim sForListbox(ilicenseLimit - 1)
        ReDim sOneDealString(ilicenseLimit - 1)
        ReDim bDealDataFromPBN(31, ilicenseLimit - 1) 'used as temporary array
        ReDim mCards(3, 3, ilicenseLimit - 1)
        ReDim mCardsStatic(3, 3, ilicenseLimit - 1)
        ReDim sContract(ilicenseLimit - 1)
        ReDim sDeclarer(ilicenseLimit - 1)
    End Function

    ''' <summary>
    ''' Logs each filled deal with a three-digit number, then writes the output formats. Each
    ''' writer's result is combined with And, so all chosen formats are attempted even after one
    ''' fails.
    ''' </summary>
    Function fCommonSave(sExt As Object) As Boolean
        fCommonSave = True   'This may fail which is a good thing, no conversion possible
        Dim bDBG As Boolean = True, ii As Integer, jj As Integer, sFN As String
        Debug.WriteLineIf(bDBG, "Number is dealnumber not index number, info in fCommonSave")
        Debug.WriteLineIf(True, "mcards dimension " & mCards.GetUpperBound(2).ToString & " fCommonSave start")
        ' The arrays always have 192 entries, so empty entries are skipped and only loaded deals
        ' are logged.
        For ii = 0 To sDealInPBNformat.GetUpperBound(0)
            jj = ii + 1
            If String.IsNullOrEmpty(sDealInPBNformat(ii)) Then Continue For
            ' Pads the 1-based number to three digits: 7 becomes "007" and 42 becomes "042".
            If jj <= 9 Then
                sFN = "00" & jj.ToString
            ElseIf jj <= 99 Then
                sFN = "0" & jj.ToString
            Else
                sFN = jj.ToString
            End If
            sFN &= "  "
            Debug.WriteLineIf(bDBG, sFN & sDealInPBNformat(ii))
        Next
        ' Entries in sMyTypes are separated by semicolons and matched case-insensitively. Unknown
        ' entries are ignored, and a repeated entry saves that format again. As in the branch
        ' below, the source's own format is skipped, so the input file is never rewritten.
        If bGotTypes = True Then
            Dim zSplit As String() = Split(sMyTypes, ";")
            Dim iz As Integer
            For iz = 0 To zSplit.GetUpperBound(0)
                zSplit(iz) = zSplit(iz).ToUpper
                If zSplit(iz) = sExt Then Continue For
                Select Case zSplit(iz)
                    Case "PPL"
                        If System.IO.File.Exists(sBaronSave) Then Kill(sBaronSave)
                        fCommonSave = fCommonSave And fSaveBaron(sBaronSave)   'Bridge Baron PPL file
                    Case "DLM"
                        If System.IO.File.Exists(sDLMsave) Then Kill(sDLMsave)
                        fCommonSave = fCommonSave And fSaveToDLM(sDLMsave, 1, iDealCountInFile, 13, False)
                    Case "LIN"
                        If System.IO.File.Exists(sLINsave) Then Kill(sLINsave)
                        fCommonSave = fCommonSave And fSaveLIN(sLINsave, 1, False)
                    Case "TXT"
                        If System.IO.File.Exists(sDeepFinesseSave) Then Kill(sDeepFinesseSave)
                        fCommonSave = fCommonSave And fSaveDeepFinesse(sDeepFinesseSave, True)
                    Case "PBN"
                        If System.IO.File.Exists(sPBNsave) Then Kill(sPBNsave)
                        fCommonSave = fCommonSave And fSaveSimplePBN(sPBNsave, 13, False)
                End Select
            Next
        Else
            ' Without a chosen list, every format other than the source's own extension is
            ' written, each replacing any earlier file of that name.
            Debug.WriteLineIf(bDBG, " before ppl")
            If sExt <> "PPL" Then
                If System.IO.File.Exists(sBaronSave) Then Kill(sBaronSave)
                fCommonSave = fCommonSave And fSaveBaron(sBaronSave)   'Bridge Baron PPL file
            End If
            Debug.WriteLineIf(bDBG, " before dlm")
            If sExt <> "DLM" Then
                If System.IO.File.Exists(sDLMsave) Then Kill(sDLMsave)
                fCommonSave = fCommonSave And fSaveToDLM(sDLMsave, 1, iDealCountInFile, 13, False)
            End If
            Debug.WriteLineIf(bDBG, " before lin")
            If sExt <> "LIN" Then
                If System.IO.File.Exists(sLINsave) Then Kill(sLINsave)
                fCommonSave = fCommonSave And fSaveLIN(sLINsave, 1, False)
            End If
            Debug.WriteLineIf(bDBG, " before txt")
            If sExt <> "TXT" Then
                If System.IO.File.Exists(sDeepFinesseSave) Then Kill(sDeepFinesseSave)
                fCommonSave = fCommonSave And fSaveDeepFinesse(sDeepFinesseSave, True)
            End If
            Debug.WriteLineIf(True, "mcards dimension " & mCards.GetUpperBound(2).ToString & " fCommonSave end")
            Debug.WriteLineIf(bDBG, " before pbn")
            If sExt <> "PBN" Then
                If System.IO.File.Exists(sPBNsave) Then Kill(sPBNsave)
                fCommonSave = fCommonSave And fSaveSimplePBN(sPBNsave, 13, False)   'pbn file
            End If
        End If
    End Function
End Module
