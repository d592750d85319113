''' <summary>
''' Drives the RWBalanceExport plug-in end to end through the host's Program.Export against a
''' temporary SQLite company built by Company, and checks the XML and text files it writes and the
''' messages and progress recorded by RecordingCallback. Each test seeds its own database, so
''' options such as RWExportType, RWFolder or DealPartner reach the plug-in only as SAFOPTION rows.
''' Questions are answered from the callback's Answers queue, and an empty queue answers No or
''' Abort. A Company can export more than once, so the files and folders left by one export are the
''' setup for the next.
''' </summary>
Public Class ExportTests
    <Fact>
    Public Sub StandardExportWritesTheBalanceXmlAndTextFile()
        Dim Company As New Company(Company.Balance)
        Dim Callback = Company.Export(New RecordingCallback())

        ' The only message on a clean export is the success notice: no code question is asked,
        ' because only account 200000 requires a partner code and the register supplies it.
        Assert.Equal({"Data exported successfully"}, Callback.Messages)
        ' Year 2025 comes from the balance date 2025-12-31, and registrikood from the GRCOMPANY
        ' row chosen by the Owner option. Account 300000 nets debit 100 against credit 599.5 into
        ' K 499.50, so debits and credits both total 1000.
        Assert.Equal(String.Join(vbCrLf,
            "<?xml version=""1.0"" encoding=""ISO-8859-1""?>",
            "<!DOCTYPE RWSaldoandmik SYSTEM ""saldoandmik_1.0.dtd"">",
            "<RWSaldoandmik aruandeaasta=""2025""",
            "               registrikood=""10000001""",
            "               loomiseKuupaev=""" & Today.ToString("yyyy-MM-dd") & """>",
            "<Tabel>",
            "<Kirje>", "<Konto val=""100000""/>", "<TP val=""""/>", "<TT val=""""/>", "<A val=""""/>", "<R val=""""/>", "<Sum liik=""D"" val=""1000.00""/>", "</Kirje>",
            "<Kirje>", "<Konto val=""200000""/>", "<TP val=""800599""/>", "<TT val=""""/>", "<A val=""""/>", "<R val=""""/>", "<Sum liik=""K"" val=""500.50""/>", "</Kirje>",
            "<Kirje>", "<Konto val=""300000""/>", "<TP val=""""/>", "<TT val=""""/>", "<A val=""""/>", "<R val=""""/>", "<Sum liik=""K"" val=""499.50""/>", "</Kirje>",
            "</Tabel>",
            "</RWSaldoandmik>"), Company.Xml())
        ' The text file shows the same rows with both amount columns and no forced decimals (1000,
        ' 500.5), its lines end with Environment.NewLine rather than vbCrLf, and it ends with a
        ' newline, hence the trailing empty string.
        Assert.Equal(String.Join(Environment.NewLine,
            "Konto" & vbTab & "TP" & vbTab & "TT" & vbTab & "A" & vbTab & "R" & vbTab & "Liik" & vbTab & "DSumma" & vbTab & "KSumma",
            "100000" & vbTab & vbTab & vbTab & vbTab & vbTab & "D" & vbTab & "1000" & vbTab & "0",
            "200000" & vbTab & "800599" & vbTab & vbTab & vbTab & vbTab & "K" & vbTab & "0" & vbTab & "500.5",
            "300000" & vbTab & vbTab & vbTab & vbTab & vbTab & "K" & vbTab & "0" & vbTab & "499.5", ""), Company.Text())
    End Sub

    ''' <summary>
    ''' A group file as this plug-in writes it, with the DOCTYPE at character 46.
    ''' </summary>
    Private Shared Sub WriteGroupFile(ByVal FileName As String, ByVal Records As String)
        File.WriteAllText(FileName, "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & vbCrLf &
            "<!DOCTYPE RWSaldoandmik SYSTEM ""saldoandmik_1.0.dtd"">" & vbCrLf &
            "<RWSaldoandmik><Tabel>" & Records & "</Tabel></RWSaldoandmik>")
    End Sub

    <Fact>
    Public Sub GroupExportMergesTheFolderOrStops()
        ' RWGroup mode is switched on before any RWFolder option exists, so the first export must
        ' fail.
        Dim Company As New Company(Company.Balance & "INSERT INTO SAFOPTION VALUES ('Reports', 'RWExportType', 'RWGroup');")
        Dim Group = Path.Combine(Company.Folder, "group")
        Dim Callback = Company.Export(New RecordingCallback())
        ' The message carries a trailing vbCrLf, and the assertion compares it exactly.
        Assert.Equal({"RW data folder not found" & vbCrLf}, Callback.Messages)
        Assert.False(File.Exists(Company.FileName & ".xml"))

        Directory.CreateDirectory(Group)
        ' The folder path is bound as $folder, so the option row holds it verbatim.
        Company.Execute("INSERT INTO SAFOPTION VALUES ('Reports', 'RWFolder', $folder)", Group)
        ' A file in the folder that is not a group file; the next export still succeeds with it
        ' present.
        File.WriteAllText(Path.Combine(Group, "other.xml"), "<other/>")
        ' The third record has no TP element, and its Sum uses a comma as decimal separator in the
        ' other record.
        WriteGroupFile(Path.Combine(Group, "company2.xml"),
            "<Kirje><Konto val=""100000""/><TP val=""""/><TT val=""""/><A val=""""/><R val=""""/><Sum liik=""D"" val=""99.25""/></Kirje>" &
            "<Kirje><Konto val=""300000""/><TP val=""""/><TT val=""""/><A val=""""/><R val=""""/><Sum liik=""K"" val=""0,5""/></Kirje>" &
            "<Kirje><Konto val=""400000""/><TT val=""""/><A val=""""/><R val=""""/><Sum liik=""D"" val=""7""/></Kirje>")
        Callback = Company.Export(New RecordingCallback())
        Assert.Equal({"Data exported successfully"}, Callback.Messages)
        ' 100000 merges as 1000 + 99.25 = 1099.25 on the debit side.
        Assert.Contains("<Tabel>" & vbCrLf &
            "<Kirje>" & vbCrLf & "<Konto val=""100000""/>" & vbCrLf & "<TP val=""""/>" & vbCrLf & "<TT val=""""/>" & vbCrLf & "<A val=""""/>" & vbCrLf & "<R val=""""/>" & vbCrLf & "<Sum liik=""D"" val=""1099.25""/>" & vbCrLf & "</Kirje>", Company.Xml())
        ' 300000 merges as 499.5 + 0,5 read as 0.5 = 500.00 credit; 400000 exists only in the
        ' group file and is appended after the company's own accounts, still without a TP element.
        Assert.Contains("<Konto val=""300000""/>" & vbCrLf & "<TP val=""""/>" & vbCrLf & "<TT val=""""/>" & vbCrLf & "<A val=""""/>" & vbCrLf & "<R val=""""/>" & vbCrLf & "<Sum liik=""K"" val=""500.00""/>" & vbCrLf & "</Kirje>" & vbCrLf &
            "<Kirje>" & vbCrLf & "<Konto val=""400000""/>" & vbCrLf & "<TT val=""""/>" & vbCrLf & "<A val=""""/>" & vbCrLf & "<R val=""""/>" & vbCrLf & "<Sum liik=""D"" val=""7.00""/>" & vbCrLf & "</Kirje>" & vbCrLf & "</Tabel>", Company.Xml())
        ' In the text file the absent TP of 400000 is written as puudub.
        Assert.Contains("400000" & vbTab & "puudub" & vbTab, Company.Text())

        ' The outputs are removed so that the conflicting export below cannot meet an existing
        ' file and ask about overwriting.
        File.Delete(Company.FileName & ".xml")
        File.Delete(Company.FileName & ".txt")
        ' This file gives 100000 on the credit side while the company has it in debit.
        WriteGroupFile(Path.Combine(Group, "company3.xml"),
            "<Kirje><Konto val=""100000""/><TP val=""""/><TT val=""""/><A val=""""/><R val=""""/><Sum liik=""K"" val=""1""/></Kirje>")
        Callback = Company.Export(New RecordingCallback())
        Assert.Equal({"Accounts conflict. Account:100000"}, Callback.Messages)
        ' A conflict stops the export before anything is written.
        Assert.False(File.Exists(Company.FileName & ".xml"))
    End Sub

    <Fact>
    Public Sub QuestionsDecideWhetherTheExportGoesOn()
        ' 100000 requires all four codes and 200000 the partner code; none is there.
        Dim Company As New Company("INSERT INTO BPBALANCE VALUES (1, '2025-12-31');
            INSERT INTO GRCOMPANY VALUES (1, '10000001', NULL);
            INSERT INTO BRACCOUNT VALUES (1, '100000', 'Y', 'Y', 'Y', 'Y'), (2, '200000', 'N', 'N', 'N', 'Y');
            INSERT INTO BPBALANCEROW VALUES (1, 1, NULL, NULL, NULL, NULL, NULL, 1, 1000, 0), (2, 1, NULL, NULL, NULL, NULL, NULL, 2, 0, 1000);
            INSERT INTO SAFOPTION VALUES ('Owner', 'GRCompany', '1');")
        ' One Yes for each of the four codes that account 100000 requires.
        Dim Callback As New RecordingCallback()
        For i = 1 To 4
            Callback.Answers.Enqueue(MsgBoxResult.Yes)
        Next
        Company.Export(Callback)
        ' Only account 100000 produces questions, one per code in this order, although 200000 also
        ' lacks its partner code.
        Assert.Equal({"Konto nr:100000" & vbCrLf & "Partner code is missing. Continue?",
                      "Konto nr:100000" & vbCrLf & "Activity code is missing. Continue?",
                      "Konto nr:100000" & vbCrLf & "Source code is missing. Continue?",
                      "Konto nr:100000" & vbCrLf & "Cashflow code is missing. Continue?",
                      "Data exported successfully"}, Callback.Messages)
        ' A code that is missing leaves its element out of the XML record, so Sum follows Konto
        ' directly.
        Assert.Contains("<Kirje>" & vbCrLf & "<Konto val=""100000""/>" & vbCrLf & "<Sum liik=""D"" val=""1000.00""/>", Company.Xml())
        Assert.Contains("<Konto val=""200000""/>" & vbCrLf & "<TT val=""""/>", Company.Xml())
        ' In the text file each missing required code becomes puudub, while codes the account does
        ' not require stay empty.
        Assert.Contains("100000" & vbTab & "puudub" & vbTab & "puudub" & vbTab & "puudub" & vbTab & "puudub" & vbTab & "D", Company.Text())
        Assert.Contains("200000" & vbTab & "puudub" & vbTab & vbTab & vbTab & vbTab & "K", Company.Text())

        ' Yes to overwrite, then No to the first missing code; then No to overwrite.
        File.WriteAllText(Company.FileName & ".xml", "old")
        File.WriteAllText(Company.FileName & ".txt", "old")
        Callback = New RecordingCallback()
        Callback.Answers.Enqueue(MsgBoxResult.Yes)
        ' The single queued Yes answers the overwrite question; the empty queue then answers No to
        ' the first code question, which ends the export.
        Company.Export(Callback)
        Assert.Equal({"XML and/or TXT file(s) already exist. Overwrite?", "Konto nr:100000" & vbCrLf & "Partner code is missing. Continue?"}, Callback.Messages)
        Callback = Company.Export(New RecordingCallback())
        ' With no answers, overwrite is refused and no code question follows.
        Assert.Equal({"XML and/or TXT file(s) already exist. Overwrite?"}, Callback.Messages)
        ' Neither refused export wrote anything, so both files still hold what was written before.
        Assert.Equal("old", Company.Xml())
        Assert.Equal("old", Company.Text())
    End Sub

    <Fact>
    Public Sub ExportStopsWithoutFileOnMissingDataOrFailingQuery()
        ' Each pair is seed SQL and the single message expected: a balance with no rows, a company
        ' without REGNO, and a dropped table that makes a query fail.
        For Each Test In {({"INSERT INTO BPBALANCE VALUES (1, '2025-12-31');", "Report has no data."}),
                          ({Company.Balance & "UPDATE GRCOMPANY SET REGNO=NULL;", "Register code is missing."}),
                          ({Company.Balance & "DROP TABLE GBREGISTER3;", "SQL query error"})}
            Dim Company As New Company(Test(0))
            Assert.Equal({Test(1)}, Company.Export(New RecordingCallback()).Messages)
            Assert.False(File.Exists(Company.FileName & ".xml"))
            Assert.False(File.Exists(Company.FileName & ".txt"))
        Next
    End Sub

    <Fact>
    Public Sub DealPartnerGroupsAreLeftOutAndUnequalTotalsAreTold()
        Dim Company As New Company(Company.Balance & "INSERT INTO SAFOPTION VALUES ('Owner', 'DealPartner', '800599');")
        ' With 800599 as deal partner, the 200000 row is left out, leaving debit 1000 against
        ' credit 499.5; the inequality is appended to the success message.
        Assert.Equal({"Data exported successfully" & vbCrLf & "Debit and credit total amounts are not equal."}, Company.Export(New RecordingCallback()).Messages)
        Assert.DoesNotContain("200000", Company.Xml())
        Assert.DoesNotContain("200000", Company.Text())
    End Sub

    <Fact>
    Public Sub NotifyReportsProgressAndCanStopTheExport()
        Dim Company As New Company(Company.Balance)
        ' Notify returns False on the first progress report, which must stop the export without
        ' any message or file.
        Dim Callback As New RecordingCallback With {.StopAt = 1}
        Company.Export(Callback)
        ' The maximum is set through NotifySetMax before the first progress report, so it is
        ' recorded even though the export stops.
        Assert.Equal(7, Callback.Maximum)
        Assert.Empty(Callback.Messages)
        Assert.False(File.Exists(Company.FileName & ".xml"))

        Callback = Company.Export(New RecordingCallback())
        ' The first progress report has empty text; both phases report 50, 75 and 100 percent, and
        ' saving ends with a second, unspaced 100%.
        Assert.Equal({"", "Exporting data... 50 %", "Exporting data... 75 %", "Exporting data... 100 %",
                      "Saving data file...50 %", "Saving data file...75 %", "Saving data file...100 %", "Saving data file...100%"}, Callback.Progress)
    End Sub

    <Fact>
    Public Sub ExportErrorAsksAbortRetryOrIgnore()
        Dim Company As New Company(Company.Balance)
        Dim Callback As New RecordingCallback()
        Callback.Answers.Enqueue(MsgBoxResult.Retry)
        ' The target sits under a folder that does not exist, so writing fails and the plug-in
        ' asks Abort, Retry or Ignore.
        Program.Export(Company.Database, Callback, "1", Path.Combine(Company.Folder, "missing", "exports\balance"))
        ' Retry repeats the failing step once; the empty queue then answers Abort, giving two
        ' messages with the same error code.
        Assert.Equal(2, Callback.Messages.Count)
        Assert.All(Callback.Messages, Sub(Message) Assert.EndsWith(" 76", Message))
    End Sub

    <Fact>
    Public Sub SetOptionsSetsTheFileMaskForABalanceObject()
        Dim Company As New Company(Company.Balance)
        Dim Plugin As ISAFImportExportNET = New RWBalanceExport()
        Assert.True(Plugin.SetOptions(New SqliteConnect(Company.Database).InitObject("BPBALANCE", "", "", "", SAFRecordSetType.SAFSnapShot), "1"))
        Assert.Equal("RW Data Exchange File (*.xml)|*.xml", CStr(ParamsValue(Plugin.Properties, "FileMask")))
        ' Without an object to export, SetOptions returns False.
        Assert.False(Plugin.SetOptions(Nothing, "1"))
    End Sub
End Class
