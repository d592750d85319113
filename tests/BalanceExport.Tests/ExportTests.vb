Public Class ExportTests
    <Fact>
    Public Sub StandardExportWritesTheBalanceXmlAndTextFile()
        Dim Company As New Company(Company.Balance)
        Dim Callback = Company.Export(New RecordingCallback())

        Assert.Equal({"Data exported successfully"}, Callback.Messages)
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
        Dim Company As New Company(Company.Balance & "INSERT INTO SAFOPTION VALUES ('Reports', 'RWExportType', 'RWGroup');")
        Dim Group = Path.Combine(Company.Folder, "group")
        Dim Callback = Company.Export(New RecordingCallback())
        Assert.Equal({"RW data folder not found" & vbCrLf}, Callback.Messages)
        Assert.False(File.Exists(Company.FileName & ".xml"))

        Directory.CreateDirectory(Group)
        Using Connection As New SqliteConnection("Data Source=" & Company.Database)
            Connection.Open()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "INSERT INTO SAFOPTION VALUES ('Reports', 'RWFolder', $folder)"
                Command.Parameters.AddWithValue("$folder", Group)
                Command.ExecuteNonQuery()
            End Using
        End Using
        File.WriteAllText(Path.Combine(Group, "other.xml"), "<other/>")
        WriteGroupFile(Path.Combine(Group, "company2.xml"),
            "<Kirje><Konto val=""100000""/><TP val=""""/><TT val=""""/><A val=""""/><R val=""""/><Sum liik=""D"" val=""99.25""/></Kirje>" &
            "<Kirje><Konto val=""300000""/><TP val=""""/><TT val=""""/><A val=""""/><R val=""""/><Sum liik=""K"" val=""0,5""/></Kirje>" &
            "<Kirje><Konto val=""400000""/><TT val=""""/><A val=""""/><R val=""""/><Sum liik=""D"" val=""7""/></Kirje>")
        Callback = Company.Export(New RecordingCallback())
        Assert.Equal({"Data exported successfully"}, Callback.Messages)
        Assert.Contains("<Tabel>" & vbCrLf &
            "<Kirje>" & vbCrLf & "<Konto val=""100000""/>" & vbCrLf & "<TP val=""""/>" & vbCrLf & "<TT val=""""/>" & vbCrLf & "<A val=""""/>" & vbCrLf & "<R val=""""/>" & vbCrLf & "<Sum liik=""D"" val=""1099.25""/>" & vbCrLf & "</Kirje>", Company.Xml())
        Assert.Contains("<Konto val=""300000""/>" & vbCrLf & "<TP val=""""/>" & vbCrLf & "<TT val=""""/>" & vbCrLf & "<A val=""""/>" & vbCrLf & "<R val=""""/>" & vbCrLf & "<Sum liik=""K"" val=""500.00""/>" & vbCrLf & "</Kirje>" & vbCrLf &
            "<Kirje>" & vbCrLf & "<Konto val=""400000""/>" & vbCrLf & "<TT val=""""/>" & vbCrLf & "<A val=""""/>" & vbCrLf & "<R val=""""/>" & vbCrLf & "<Sum liik=""D"" val=""7.00""/>" & vbCrLf & "</Kirje>" & vbCrLf & "</Tabel>", Company.Xml())
        Assert.Contains("400000" & vbTab & "puudub" & vbTab, Company.Text())

        File.Delete(Company.FileName & ".xml")
        File.Delete(Company.FileName & ".txt")
        WriteGroupFile(Path.Combine(Group, "company3.xml"),
            "<Kirje><Konto val=""100000""/><TP val=""""/><TT val=""""/><A val=""""/><R val=""""/><Sum liik=""K"" val=""1""/></Kirje>")
        Callback = Company.Export(New RecordingCallback())
        Assert.Equal({"Accounts conflict. Account:100000"}, Callback.Messages)
        Assert.False(File.Exists(Company.FileName & ".xml"))
    End Sub
End Class
