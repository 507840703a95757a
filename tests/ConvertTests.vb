' One test a job of the library, through the calls that the calling program makes, then the
' rules that those jobs rest on.
Public Class ConvertTests
    ''' <summary>
    ''' A deal in which North holds every spade, East every heart, South every diamond and West
    ''' every club. Like each deal in Deals, it is 67 characters long (52 cards, 12 dots and 3
    ''' spaces), which is the length PbnDeals cuts after "[Deal ""N:".
    ''' </summary>
    Private Const Filler As String = "AKQJT98765432... .AKQJT98765432.. ..AKQJT98765432. ...AKQJT98765432"
    ''' <summary>
    ''' These are in the ordinal order FileNames returns, so '#' (0x23) sorts before '.' (0x2E).
    ''' Only the .dlm name gains "#1" when the input name has no Z1 ending.
    ''' </summary>
    Private ReadOnly AllFive As String() = {"deals#1.dlm", "deals.lin", "deals.pbn", "deals.ppl", "deals.txt"}

    <Fact>
    Public Sub PbnIsWrittenAsEveryOtherFormat()
        Dim sFolder As String = NewFolder()
        ' With bShowOnce set, this conversion expects exactly one dialog, titled "For Your
        ' Information".
        bShowOnce = True
        Assert.True(ConvertFile(WritePbn(sFolder, "deals.pbn", Deals)))
        Assert.Equal({"For Your Information"}, Titles)
        Assert.Equal(AllFive, FileNames(sFolder))
        ' The .ppl holds a 2-byte start plus 772 bytes per deal, so three deals give 2 + 2316 =
        ' 2318 bytes.
        Assert.Equal(2 + 3 * 772, New FileInfo(Path.Combine(sFolder, "deals.ppl")).Length)
        Assert.Contains("Board 01=kcmpmihjoifbngmpgimbhikfme001", File.ReadAllLines(Path.Combine(sFolder, "deals#1.dlm")))
        ' The digit after md follows the dealer. Boards 1 and 5 (North deals) give 3, and board 3
        ' (South deals) gives 1.
        Assert.Contains("|md|3" & LinDeals(0) & "|", File.ReadAllText(Path.Combine(sFolder, "deals.lin")))
        Dim sTxt As String() = File.ReadAllLines(Path.Combine(sFolder, "deals.txt"))
        ' "Deal: 1" is padded to 40 columns before North's hand, written suit by suit with spaces
        ' instead of dots. The Contract line holds West then East, and the OnLead line holds
        ' South.
        Assert.Contains("Deal: 1" & Space(33) & "Q953 85 J532 T42", sTxt)
        Assert.Contains("Contract: 1C-South     T876 AJ3 QT94 Q5                   2 Q7642 A8 AK763", sTxt)
        Assert.Contains("OnLead: West" & Space(28) & "AKJ4 KT9 K76 J98", sTxt)

        ' A .lin that cannot be written fails the conversion, and the .txt after it is still written.
        sFolder = NewFolder()
        ' A folder named deals.lin makes writing that file fail, which gives an "Error" dialog and
        ' a False result.
        Directory.CreateDirectory(Path.Combine(sFolder, "deals.lin"))
        Assert.False(ConvertFile(WritePbn(sFolder, "deals.pbn", Deals)))
        Assert.Equal({"Error"}, Titles)
        Assert.True(File.Exists(Path.Combine(sFolder, "deals.txt")))
    End Sub

    <Fact>
    Public Sub DlmOfThreeBoardsConvertsJustThoseBoards()
        Dim sFolder As String = NewFolder()
        Dim sFile As String = Path.Combine(sFolder, "deals.dlm")
        ' The "To board=3" line is followed by exactly three boards, so the three converted deals
        ' must equal Deals in order.
        File.WriteAllText(sFile, "[DOCUMENT]" & vbCrLf & "To board=3" & vbCrLf & "Board 01=kcmpmihjoifbngmpgimbhikfme001" & vbCrLf &
                          "Board 02=fohefedllaejlikpblhfcoacdl023" & vbCrLf & "Board 03=gikcdmihndkgbindefghmdoelh001" & vbCrLf & "[STARTUP]" & vbCrLf)
        Assert.True(ConvertFile(sFile))
        ' An empty Titles list means the conversion showed no dialog at all.
        Assert.Empty(Titles)
        Assert.Equal(Deals, PbnDeals(Path.Combine(sFolder, "deals.pbn")))
        Assert.Equal(2 + 3 * 772, New FileInfo(Path.Combine(sFolder, "deals.ppl")).Length)
        Assert.Equal(3, File.ReadAllLines(Path.Combine(sFolder, "deals.txt")).Count(Function(s) s.StartsWith("Deal: ")))
        Assert.Contains("|md|1" & LinDeals(2) & "|rh||ah|Board 3|", File.ReadAllText(Path.Combine(sFolder, "deals.lin")))
    End Sub

    <Fact>
    Public Sub LinInFourAndThreeHandFormConverts()
        Dim sFolder As String = NewFolder()
        ' The second deal leaves out its last hand, which the reader deduces.
        Assert.True(ConvertFile(WriteLin(sFolder, LinDeals(0), LinDeals(1).Substring(0, LinDeals(1).LastIndexOf(",") + 1))))
        Assert.Empty(Titles)
        ' The .lin hands come in S W N E order, yet the .pbn deals come out North first, the same
        ' as Deals.
        Assert.Equal({Deals(0), Deals(1)}, PbnDeals(Path.Combine(sFolder, "deals.pbn")))
        Assert.Equal(AllFive, FileNames(sFolder))
    End Sub

    <Fact>
    Public Sub SolverTxtConverts()
        Dim sFolder As String = NewFolder()
        Dim sFile As String = Path.Combine(sFolder, "deals.txt")
        ' Each deal spans four lines. North is at column 40 of the Deal line, West and East are on
        ' the Contract line, and South is on the OnLead line. "-" marks a void, so deal 2 must
        ' read as Filler.
        File.WriteAllText(sFile, "-- header" & vbCrLf & vbCrLf &
            "Deal: 1                                 Q953 85 J532 T42" & vbCrLf &
            "Contract: 1C-South     T876 AJ3 QT94 Q5                   2 Q7642 A8 AK763" & vbCrLf &
            "OnLead: West                            AKJ4 KT9 K76 J98" & vbCrLf & "Lead: Any" & vbCrLf & vbCrLf &
            "Deal: 2                                 AKQJT98765432 - - -" & vbCrLf &
            "Contract: 1C-South  - - - AKQJT98765432                   - AKQJT98765432 - -" & vbCrLf &
            "OnLead: West                            - - AKQJT98765432 -" & vbCrLf & "Lead: Any" & vbCrLf)
        Assert.True(ConvertFile(sFile))
        Assert.Empty(Titles)
        Assert.Equal({Deals(0), Filler}, PbnDeals(Path.Combine(sFolder, "deals.pbn")))
        Assert.Equal(AllFive, FileNames(sFolder))
    End Sub

    <Fact>
    Public Sub PplConvertsToAPbnWithItsDeals()
        Dim sFolder As String = NewFolder()
        ' Asking for PPL alone gives a .ppl of the three deals, which is then moved to its own
        ' folder.
        Assert.True(ConvertFile(WritePbn(sFolder, "deals.pbn", Deals), "PPL"))
        Dim sPplFolder As String = NewFolder()
        File.Move(Path.Combine(sFolder, "deals.ppl"), Path.Combine(sPplFolder, "deals.ppl"))
        ' ConvertFile clears bGotTypes first, so this run writes every format from the .ppl.
        Assert.True(ConvertFile(Path.Combine(sPplFolder, "deals.ppl")))
        Assert.Empty(Titles)
        Assert.Equal(AllFive, FileNames(sPplFolder))
        Assert.Equal(Deals, PbnDeals(Path.Combine(sPplFolder, "deals.pbn")))
        Assert.Contains("|md|1" & LinDeals(2) & "|", File.ReadAllText(Path.Combine(sPplFolder, "deals.lin")))
    End Sub

    <Fact>
    Public Sub ChosenFormatsAreTheOnlyOnesWrittenWithTheirHands()
        Dim sFolder As String = NewFolder()
        ' The list is split on ";". Only .pbn and .txt are added beside the .lin input.
        Assert.True(ConvertFile(WriteLin(sFolder, LinDeals), "PBN;TXT"))
        Assert.Equal({"deals.lin", "deals.pbn", "deals.txt"}, FileNames(sFolder))
        Assert.Equal(Deals, PbnDeals(Path.Combine(sFolder, "deals.pbn")))
        Dim sTxt As String() = File.ReadAllLines(Path.Combine(sFolder, "deals.txt"))
        ' Both lines are looked for anywhere in the file. The Contract line matches the third
        ' deal's West and East hands.
        Assert.Contains("Deal: 2" & Space(33) & "732 986 K8 K9875", sTxt)
        Assert.Contains("Contract: 1C-South     54 QJ8 Q9 AKT942                   A KT52 J86542 73", sTxt)

        sFolder = NewFolder()
        Assert.True(ConvertFile(WritePbn(sFolder, "deals.pbn", Deals), "PBN;LIN"))
        Assert.Empty(Titles)
        ' Asking for the input's own type writes nothing new, so only the .lin is added.
        Assert.Equal({"deals.lin", "deals.pbn"}, FileNames(sFolder))
        Assert.Contains("|md|1" & LinDeals(2) & "|", File.ReadAllText(Path.Combine(sFolder, "deals.lin")))
        ' The input's own format in the list leaves the input file as it was.
        Assert.StartsWith("% test", File.ReadAllText(Path.Combine(sFolder, "deals.pbn")))
    End Sub

    <Fact>
    Public Sub VersionIsTheBuildTimeOfTheDll()
        ' The "s" format gives yyyy-MM-ddTHH:mm:ss. Its first 16 characters, up to the minutes,
        ' are what sVersion must equal.
        Dim sTime As String = File.GetLastWriteTime(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SydeVik.dll")).ToString("s", Globalization.CultureInfo.CreateSpecificCulture("en-US"))
        Assert.Equal("    The SydeVik.dll was compiled " & sTime, fMyVersion())
        Assert.Equal(sTime.Substring(0, 16), sVersion)
    End Sub

    <Fact>
    Public Sub WrongExtensionAndTooManyDealsAreRefused()
        bShowOnce = False
        Dim sFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(sFolder, "deals.doc"), "")
        ' An unknown extension is refused with the dialog "Error exiting routine", even for an
        ' empty file.
        Assert.False(ConvertFile(Path.Combine(sFolder, "deals.doc")))
        Assert.Equal({"Error exiting routine"}, Titles)

        ' One deal over the limit, in three formats: each is refused once and nothing is written.
        Dim sPpl As String = Path.Combine(NewFolder(), "deals.ppl")
        ' New Byte(n - 1) has n bytes, so this is the size of 193 zero-filled deals, one more than
        ' the 192 the three inputs below are allowed.
        File.WriteAllBytes(sPpl, New Byte(2 + 193 * 772 - 1) {})
        For Each sFile As String In {sPpl, WritePbn(NewFolder(), "deals.pbn", Enumerable.Repeat(Deals(0), 193).ToArray()),
                                     WriteLin(NewFolder(), Enumerable.Repeat(LinDeals(0), 193).ToArray())}
            Assert.False(ConvertFile(sFile))
            Assert.Equal({"Cannot convert"}, Titles)
            ' A refused file leaves the folder holding only the input.
            Assert.Equal({Path.GetFileName(sFile)}, FileNames(Path.GetDirectoryName(sFile)))
        Next
    End Sub

    <Fact>
    Public Sub BoardFiveIsDealerNorthVulnerableNorthSouth()
        Dim sFolder As String = NewFolder()
        Dim sFile As String = Path.Combine(sFolder, "deals.dlm")
        ' This builds boards "Board 01" to "Board 05", each with the same deal, and has no "To
        ' board" line.
        File.WriteAllText(sFile, "[DOCUMENT]" & String.Concat(Enumerable.Range(1, 5).Select(Function(n) vbCrLf & "Board 0" & n.ToString & "=kcmpmihjoifbngmpgimbhikfme001")))
        Assert.True(ConvertFile(sFile))
        Dim sPbn As String() = File.ReadAllLines(Path.Combine(sFolder, "deals.pbn"))
        Dim iBoard As Integer = Array.IndexOf(sPbn, "[Board ""5""]")
        ' Dealer is read at fixed offsets, 5 lines after the Board tag, with Vulnerable at 6. The
        ' test relies on that tag order in the written .pbn.
        Assert.Equal("[Dealer ""N""]", sPbn(iBoard + 5))
        Assert.Equal("[Vulnerable ""NS""]", sPbn(iBoard + 6))
        Assert.Contains("|md|3" & LinDeals(0) & "|rh||ah|Board 5|sv|n|", File.ReadAllText(Path.Combine(sFolder, "deals.lin")))
        Dim bPpl As Byte() = File.ReadAllBytes(Path.Combine(sFolder, "deals.ppl"))
        ' The fifth record starts at 2 + 4 * 772 = 3090, so its bytes 78 and 79 sit at 3168 and
        ' 3169.
        Assert.Equal(New Byte() {0, 1}, New Byte() {bPpl(2 + 4 * 772 + 78), bPpl(2 + 4 * 772 + 79)})
    End Sub

    <Fact>
    Public Sub DealsGivenFromAnotherHandComeOutNorthFirst()
        Dim sHands As String() = Deals(0).Split(" "c)
        For iFirst As Integer = 1 To 3
            ' The hands are rotated to start at the given seat. For iFirst = 2 the deal reads "S:"
            ' followed by the South, West, North and East hands.
            Dim sGiven As String = String.Join(" ", Enumerable.Range(iFirst, 4).Select(Function(n) sHands(n Mod 4)))
            Assert.Equal("[Deal ""N:" & Deals(0) & """]", fNormalizePBNdeal("[Deal """ & "NESW"(iFirst) & ":" & sGiven & """]", False))
        Next
    End Sub

    <Fact>
    Public Sub NameEndingZ1IsWrittenWithHash1()
        Dim sFolder As String = NewFolder()
        Assert.True(ConvertFile(WritePbn(sFolder, "boardsZ1.pbn", Deals(0))))
        ' The Z1 ending becomes "#1" in the .dlm, .lin and .ppl names, while the .txt keeps the
        ' input's name.
        Assert.Equal({"boards#1.dlm", "boards#1.lin", "boards#1.ppl", "boardsZ1.pbn", "boardsZ1.txt"}, FileNames(sFolder))
    End Sub
End Class
