Imports Xunit

''' <summary>
''' Runs the export as the start joins it, against the stand-ins that stubs/services.sh starts.
''' </summary>
Public Class SplioGenerateTests
    ''' <summary>
    ''' The FTP server's directory, read directly to check uploads; the opt-out report is read from
    ''' its reports subfolder.
    ''' </summary>
    Const FtpDir As String = "/tmp/splio-ftp"
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath, "SplioData")
    ''' <summary>
    ''' Named with today's date, fixed when the instance is built.
    ''' </summary>
    Private ReadOnly report As String = IO.Path.Combine(FtpDir, "reports", String.Format("report_privirio_{0:yyyy-MM-dd}.csv", Now))
    Private result As String = ""

    Public Sub New()
        ' Invariant culture makes decimals format with a dot, as the expected strings assume.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        ' xUnit builds a new instance per test, so reloading here undoes the gConfig changes of
        ' earlier tests, and the deletes below empty every table.
        def.LoadSettings(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SplioExport.xml"))
        For Each t As String In {"CarteFidel", "FournMag", "Article", "Vendeur", "Caisse", "Ticket", "TicketLigne"}
            Sql("DELETE FROM " & t)
        Next
        ' File.Delete ignores a missing file; tests that need the report write it themselves.
        IO.File.Delete(report)
    End Sub

    Private Sub Sql(ByVal command As String, ParamArray values() As Object)
        Using cx As New dcSplioDataContext(def.gCxString)
            ' ExecuteCommand turns {0}, {1} and so on into parameters, so dates are passed as
            ' values instead of text.
            cx.ExecuteCommand(command, values)
        End Using
    End Sub

    Private Function Run(Optional contactsOnly As Boolean = False) As Boolean
        ' Both folders are emptied so Lines and Scopes see only this run's files; the local folder
        ' may not exist before the first run.
        For Each f As String In IO.Directory.GetFiles(FtpDir).Concat(If(IO.Directory.Exists(folder), IO.Directory.GetFiles(folder), {}))
            IO.File.Delete(f)
        Next
        Return If(contactsOnly, SplioGenerate.StartContactGeneration(result), SplioGenerate.StartGeneration(result))
    End Function

    Private Function Lines(ByVal scope As String) As String()
        ' Single fails unless exactly one file for the scope exists.
        Return IO.File.ReadAllLines(IO.Directory.GetFiles(folder, "privirio_" & scope & "_syvoza_*.csv").Single())
    End Function

    ''' <summary>The scopes of the export files in a folder, sorted</summary>
    Private Function Scopes(ByVal dir As String) As String()
        ' The scope is the second part split on "_": privirio_contacts_syvoza_x.csv gives
        ' contacts.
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
        ' The report marks card 2, its id in quotes; after the run only card 2 is opted out.
        IO.File.WriteAllLines(report, {"id;email", """2"";c@d.fr"})

        Assert.True(Run(), result)
        Assert.Equal(3, Lines("contacts").Length)
        Assert.Equal({"id;raison_sociale;web", "1;""Web"";True", "2;""Paris"";False"}, Lines("stores"))
        Assert.Equal({"id;libelle;pVente", "10;""Pull"";49.90"}, Lines("products"))
        ' The ticket time 14:30 appears as 1430, and the expected date is today's, the day of its
        ' Caisse, not the ticket's.
        Assert.Equal(String.Format("100;1;2;{0:yyyy-MM-dd};1430;0;5.00;20.00;120.00;""Dupont Paul""", Now), Lines("orders").Skip(1).Single())
        Assert.Equal({"idTicket;idArticle;remise;TVA;pVente", "100;10;5.00;20.00;120.00"}, Lines("ordersitems"))
        Assert.Equal({"contacts", "orders", "ordersitems", "products", "stores"}, Scopes(FtpDir))
        ' Each uploaded file must match its local copy byte for byte.
        Assert.All(IO.Directory.GetFiles(FtpDir), Sub(f) Assert.Equal(IO.File.ReadAllBytes(IO.Path.Combine(folder, IO.Path.GetFileName(f))), IO.File.ReadAllBytes(f)))
        Assert.Equal({2}, OptedOut())
    End Sub
    <Fact>
    Public Sub ContactsWindowAndColumns()
        def.gConfig.DaysToGenerate = 2
        ' With DaysToGenerate 2, card 1, changed at midnight two days ago, is kept, while card 2,
        ' a second earlier, and card 3 are not.
        Sql("INSERT INTO CarteFidel (id, intitule, moisNaiss, isMailOptOut, observations, dateModif) VALUES (1, 1, 1285, 1, {0}, {1}), (2, 2, NULL, 0, NULL, {2}), (3, 0, NULL, 0, NULL, {3})",
            "a" & vbNewLine & "b", Now.Date.AddDays(-2), Now.Date.AddDays(-2).AddSeconds(-1), Now.Date.AddDays(-1000))
        Run()
        Dim f As String() = Lines("contacts").Skip(1).Single.Split(";"c)
        ' Card 1 is the only line; its observations come out in quotes with the line break
        ' replaced by " - ".
        Assert.Equal({"1", "-0", "Mr", "12", "85", """a - b"""}, {f(1), f(7), f(9), f(17), f(18), f(20)})

        ' GenerateAllFidel ignores the window: all three cards plus the header.
        def.gConfig.GenerateAllFidel = True
        Run()
        Assert.Equal(4, Lines("contacts").Length)
        f = Lines("contacts").Single(Function(l) l.Split(";"c)(1) = "2").Split(";"c)
        Assert.Equal({"+0", "Mme", "0", "0"}, {f(7), f(9), f(17), f(18)})
    End Sub

    <Fact>
    Public Sub ContactOnlyRunSendsContactsSinceYesterday()
        def.gConfig.DaysToGenerate = 5
        ' A contacts-only run takes cards from yesterday midnight regardless of DaysToGenerate 5:
        ' card 1 is kept, card 2 a second earlier is not, and no other file is made or sent.
        Sql("INSERT INTO CarteFidel (id, dateModif) VALUES (1, {0}), (2, {1})", Now.Date.AddDays(-1), Now.Date.AddDays(-1).AddSeconds(-1))
        Assert.True(Run(True), result)
        Assert.Equal(2, Lines("contacts").Length)
        Assert.Equal({"contacts"}, Scopes(folder))
        Assert.Equal({"contacts"}, Scopes(FtpDir))
    End Sub

    <Fact>
    Public Sub OrdersCloseOldWebCaissesAndSumTicketLines()
        def.gConfig.idArtSpeciaux = "900;901"
        ' Caisse 1, store 1, yesterday and open, must end closed, while Caisse 2 of the same
        ' store, dated now, stays open.
        Sql("INSERT INTO Caisse VALUES (1, 1, {0}, 0), (2, 1, {1}, 0), (3, 2, {0}, 0), (4, 2, {1}, 1), (5, 2, {2}, 1)", Now.Date.AddDays(-1), Now, Now.Date.AddDays(-1).AddSeconds(-1))
        Sql("INSERT INTO Ticket (id, idCaisse, idFidel, optionTicket, heure) VALUES (100, 1, 1, 0, {0}), (101, 4, 1, 2, {0}), (102, 4, 0, 0, {0}), (103, 4, 2, 1, {0}), (104, 2, 1, 0, {0}), (105, 3, 1, 0, {0}), (106, 5, 1, 0, {0})", Now)
        Sql("INSERT INTO TicketLigne VALUES (100, 10, 5, 20, 120), (100, 900, NULL, 0, 7), (100, 901, 2, 10, 11), (101, 10, 0, 20, 60), (102, 10, 0, 20, 60), (104, 10, 0, 20, 60), (106, 10, 0, 20, 60)")
        Run()
        Dim orders As String()() = Lines("orders").Skip(1).Select(Function(l) l.Split(";"c)).ToArray
        ' Only tickets 100 and 103 qualify: 101 has bit 2 set, 102 has no card, 104 and 105 sit in
        ' open Caisses, and 106 in a Caisse dated just before yesterday.
        Assert.Equal({"100", "103"}, orders.Select(Function(o) o(0)).OrderBy(Function(s) s))
        Assert.Equal({"18.00", "7.00", "21.00"}, orders.First(Function(o) o(0) = "100").Skip(5).Take(3))
        ' All three lines of ticket 100 are listed, special articles 900 and 901 included; ticket
        ' 103 has none.
        Assert.Equal({"100", "100", "100"}, Lines("ordersitems").Skip(1).Select(Function(l) l.Split(";"c)(0)))
        Using cx As New dcSplioDataContext(def.gCxString)
            Assert.Equal({1, 4, 5}, cx.Caisse.Where(Function(c) c.closed).Select(Function(c) c.id).OrderBy(Function(i) i))
        End Using
    End Sub

    <Fact>
    Public Sub NothingSentWhenTransferIsOff()
        ' With transfer off the five files are still written locally but none reach the FTP
        ' directory.
        def.gConfig.FTPDoTransfer = False
        Run()
        Assert.Equal(5, Scopes(folder).Length)
        Assert.Empty(IO.Directory.GetFiles(FtpDir))
    End Sub

    <Fact>
    Public Sub ContactsColumnCountMismatchSkipsOnlyContacts()
        ' An extra header column makes only the contacts file fail; the run returns False while
        ' the other four files are still written and sent.
        def.gConfig.headers.First(Function(h) h.OutputType = def.OutputFileType.Contacts).FileHeader &= ";extra"
        IO.File.WriteAllLines(report, {"id;email"})
        Assert.False(Run())
        Assert.Contains("Erreur dans le nombre de colonnes", result)
        Assert.Equal({"orders", "ordersitems", "products", "stores"}, Scopes(folder))
        Assert.Equal({"orders", "ordersitems", "products", "stores"}, Scopes(FtpDir))
    End Sub

    <Fact>
    Public Sub UnknownIntituleAndBadSpecialArticlesFailTheirFiles()
        ' The trailing ";" makes the special article list fail the orders file and intitule 9
        ' fails contacts; the other three are still sent.
        def.gConfig.idArtSpeciaux = "900;"
        Sql("INSERT INTO CarteFidel (id, intitule) VALUES (1, 9)")
        IO.File.WriteAllLines(report, {"id;email"})
        Assert.False(Run())
        Assert.Equal({"ordersitems", "products", "stores"}, Scopes(FtpDir))
    End Sub

    <Fact>
    Public Sub BadOrMissingOptOutReportFailsTheRun()
        Sql("INSERT INTO CarteFidel (id) VALUES (1), (2)")
        ' The bad row "x;bad" fails the run, yet the valid row after it still opts out card 2.
        IO.File.WriteAllLines(report, {"id;email", "x;bad", """2"";c@d.fr"})
        Assert.False(Run())
        Assert.Contains("Erreur lecture OptOut", result)
        Assert.Equal({2}, OptedOut())

        IO.File.Delete(report)
        ' Without any report the run fails too, though all five files are still sent.
        Assert.False(Run())
        Assert.Equal(5, Scopes(FtpDir).Length)
    End Sub
End Class
