Imports Xunit
Imports B1_EDI_FileFormat

Public Class FileFormatTests

    ' The format list every job picks its interpreter from: the 43 formats, each under its FormatID.
    <Fact>
    Public Sub FileTypesHoldsThe43FormatsUnderTheirFormatID()
        ' Keys are FormatIDs and values the exact class expected under each; several IDs differ
        ' from their class names (TXT_COL gives Format_MIRELOR, ATGP gives Format__GP), so the
        ' mapping is spelled out rather than derived.
        Dim expected As New Dictionary(Of String, Type) From {
            {"AFP", GetType(Format_AFP)}, {"Agena3000", GetType(Format_Agena3000)},
            {"ASSRECEPTION", GetType(Format_ASSRECEPTION)}, {"Fenbetor", GetType(Format_Fenbetor)},
            {"Pelvalia", GetType(Format_Pelvalia)}, {"BASEEDI", GetType(Format_BaseEDI)},
            {"BASEEDICarton", GetType(Format_BaseEDI_Carton)}, {"BOWE", GetType(Format_BOWE)},
            {"CHRONOPOST", GetType(Format_Chronopost)}, {"CLIENTCALVAREX", GetType(Format_CLIENTCALVAREX)},
            {"TXT_COL", GetType(Format_MIRELOR)}, {"COLIPOSTE", GetType(Format_COLIPOSTE)},
            {"CDE_CALLEVEL", GetType(Format_CommandeCALLEVEL)}, {"TNT", GetType(Format_ConnecteurTNT)},
            {"DPD", GetType(Format_DPD)}, {"EasyRestTicketCaisse", GetType(Format_EasyRestTicketCaisse)},
            {"EasyRestStock", GetType(Format_EasyRestStock)}, {"EasyRestTransfert", GetType(Format_EasyRestTransfert)},
            {"EasyRestClient", GetType(Format_EasyRestClient)}, {"ExportSQL", GetType(Format_ExportSQL)},
            {"EXP_XML", GetType(Format_Exports_XML)}, {"GenTS", GetType(Format_GenerateurTS)},
            {"HLF", GetType(Format_HLF)}, {"LOGWIN", GetType(Format_Logwin)},
            {"NATIXIS", GetType(Format_NATIXIS)}, {"OPTO33_EFACT", GetType(Format_OPTO33_EDIFACT)},
            {"OPTO33_Plat", GetType(Format_OPTO33_Plat)}, {"OpenTrans", GetType(Format_OpenTrans)},
            {"FLUX_CALVAREX", GetType(Format_CALVAREX)}, {"UPS_AUTO_IMP", GetType(Format_UPS)},
            {"XML_MIVAZA", GetType(Format_MIVAZA)}, {"TLR", GetType(Format_TLR)},
            {"TX2", GetType(Format_TX2)}, {"XML_STD", GetType(Format_XML_STD)},
            {"ATGP", GetType(Format__GP)}, {"BaseATGP", GetType(Format__GP_OO)},
            {"OPTO11", GetType(Format_OPTO11)}, {"B1P_OR", GetType(FormatB1POrdreReception)},
            {"TELLEFEN_Commandes", GetType(Format_TELLEFEN_Commandes)}, {"BaseVALVOBEX", GetType(Format_VALVOBEX_OO)},
            {"EUROEDI", GetType(Format_EUROEDI)}, {"WELTARIX", GetType(Format_WELTARIX)},
            {"OASIS", GetType(Format_OASIS)}}

        Dim types As Collection = clsFormatTypeDefinition.FileTypes

        ' The count is checked before the lookups so that an extra, unlisted entry fails the test
        ' even when every expected key is found.
        Assert.Equal(43, types.Count)
        For Each entry In expected
            Assert.True(types.Contains(entry.Key), "FileTypes lacks " & entry.Key)
            ' Entries are read by key from the Collection; the cast throws if an entry is not a
            ' clsFileFormatType.
            Dim format As clsFileFormatType = CType(types(entry.Key), clsFileFormatType)
            ' IsType demands the exact runtime type, so a subclass stored under the wrong key (a
            ' Format_BaseEDI_Carton under BASEEDI) still fails.
            Assert.IsType(entry.Value, format)
            ' The key and the object's own FormatID must agree.
            Assert.Equal(entry.Key, format.FormatID)
        Next
    End Sub

    ' The formats' log of levels when its file can't be written (a folder stands where the file goes, as a file without
    ' rights or on a full disk would fail): the call returns instead of trying the write again and again.
    <Fact>
    Public Sub LevelLogReturnsWhenItsFileCannotBeWritten()
        ' The first call makes sure today's log file of this process exists, so it can be located
        ' below.
        modFileFormatTools.AddLog("Premier message", 6)
        Dim day As String = IO.Path.Combine(IO.Path.GetTempPath(), "logsB1-EDI", Format(Now, "yyyyMMdd"))
        ' Log files end with "_" plus the process id; ordering by last write time picks the newest
        ' when several match.
        Dim logFile As String = IO.Directory.GetFiles(day, "*_" & Process.GetCurrentProcess().Id.ToString & ".log").OrderBy(Function(f) IO.File.GetLastWriteTime(f)).Last()
        IO.File.Delete(logFile)
        ' A folder at the file's exact path makes the next write to it fail.
        IO.Directory.CreateDirectory(logFile)
        Try
            ' AddLog runs on its own task so the test can give up after 10 seconds instead of
            ' hanging the whole run if the call keeps retrying.
            Dim logging As Task = Task.Run(Sub() modFileFormatTools.AddLog("Second message", 6))
            Assert.True(logging.Wait(10000), "AddLog ne rend pas la main")
        Finally
            ' Deleting the folder in Finally lets later logging in this process write its file
            ' again.
            IO.Directory.Delete(logFile)
        End Try
    End Sub

End Class
