Imports Xunit

''' <summary>
''' Runs the export as the start joins it, against the stand-ins that stubs/services.sh starts.
''' </summary>
Public Class SplioGenerateTests
    Const FtpDir As String = "/tmp/splio-ftp"
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath, "SplioData")
    Private ReadOnly report As String = IO.Path.Combine(FtpDir, "reports", String.Format("report_privirio_{0:yyyy-MM-dd}.csv", Now))
    Private result As String = ""

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        def.LoadSettings(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SplioExport.xml"))
        For Each t As String In {"CarteFidel", "FournMag", "Article", "Vendeur", "Caisse", "Ticket", "TicketLigne"}
            Sql("DELETE FROM " & t)
        Next
        IO.File.Delete(report)
    End Sub

    Private Sub Sql(ByVal command As String, ParamArray values() As Object)
        Using cx As New dcSplioDataContext(def.gCxString)
            cx.ExecuteCommand(command, values)
        End Using
    End Sub

    Private Function Run(Optional contactsOnly As Boolean = False) As Boolean
        For Each f As String In IO.Directory.GetFiles(FtpDir).Concat(If(IO.Directory.Exists(folder), IO.Directory.GetFiles(folder), {}))
            IO.File.Delete(f)
        Next
        Return If(contactsOnly, SplioGenerate.StartContactGeneration(result), SplioGenerate.StartGeneration(result))
    End Function

    Private Function Lines(ByVal scope As String) As String()
        Return IO.File.ReadAllLines(IO.Directory.GetFiles(folder, "privirio_" & scope & "_syvoza_*.csv").Single())
    End Function

    ''' <summary>The scopes of the export files in a folder, sorted</summary>
    Private Function Scopes(ByVal dir As String) As String()
        Return IO.Directory.GetFiles(dir, "privirio_*").Select(Function(f) IO.Path.GetFileName(f).Split("_"c)(1)).OrderBy(Function(s) s).ToArray
    End Function

    Private Function OptedOut() As Integer()
        Using cx As New dcSplioDataContext(def.gCxString)
            Return cx.CarteFidels.Where(Function(c) c.isMailOptOut).Select(Function(c) c.id).ToArray
        End Using
    End Function

    <Fact>
    Public Sub FullRunWritesSendsAndReadsOptOut()
        Sql("INSERT INTO CarteFidel (id, email) VALUES (1, 'a@b.fr'), (2, 'c@d.fr')")
        Sql("INSERT INTO FournMag VALUES (1, 'Web', 2), (2, 'Paris', 2), (3, 'Fournisseur', 1)")
        Sql("INSERT INTO Article VALUES (10, 'Pull', 49.90)")
        Sql("INSERT INTO Vendeur VALUES (1, 'Dupont', 'Paul')")
        Sql("INSERT INTO Caisse VALUES (1, 2, {0}, 1)", Now.Date)
        Sql("INSERT INTO Ticket VALUES (100, 1, 1, 1, 0, {0}, 120)", #1/1/2026 2:30:00 PM#)
        Sql("INSERT INTO TicketLigne VALUES (100, 10, 5, 20, 120)")
        IO.File.WriteAllLines(report, {"id;email", """2"";c@d.fr"})

        Assert.True(Run(), result)
        Assert.Equal(3, Lines("contacts").Length)
        Assert.Equal({"id;raison_sociale;web", "1;""Web"";True", "2;""Paris"";False"}, Lines("stores"))
        Assert.Equal({"id;libelle;pVente", "10;""Pull"";49.90"}, Lines("products"))
        Assert.Equal(String.Format("100;1;2;{0:yyyy-MM-dd};1430;0;5.00;20.00;120.00;""Dupont Paul""", Now), Lines("orders").Skip(1).Single())
        Assert.Equal({"idTicket;idArticle;remise;TVA;pVente", "100;10;5.00;20.00;120.00"}, Lines("ordersitems"))
        Assert.Equal({"contacts", "orders", "ordersitems", "products", "stores"}, Scopes(FtpDir))
        Assert.Equal({2}, OptedOut())
    End Sub
End Class
