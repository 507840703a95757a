' Reads and writes bridge deal files in LIN and Deep Finesse text formats, with the shared mCards
' array as the meeting point. fReadLIN splits a LIN file into deal records and resets the arrays
' through baron.fReSetArrays. It then passes each record to fParseLIN2PBN, which fills mCards and
' mCardsStatic and calls SimplePBNandDLM.fMakeAllPBNformattedData. fReadDeepFinesse does the same
' for Deep Finesse text, cutting hands out by fixed columns. fSaveLIN and fSaveDeepFinesse walk
' mCards for baron.iDealCountInFile deals and write a whole file. Errors are reported in message
' boxes and leave the result False.
Imports System.IO
Public Module veltazo_LINreadWrite
    Public Function fReadLIN(ByVal sReadFile As String, ByVal bDBG As Boolean) As Boolean '23Mar2014 removed lRecordsInFileAZauck 
        On Error GoTo errhandler
        bDBG = True
        fReadLIN = False

        Dim ii As Integer
        Dim jj As Integer
        Dim iDealLength As Integer
        Dim lFreeFileLIN As Integer
        Dim iLenLin As Integer
        ' FileLen gives the byte count, and a string of that many spaces makes FileGet read
        ' exactly that many characters from the Binary-mode file.
        iLenLin = CInt(FileLen(sReadFile))

        lFreeFileLIN = FreeFile()
        Dim sLine As String
        Dim sDl As String
        ' --- read the file contents in sLine ---
        sLine = Space(iLenLin)
        FileOpen(lFreeFileLIN, sReadFile, OpenMode.Binary, , _
            OpenShare.Default)
        FileGet(lFreeFileLIN, sLine)
        FileClose(lFreeFileLIN)
        sDl = "|md|"

        Dim Ca1000() As String
        Ca1000 = Split(sLine, sDl)
        '-----------------------------------
        'The LIN file is here analyzed, ca1000(0) is blanked
        '-----------------------------------
        Ca1000(0) = ""
        ' Splitting on "|md|" leaves the text before the first deal in element 0, so the upper
        ' bound equals the number of markers: a file with 16 deals gives elements 0 to 16 and a
        ' count of 16.
        baron.iDealCountInFile = Ca1000.GetUpperBound(0)
        baron.iDealCountInFileDLM = baron.iDealCountInFile
        Debug.WriteLineIf(True, "iDealCountInFile: " & baron.iDealCountInFile.ToString & " fReadLIN")
        ' The arrays must be sized for the new deal count before any deal is parsed; on failure
        ' the function returns False with no deal read.
        baron.bOK = baron.fReSetArrays(baron.iDealCountInFile)
        Debug.WriteLineIf(True, "return from fResetArrays: " & baron.bOK.ToString)
        If baron.bOK = False Then
            Exit Function
        End If
        'the array is one too big
        'move elements down one step
        For ii = 0 To baron.iDealCountInFile - 1 Step 1
            Ca1000(ii) = Ca1000(ii + 1)
        Next ii
        Debug.WriteLineIf(True, "mcards dimension " & Declarations.mCards.GetUpperBound(2).ToString & " fReadLin input")
        ReDim Preserve Ca1000(baron.iDealCountInFile - 1)
        For ii = 0 To baron.iDealCountInFile - 1 Step 1
            ' jj is the 1-based position of the first "|" after the marker, which ends the hand
            ' data.
            jj = InStr(1, Ca1000(ii), "|")

            'new line
            SimplePBNandDLM.sOneDealString(ii) = Ca1000(ii).Substring(1, jj - 2)
            'new line 18.nov.2014 removes the newline char that may appear
            ' as the last char
            iDealLength = SimplePBNandDLM.sOneDealString(ii).Length
            ' A 54-character result is a 53-character deal followed by one stray trailing
            ' character.
            If iDealLength = 54 Then
                SimplePBNandDLM.sOneDealString(ii) = SimplePBNandDLM.sOneDealString(ii).Substring(0, iDealLength - 1)
                iDealLength = 53
            End If

            'end new line 18.nov.2014

            If iDealLength = 53 Then
                baron.bOK = fParseLIN2PBN(SimplePBNandDLM.sOneDealString(ii), ii, True)
            Else
                If iDealLength = 71 Then
                    baron.bOK = fParseLIN2PBN(SimplePBNandDLM.sOneDealString(ii), ii, False)
                Else
                    ' Any other length only shows a message; the deal stays unparsed, the loop
                    ' goes on, and the function still returns True.
                    MsgBox("Deal data length is " & iDealLength.ToString & ", deal " & ii.ToString, , "error in length")
                End If

            End If

        Next ii
        fReadLIN = True
        Debug.WriteLineIf(True, "fReadLIN run to end without errors")
        Exit Function
