' Helpers of the tests: a temporary folder, the files written there, and the dialogs of a call.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Help
    ' Three deals, North first, and the same deals in a .lin file's hand order (S W N E).
    Public ReadOnly Deals As String() = {
        "Q953.85.J532.T42 2.Q7642.A8.AK763 AKJ4.KT9.K76.J98 T876.AJ3.QT94.Q5",
        "732.986.K8.K9875 AKT8654.74.742.A J.KJ53.AQJ6.QT63 Q9.AQT2.T953.J42",
        "J863.A93.KT7.QJ6 A.KT52.J86542.73 KQT972.764.A3.85 54.QJ8.Q9.AKT942"}
    Public ReadOnly LinDeals As String() = {
        "SAKJ4HKT9DK76CJ98,ST876HAJ3DQT94CQ5,SQ953H85DJ532CT42,S2HQ7642DA8CAK763",
        "SJHKJ53DAQJ6CQT63,SQ9HAQT2DT953CJ42,S732H986DK8CK9875,SAKT8654H74D742CA",
        "SKQT972H764DA3C85,S54HQJ8DQ9CAKT942,SJ863HA93DKT7CQJ6,SAHKT52DJ86542C73"}
    Public Titles As New List(Of String)

    Public Function NewFolder() As String
        NewFolder = Path.Combine(Path.GetTempPath(), "sydevik-" & Path.GetRandomFileName())
        Directory.CreateDirectory(NewFolder)
    End Function

    Public Function WritePbn(sFolder As String, sName As String, ParamArray sDeals() As String) As String
        Dim sText As String = "% test" & vbCrLf
        For ii As Integer = 0 To sDeals.GetUpperBound(0)
            sText &= "[Board """ & (ii + 1).ToString & """]" & vbCrLf & "[Deal ""N:" & sDeals(ii) & """]" & vbCrLf & vbCrLf
        Next
        WritePbn = Path.Combine(sFolder, sName)
        File.WriteAllText(WritePbn, sText)
    End Function

    Public Function WriteLin(sFolder As String, ParamArray sDeals() As String) As String
        Dim sText As String = "pn|S,W,N,E|st|"
        For ii As Integer = 0 To sDeals.GetUpperBound(0)
            sText &= "|md|3" & sDeals(ii) & "|rh||ah|Board " & (ii + 1).ToString & "|sv|o|pg||" & vbCrLf
        Next
        WriteLin = Path.Combine(sFolder, "deals.lin")
        File.WriteAllText(WriteLin, sText)
    End Function

    ' The hands of each Deal line of a .pbn file.
    Public Function PbnDeals(sFile As String) As String()
        Return File.ReadAllLines(sFile).Where(Function(s) s.StartsWith("[Deal ""N:")).Select(Function(s) s.Substring(9, 67)).ToArray()
    End Function

    Public Function FileNames(sFolder As String) As String()
        Return Directory.GetFiles(sFolder).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()
    End Function

    ' Converts as the calling program does, with no list or with one, and records the title of
    ' each dialog it shows before closing it.
    Public Function ConvertFile(sFile As String, Optional sTypes As String = Nothing) As Boolean
        bGotTypes = False
        If sTypes IsNot Nothing Then fVELTAZOSendTypesToConvert(sTypes)
        Titles.Clear()
        Dim tick As New Timer With {.Interval = 100}
        AddHandler tick.Tick, Sub()
                                  For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                      Titles.Add(f.Text)
                                      f.Close()
                                  Next
                              End Sub
        tick.Start()
        Try
            Return fKGBdealConvert(sFile)
        Finally
            tick.Dispose()
        End Try
    End Function
End Module
