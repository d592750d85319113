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
End Class