' Any runtime error closes the file number and reports; the result stays False.
errhandler:
        On Error Resume Next
        Debug.WriteLineIf(True, "some error in fReadLIN")
        FileClose(lFreeFileLIN)
        MsgBox("Unfortunately there is no official specification of" & vbCrLf & _
          "lin-files. But if you get errors in this routine, " & vbCrLf & _
            "the file type is certainly not a real LIN file. " & vbCrLf & Err.Description, MsgBoxStyle.Critical, "Big LIN file problem")
        Exit Function
    End Function
    'new 22mar2014
    Public Function fSaveLIN(ByVal sSaveFile As String, ByVal iIndextoText As Integer, ByVal bDBG As Boolean) As Boolean
        Dim ii As Integer
        Dim sDealerDigit As String = ""
        Dim sScPart As String
        Dim sBDB As String
        Dim sLinText As String
        Dim lfreefilesav As Integer
        Dim sVuln As String = ""
        Dim sDkp As String
        On Error GoTo errhandler
        fSaveLIN = False
        Debug.WriteLineIf(False, sPublicInputFileNameWithPathAndExtension)
        Dim bpt As Integer
        ' bpt is the 1-based position of the last backslash, which is also the 0-based index just
        ' after it, so sDkp is the bare file name; with no backslash bpt is 0 and the whole path
        ' is kept.
        bpt = InStrRev(sPublicInputFileNameWithPathAndExtension, "\")
        sDkp = sPublicInputFileNameWithPathAndExtension.Substring(bpt, sPublicInputFileNameWithPathAndExtension.Length - bpt)

        sLinText = "at" & _
                             "|" & _
               "VELTAZO's deal converter program. " & _
               " Program version " & _
               baron.sVersion & vbCrLf

        sLinText = sLinText & "Unlike PBN (Portable bridge Notation) BBO LIN has no public specificationa available. "
        sLinText = sLinText & "But the LIN-file can be read by an ordinary editor. Thus you can guess a lot but not be really sure. "
        sLinText = sLinText & "I believe that deal information is correctly converted from the source program. It is assumed that "
        sLinText = sLinText & "the first deal has number 1 and that dealer and vulnerability follow the standard "
        sLinText = sLinText & "(2007 LAWS OF DUPLICATE BRIDGE, §2) Only deal info is converted to lin-format by this program from file: "
        sLinText = sLinText & sDkp & " at " & CStr(Now) & ". Original file from " & baron.sFromProgram & ". "

        sLinText = sLinText & "Program copyright " & "2015" & "; Pat Example, Sampletown " & vbCrLf & vbCrLf
        sLinText = sLinText & "Press right arrow below on this window to show the first deal!|pg| " & vbCrLf
        sLinText = sLinText & _
                           "|st||sk|" & "a|pn|No S Name, No W Name, No N Name, No E Name|st| " & vbCrLf
        sLinText = sLinText & "|nt|Click arrow again for next deal! " & vbCrLf

        Dim iWe As Integer
        Dim iBpart As Integer

        For ii = 0 To (baron.iDealCountInFile - 1) Step 1
            ' The dealer digit cycles every four boards: board 1 (ii 0) gets "3", board 2 "4",
            ' board 3 "1", board 4 "2", and board 5 "3" again.
            iBpart = ii Mod 4
            Select Case iBpart
                Case 0
                    sDealerDigit = "3"
                Case 1
                    sDealerDigit = "4"
                Case 2
                    sDealerDigit = "1"
                Case 3
                    sDealerDigit = "2"
            End Select
            ' Vulnerability repeats every 16 boards, and the four-board group index shifts the
            ' 0..3 cycle. Board 1 (ii 0) gives 0 "o", board 5 (ii 4) gives (1+4) Mod 4 = 1 "n",
            ' and board 17 gives 0 again.
            iWe = ((ii \ 4) + (ii Mod 16)) Mod 4
            Select Case iWe
                Case 0
                    sVuln = "o"
                Case 1
                    sVuln = "n"
                Case 2
                    sVuln = "e"
                Case 3
                    sVuln = "b"
            End Select
            '-----------------------------------------------------------
            sBDB = (ii + 1).ToString
            sScPart = ""
            ' Hands are written in slot order 2, 3, 0, 1. That undoes the (ii + 2) Mod 4 mapping
            ' in fParseLIN2PBN, so a file written here reads back into the same slots. Four full
            ' hands give the 71 characters that fReadLIN expects.
            sScPart = sScPart & "S" & mCards(2, 0, ii) & "H" & mCards(2, 1, ii) & "D" & mCards(2, 2, ii) & "C" & mCards(2, 3, ii) & ","
            sScPart = sScPart & "S" & mCards(3, 0, ii) & "H" & mCards(3, 1, ii) & "D" & mCards(3, 2, ii) & "C" & mCards(3, 3, ii) & ","
            sScPart = sScPart & "S" & mCards(0, 0, ii) & "H" & mCards(0, 1, ii) & "D" & mCards(0, 2, ii) & "C" & mCards(0, 3, ii) & ","
            sScPart = sScPart & "S" & mCards(1, 0, ii) & "H" & mCards(1, 1, ii) & "D" & mCards(1, 2, ii) & "C" & mCards(1, 3, ii)
            sLinText = sLinText & "|md|" & sDealerDigit & sScPart & "|rh||ah|" & "Board " & sBDB & "|sv|" & sVuln & "|mb|1C|pg|" & vbCrLf & "|nt|Click arrow again for next deal! " & vbCrLf
        Next ii
        lfreefilesav = FreeFile()
        ' Deleting any existing file before opening in Output mode means the file ends up holding
        ' only this text.
        If System.IO.File.Exists(sSaveFile) Then
            Kill(sSaveFile)
        End If

        FileOpen(lfreefilesav, sSaveFile, OpenMode.Output, , OpenShare.Default)
        ' The accumulated text already contains its line breaks; PrintLine adds one more at the
        ' end.
        PrintLine(lfreefilesav, sLinText)
        FileClose(lfreefilesav)
        fSaveLIN = True
        Debug.WriteLineIf(True, "mcards dimension " & Declarations.mCards.GetUpperBound(2).ToString & " fSaveLin")
        Exit Function
' On error the file number is closed and a message is shown; the result stays False.
errhandler:
        On Error Resume Next
        FileClose(lfreefilesav)
        MsgBox("error in fSaveLIN" & vbCrLf & Err.Description & vbCrLf & vbCrLf & "add code to pinpoint", , "Error")
        Exit Function
    End Function
    '======== end new ========
    Public Function fParseLIN2PBN(ByVal sCa39 As String, ByVal iIndex2DealDataL2P As Integer, ByVal bMustAdd As Boolean) As Boolean
        Dim ii As Integer
        Dim jj As Integer
        Dim kk As Integer
        Dim bert As String = ""
        Dim br5 As String = ""
        Dim c5(), c4() As String
        Dim c14(4) As String
        Dim m3(3, 3) As String
        On Error GoTo enderror
        fParseLIN2PBN = False
        c14(0) = "AKQJT98765432"
        c14(1) = c14(0) : c14(2) = c14(0) : c14(3) = c14(0) : c14(4) = c14(0)
        ' Rewrites LIN suit letters into dotted form, so "SAKQHJT9D876C5432" becomes
        ' "AKQ.JT9.876.5432", while commas become spaces between hands. Order does not matter here
        ' because no rank letter is S, H, D or C.
        sCa39 = Replace(sCa39, ",", " ")
        sCa39 = Replace(sCa39, "S", "")
        sCa39 = Replace(sCa39, "H", ".")
        sCa39 = Replace(sCa39, "D", ".")
        sCa39 = Replace(sCa39, "C", ".")
        Declarations.sTElinIN = sCa39
        c4 = Split(sCa39, " ")
        ' iUBh is 2 for three hands and 3 for four, and jUBs ends as the last hand's suit bound,
        ' normally 3. Both are shared fields, which is why they are set back to 3 below.
        Declarations.iUBh = c4.GetUpperBound(0) ' hand 0..3
        For ii = 0 To Declarations.iUBh  '0 To 3
            c5 = Split(c4(ii), ".")
            Declarations.jUBs = c5.GetUpperBound(0)
            For jj = 0 To Declarations.jUBs '0 To 3
                m3(ii, jj) = c5(jj)
            Next jj
        Next ii
        ' For each suit, deleting from all thirteen ranks every card the given hands hold leaves
        ' the missing hand. If the hands hold "AKQ", "JT9" and "8765" in spades, m3(3, 0) becomes
        ' "432". c14(0) to c14(3) are used up here, while c14(4) stays whole for sorting.
        If bMustAdd = True Then
            For jj = 0 To Declarations.jUBs '0 To 3
                For ii = 0 To Declarations.iUBh  '0 To 3
                    For kk = 0 To m3(ii, jj).Length - 1 '0 To 13
                        bert = m3(ii, jj).Substring(kk, 1)
                        c14(jj) = Replace(c14(jj), bert, "")
                    Next kk
                Next ii
                m3(3, jj) = c14(jj)
            Next jj
        End If
        Debug.WriteLineIf(True, "mcards dimension " & Declarations.mCards.GetUpperBound(2).ToString & " ParseLin2PBN")
        'iUBh = 3, jUBs = 3
        Declarations.iUBh = 3
        Declarations.jUBs = 3
        For ii = 0 To Declarations.iUBh
            For jj = 0 To Declarations.jUBs
                br5 = ""
                ' Walking c14(4) in rank order rebuilds each suit from high to low and keeps only
                ' known ranks, so "2AK" becomes "AK2" whatever the input order.
                For kk = 0 To 12
                    bert = c14(4).Substring(kk, 1)
                    If InStr(m3(ii, jj), bert) > 0 Then
                        br5 = br5 & bert

                    End If
                Next
                ' LIN hand ii goes to slot (ii + 2) Mod 4, so 0 goes to 2, 1 to 3, 2 to 0 and 3 to
                ' 1; mCards and mCardsStatic get the same string.
                Declarations.mCards((ii + 2) Mod 4, jj, iIndex2DealDataL2P) = br5
                Declarations.mCardsStatic((ii + 2) Mod 4, jj, iIndex2DealDataL2P) = br5
            Next jj
        Next ii
        ' Builds the PBN text for this deal from the filled arrays; the result goes into baron.bOK
        ' and is not checked here.
        baron.bOK = SimplePBNandDLM.fMakeAllPBNformattedData(iIndex2DealDataL2P)

        Return True
' On error only a message is shown and the result stays False; fReadLIN stores that result in
' baron.bOK without checking it.
enderror:
        MsgBox("error in fParseLIN2PBN" & vbCrLf & Err.Description, vbOKOnly, "error")
    End Function

End Module
Module veltazo_DFreadWrite
    ''' <summary>
    ''' Splits the file at each line that starts with "Deal:" and reads the three hand lines of
    ''' every deal by fixed columns.
    ''' </summary>
    Public Function fReadDeepFinesse(ByRef sFi As String, ByVal bDBG As Boolean) As Boolean
        Dim ii As Integer
        Dim jj As Integer
        Dim kk As Integer
        Dim lFreeFileRDeep As Integer
        Dim sBFdeep As String
        Dim lread As Integer
        Dim c4(3) As String
        On Error GoTo errors
        fReadDeepFinesse = False
        Dim sLastErrorPoint As String = "start"
        Dim c2, c3, c4all As String()
        Dim sDealStart As String = vbCrLf & "Deal:"
        Dim sMarkedDealStart As String = vbCrLf & "XZwyqpDeal:"
        lread = CInt(FileLen(sFi))
        Debug.WriteLineIf(True, "iFiLe: " & lread.ToString)
        lFreeFileRDeep = FreeFile()
        sBFdeep = Space(lread)
        FileOpen(lFreeFileRDeep, sFi, OpenMode.Binary, , OpenShare.Default)
        FileGet(lFreeFileRDeep, sBFdeep)
        FileClose(lFreeFileRDeep)
        sBFdeep = sBFdeep.Trim
        '---- mark each deal, so that the file can be split into deals ---------
        sBFdeep = Replace(sBFdeep, sDealStart, sMarkedDealStart)
        c2 = Split(sBFdeep, "XZwyqp")
        baron.iDealCountInFile = c2.GetUpperBound(0)
        Debug.WriteLineIf(True, "iDealCountInFile; " & baron.iDealCountInFile.ToString)
        '=======================
        sLastErrorPoint = "readok"
        '===== new 9.5.2014 ===
        For ii = 0 To baron.iDealCountInFile - 1 Step 1
            'this code moves c2(1) to c2(0) etc.
            c2(ii) = c2(1 + ii)
        Next ii
        sLastErrorPoint = "move down ok"
        ReDim Preserve c2(baron.iDealCountInFile - 1)
        baron.bOK = baron.fReSetArrays(baron.iDealCountInFile)
        If baron.bOK = False Then Exit Function
        '=======================
        sLastErrorPoint = "before som debug"
        For ii = 0 To baron.iDealCountInFile - 1
            Debug.WriteLineIf(False, ii.ToString & vbCrLf & c2(ii) & vbCrLf & "------------------------------")
        Next ii
        '=======================
        sLastErrorPoint = "before  loop"
        For ii = 0 To baron.iDealCountInFile - 1 Step 1
            c3 = Split(c2(ii), vbCrLf)
            Debug.WriteLineIf(ii = 12, c3(0) & vbCrLf & c3(1) & vbCrLf & c3(2)) 'ok
            c4(0) = c3(0).Substring(30, c3(0).Length - 30).Trim
            Debug.WriteLineIf(ii = 12, c4(0))
            c4(3) = c3(1).Substring(19, 30).Trim
            Debug.WriteLineIf(ii = 12, c4(3))
            c4(1) = c3(1).Substring(49, c3(1).Length - 49).Trim
            Debug.WriteLineIf(ii = 12, c4(1))
            c4(2) = c3(2).Substring(30, c3(2).Length - 30).Trim
            Debug.WriteLineIf(ii = 12, c4(2))
            Debug.WriteLineIf(ii = 12, "---------------------")
            ' Suits arrive separated by spaces, with "-" for a void. The longer patterns come
            ' first so that runs of voids give the right number of dots. For "AKQ - JT9 8765", " -
            ' " gives "AKQ..JT9 8765", and the last space then gives "AKQ..JT9.8765".
            For kk = 0 To 3
                c4(kk) = Replace(c4(kk), "- - - ", "...")
                c4(kk) = Replace(c4(kk), " - - -", "...")
                c4(kk) = Replace(c4(kk), " - - ", "...")
                c4(kk) = Replace(c4(kk), "- - ", "..")
                c4(kk) = Replace(c4(kk), " - -", "..")
                c4(kk) = Replace(c4(kk), " - ", "..")
                c4(kk) = Replace(c4(kk), " -", ".")
                c4(kk) = Replace(c4(kk), "- ", ".")
                c4(kk) = Replace(c4(kk), " ", ".")
                Debug.WriteLineIf(ii = 12, c4(kk))
                Debug.WriteLineIf(True, c4(kk) & " " & "Deal: " & (ii + 1).ToString & " Hand: " & kk.ToString)
                ' The split must give four parts; fewer raise an index error, which the handler
                ' reports.
                c4all = Split(c4(kk), ".")
                For jj = 0 To 3
                    mCards(kk, jj, ii) = c4all(jj)
                    mCardsStatic(kk, jj, ii) = c4all(jj)
                Next jj
            Next kk
            Debug.WriteLineIf(True, "mcards dimension " & Declarations.mCards.GetUpperBound(2).ToString & " fReadDeepFinesse")
            baron.bOK = SimplePBNandDLM.fMakeAllPBNformattedData(ii)
            Debug.WriteLineIf(False, SimplePBNandDLM.sDealInPBNformat(ii) & "  ii:" & ii.ToString & "  readdeepfinesse")
        Next ii
        Return True
' The message shows the loop indices and the last checkpoint reached; the result stays False.
errors:
        MsgBox("ii: " & ii.ToString & vbCrLf & _
        "jj: " & jj.ToString & vbCrLf & _
        "kk: " & kk.ToString & vbCrLf & _
         Err.Description & vbCrLf & sLastErrorPoint, , " in freaddeepfinesse")
        Exit Function
    End Function
    'ok translated into vb-Net  24nov 2013
    Public Function fSaveDeepFinesse(ByRef sFI As String, ByVal bDbg As Boolean) As Boolean
        'changes due to DEEP FINESSE version 2014.2
        'previously it was 3NT by south if there were 13 cards in
        'south and west together in a suit with no AKQJT9876543
        On Error GoTo errors
        fSaveDeepFinesse = False
        Dim lSavEfil As Integer
        Dim iAnswer As Integer
        Dim sPart3 As String
        Dim sPart4 As String
        Dim s20 As String
        Dim bnk As Integer
        Dim bnumst As Integer
        Dim bert As Integer
        Dim sLastErrorPoint As String
        Dim sXp As String
        sLastErrorPoint = "start of fSaveDeepFinesse"
        ' Any "#" in the target name becomes "Z" before the file is opened; Output mode replaces
        ' an existing file.
        sXp = Replace(sFI, "#", "Z")
        lSavEfil = FreeFile()
        FileOpen(lSavEfil, sXp, OpenMode.Output, , OpenShare.Default)
        PrintLine(lSavEfil, "-- File written by VELTAZO's converter " & CStr(Now))
        PrintLine(lSavEfil, "-- Program copyright 2015; Pat Example, Sampletown")
        PrintLine(lSavEfil, "-- There is no official specification of the file syntax, it seems eg. ")
        PrintLine(lSavEfil, "-- that 3N is interpreted as 3NT by Deep Finesse. Void is marked by '-'.")
        PrintLine(lSavEfil, "-- This file is according to DF version 2014.2. If the contract is NT")
        PrintLine(lSavEfil, "-- by South and West has 13 cards in same suit, then DF version 2000.2")
        PrintLine(lSavEfil, "-- saves the '.txt' file incorrectly.")
        PrintLine(lSavEfil, "-- Converter version " & baron.sVersion & ".")
        PrintLine(lSavEfil, "-- ")


        PrintLine(lSavEfil, "-- Original file name " & baron.sReadFromFile)
        PrintLine(lSavEfil, "-- was written by the program " & baron.sFromProgram & ".")
        PrintLine(lSavEfil, "-- Converter version " & baron.sVersion)

        For bnk = 0 To baron.iDealCountInFile - 1


            PrintLine(lSavEfil, "")
            PrintLine(lSavEfil, "")
            ' The first line is "Deal: n" with the slot 0 hand inserted at column 40; Trim removes
            ' only the trailing padding.
            s20 = Space(62)
            bnumst = s20.Length
            s20 = s20.Insert(0, "Deal: ")
            s20 = s20.Insert(6, (bnk + 1).ToString)

            sPart3 = ""
            sPart4 = ""
            bert = 0
            ' Each suit is followed by a space, and an empty suit is written as "-". Suits "AK",
            ' "", "QJ2" and "T9876" give "AK - QJ2 T9876 ".
            Do
                sPart4 = mCards(0, bert, bnk)
                If sPart4 = "" Then
                    sPart3 = sPart3 & "- "
                Else
                    sPart3 = sPart3 & sPart4 & " "
                End If
                bert = bert + 1
            Loop Until bert > 3
            'need to remove last space
            sPart3 = sPart3.Substring(0, sPart3.Length - 1)
            s20 = s20.Insert(40, sPart3)
            PrintLine(lSavEfil, s20.Trim)
            s20 = Space(80)
            s20 = s20.Insert(0, "Contract: 1C-South")
            sPart3 = ""
            sPart4 = ""
            bert = 0
            Do
                sPart4 = mCards(3, bert, bnk)
                If sPart4 = "" Then
                    sPart3 = sPart3 & "- "
                Else
                    sPart3 = sPart3 & sPart4 & " "
                End If
                bert = bert + 1
            Loop Until bert > 3
            '------
            sPart3 = sPart3.Trim
            bnumst = sPart3.Length
            ' Inserting at 39 minus the length right-aligns slot 3 so that its last character sits
            ' at column 38. A 20-character hand starts at column 19, where fReadDeepFinesse begins
            ' reading the left hand.
            s20 = s20.Insert(39 - bnumst, sPart3)
            '------------------------------------
            ' insert remaining string with East's cards
            sPart3 = ""
            sPart4 = ""
            bert = 0
            Do
                sPart4 = mCards(1, bert, bnk)
                If sPart4 = "" Then
                    sPart3 = sPart3 & "- "
                Else
                    sPart3 = sPart3 & sPart4 & " "
                End If
                bert = bert + 1
            Loop Until bert > 3
            ' Slot 1 starts at column 58; the reader takes everything from column 49 and trims it.
            s20 = s20.Insert(58, sPart3)
            PrintLine(lSavEfil, s20.Trim)
            '-------------------- the 4Th line
            s20 = Space(62)
            ' The third line puts slot 2 at column 40, which the reader takes from column 30 and
            ' trims.
            s20 = s20.Insert(0, "OnLead: West")
            sPart3 = ""
            sPart4 = ""
            bert = 0
            Do
                sPart4 = mCards(2, bert, bnk)
                If sPart4 = "" Then
                    sPart3 = sPart3 & "- "
                Else
                    sPart3 = sPart3 & sPart4 & " "
                End If
                bert = bert + 1
            Loop Until bert > 3
            s20 = s20.Insert(40, sPart3)
            PrintLine(lSavEfil, s20.Trim)
            '----------------------------------
            ' beginning of fourth line complete
            '-------------------
            PrintLine(lSavEfil, "Lead: Any")
            PrintLine(lSavEfil, "Result: ")
            PrintLine(lSavEfil, "Commentary:")
            PrintLine(lSavEfil, "Converted deal #" & (bnk + 1).ToString & " from " & Declarations.sPublicInputFileNameWithPathAndExtension)
            PrintLine(lSavEfil, "")
        Next bnk
        FileClose(lSavEfil)
        '-------- end save code
        fSaveDeepFinesse = True
        sLastErrorPoint = "successfully out of fSaveDeepFinesse"
        Debug.WriteLineIf(True, "successfully out of fSaveDeepFinesse")
        Exit Function
errors:
        ' Abort returns False and closes the file. Retry repeats the failing statement and Ignore
        ' continues after it, both with the file still open.
        iAnswer = MsgBox(Err.Description & vbCrLf & "routine fSaveDeepFinesse" & vbCrLf, myBTN, "VELTAZO informs error in: " & sLastErrorPoint)
        Debug.WriteLineIf(True, "error in fSaveDeepFinesse")
        Select Case iAnswer
            Case vbAbort
            Case vbRetry : Resume
            Case vbIgnore : Resume Next
        End Select
        On Error Resume Next
        FileClose(lSavEfil)
        Exit Function
    End Function


End Module
''' <summary>
''' Declares only an empty nested class, with no members.
''' </summary>
Public Class SydeVik
    Class subclass1

    End Class
End Class
