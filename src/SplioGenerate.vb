' Produces the export files for the Splio mailing platform from the loyalty-card database, sends
' them by FTP, and then reads back opt-outs. StartGeneration runs each export in a fixed order:
' contacts, stores, products, orders and order items. Each export writes one ";"-separated CSV
' under a "SplioData" folder in the temp path and reports its trace through a ByRef string. A
' failed step clears the overall success flag but does not stop the later steps. Only the files
' that were written are uploaded. The opt-out report is then downloaded and applied to CarteFidel
' rows.
Imports slTools
Imports slTools.StringUtils
Imports SplioExport.dcSplioDataContext

Partial Public Class SplioGenerate
    Const WITH_EXT_INFO As Boolean = False
    ''' <summary>
    ''' Result of LoadExtendedInfo: Result stays empty on success and otherwise holds the error
    ''' text, Data maps each line's first field to the rest of that line, and EmptyLine is a run of
    ''' separators with the same column count as one Data value.
    ''' </summary>
    Private Class ExtInfoResult
        Public Result As String = ""
        Public Data As New Dictionary(Of String, String)
        Public EmptyLine As String = ""
    End Class
    ''' <summary>
    ''' Démarre le processus de génération complet
    ''' </summary>
    ''' <param name="result">En sortie : traces</param>
    ''' <returns>false si une erreur est survenue. En sortie : traces</returns>
    ''' <remarks></remarks>
    Public Shared Function StartGeneration(ByRef result As String) As Boolean
        ' res is reused by every step, so each step's trace is copied into result right after that
        ' step and before the next one overwrites it.
        Dim res As String = ""
        Dim bGeneration As Boolean = True
        Dim tmpFile As String
        Dim aToSendFiles As New List(Of String)

        result = String.Format("{0}: Début génération.{1}{2}", Now, vbNewLine, vbNewLine)
        'Générer les différents fichiers
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath, "SplioData")
        If Not IO.Directory.Exists(folder) Then
            IO.Directory.CreateDirectory(folder)
        End If

        'Contacts
        tmpFile = IO.Path.Combine(folder, GetFileName("contacts"))
        Dim days As Integer = 0
        ' Provision for generating a whole file if necessary
        If def.gConfig.GenerateAllFidel Then
            ' When a full export is configured, the contacts window becomes 5000 days back instead
            ' of the configured DaysToGenerate; orders and order items below still use
            ' DaysToGenerate.
            days = 5000
        Else
            days = def.gConfig.DaysToGenerate
        End If
        ' Contacts appends to res rather than assigning it, which relies on res still being empty
        ' at this point.
        If Contacts(tmpFile, days, res) Then
            aToSendFiles.Add(tmpFile)
        Else
            bGeneration = False
        End If
        result &= String.Format("{0}: contacts résultat génération: {1}{2}{3}", Now, vbNewLine, res, vbNewLine)

        'Stores
        tmpFile = IO.Path.Combine(folder, GetFileName("stores"))
        If Stores(tmpFile, res) Then
            aToSendFiles.Add(tmpFile)
        Else
            bGeneration = False
        End If
        result &= String.Format("{0}: stores résultat génération: {1}{2}{3}", Now, vbNewLine, res, vbNewLine)

        'Products
        tmpFile = IO.Path.Combine(folder, GetFileName("products"))
        If Products(tmpFile, res) Then
            aToSendFiles.Add(tmpFile)
        Else
            bGeneration = False
        End If
        result &= String.Format("{0}: products résultat génération: {1}{2}{3}", Now, vbNewLine, res, vbNewLine)

        'Orders
        tmpFile = IO.Path.Combine(folder, GetFileName("orders"))
        If Orders(tmpFile, def.gConfig.DaysToGenerate, res) Then
            aToSendFiles.Add(tmpFile)
        Else
            bGeneration = False
        End If
        result &= String.Format("{0}: orders résultat génération: {1}{2}{3}", Now, vbNewLine, res, vbNewLine)

        'Ordersitems
        tmpFile = IO.Path.Combine(folder, GetFileName("ordersitems"))
        If OrderItems(tmpFile, def.gConfig.DaysToGenerate, res) Then
            aToSendFiles.Add(tmpFile)
        Else
            bGeneration = False
        End If
        result &= String.Format("{0}: ordersitems résultat génération: {1}{2}{3}", Now, vbNewLine, res, vbNewLine)

        ' aToSendFiles.Count is converted to Boolean, so the upload runs only when transfer is
        ' enabled and at least one file was generated; a failed generation step therefore leaves
        ' its file out of the upload.
        If def.gConfig.FTPDoTransfer AndAlso aToSendFiles.Count Then
            If Not SplioFTP.Upload(aToSendFiles, res) Then
                bGeneration = False
            End If
            result &= String.Format("{0}: Transfer: {1}{2}{3}", Now, vbNewLine, res, vbNewLine)
        End If

        'Lecture OptOut
        tmpFile = IO.Path.Combine(folder, "optout.csv")
        ' The opt-out import runs after the upload whether or not the earlier steps succeeded, and
        ' its failure also makes the whole run return False.
        If Not ReadOptOut(tmpFile, res) Then
            bGeneration = False
        End If
        result &= String.Format("{0}: OptOut résultat intégration: {1}{2}{3}", Now, vbNewLine, res, vbNewLine)

        Return bGeneration

    End Function

    ''' <summary>
    ''' Contacts-only run with a one-day window, so the result takes in cards modified since
    ''' yesterday's midnight, followed by the same conditional upload as StartGeneration; stores,
    ''' products, orders and opt-outs are not touched.
    ''' </summary>
    Public Shared Function StartContactGeneration(ByRef result As String) As Boolean
        Dim res As String = ""
        Dim bGeneration As Boolean = True
        Dim tmpFile As String
        Dim aToSendFiles As New List(Of String)

        result = String.Format("{0}: Début génération.{1}{2}", Now, vbNewLine, vbNewLine)
        'Générer les différents fichiers
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath, "SplioData")
        If Not IO.Directory.Exists(folder) Then
            IO.Directory.CreateDirectory(folder)
        End If

        'Contacts
        tmpFile = IO.Path.Combine(folder, GetFileName("contacts"))
        If Contacts(tmpFile, 1, res) Then
            aToSendFiles.Add(tmpFile)
        Else
            bGeneration = False
        End If
        result &= String.Format("{0}: contacts résultat génération: {1}{2}{3}", Now, vbNewLine, res, vbNewLine)

        If def.gConfig.FTPDoTransfer AndAlso aToSendFiles.Count Then
            If Not SplioFTP.Upload(aToSendFiles, res) Then
                bGeneration = False
            End If
            result &= String.Format("{0}: Transfer: {1}{2}{3}", Now, vbNewLine, res, vbNewLine)
        End If

        Return bGeneration

    End Function

    ''' <summary>
    ''' Contacts
    ''' </summary>
    ''' <param name="fileName">fichier à générer</param>
    ''' <param name="result">résultat</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function Contacts(ByVal fileName As String, days As Integer, ByRef result As String) As Boolean
        'Vérifier que la configuration est OK
        Dim nExpected As Integer = def.gConfig.headers.First(Function(x) x.OutputType = def.OutputFileType.Contacts).FileHeader.Split(";"c).Count
        ' These First calls are outside the Try, so a missing Contacts header entry throws
        ' InvalidOperationException to the caller instead of returning False.
        Dim nExpectedSQL As Integer = def.gConfig.headers.First(Function(x) x.OutputType = def.OutputFileType.Contacts).SyvozaFields.Split(";"c).Count
        Dim nBonusOrExtendedInfo As Integer = 0

        ' nBonusOrExtendedInfo is 0, so the header and SyvozaFields must have the same number of
        ' ";"-separated names, or no file is written.
        If nExpected <> nExpectedSQL + nBonusOrExtendedInfo Then
            result &= "Erreur dans le nombre de colonnes de données de contacts reçues:" & vbNewLine
            result &= String.Format("{0} colonnes de sorties configurées. {1} colonnes Syvoza. {2} reçues.", nExpected, nExpectedSQL, nBonusOrExtendedInfo) & vbNewLine
            Return False
        End If

        Try
            Using cx As New dcSplioDataContext(def.gCxString)
                ' A 600-second command timeout is used here and in Orders for the large reads.
                cx.CommandTimeout = 600
                ' Filters on dateModif from midnight minus days. For example, days = 1 keeps cards
                ' modified since the start of yesterday.
                Dim cartes As IQueryable(Of CarteFidel) = (From f As CarteFidel In cx.CarteFidels
                                Where f.dateModif >= Now.Date.AddDays(-days)
                                Select f)

                ' Maps the numeric title code to its label; a code outside 0 to 4 throws
                ' KeyNotFoundException, which the outer Catch turns into a False result for the
                ' whole file.
                Dim intitule As New Dictionary(Of Short, String) From {
                                                          {0, ""},
                                                          {1, "Mr"},
                                                          {2, "Mme"},
                                                          {3, "Mlle"},
                                                          {4, "Société"}}

                ' Overwrites any existing file (append = False) and writes UTF-8 with a byte-order
                ' mark; the header line comes from configuration, not from the column list below.
                Using w As New IO.StreamWriter(fileName, False, Text.Encoding.UTF8)
                    w.WriteLine(def.gConfig.headers.First(Function(x) x.OutputType = def.OutputFileType.Contacts).FileHeader)

                    For Each cf As CarteFidel In cartes
                        Dim moisNaiss As Integer
                        Dim anneNaiss As Integer
                        ' moisNaiss packs month and two-digit year as month*100+year. For example,
                        ' 1285 gives month 12 and year 85. A null value writes 0 for both.
                        If cf.moisNaiss IsNot Nothing Then
                            moisNaiss = cf.moisNaiss \ 100
                            anneNaiss = cf.moisNaiss Mod 100
                        Else
                            moisNaiss = 0
                            anneNaiss = 0
                        End If

                        ' Only CRLF pairs are replaced, so each card stays on a single CSV line
                        ' when observations span several lines.
                        Dim strObservations As String = If(cf.observations IsNot Nothing, cf.observations.Replace(vbNewLine, " - "), "")
                        ' The mail opt-out flag is written as "-0" when set and "+0" otherwise;
                        ' the raw isMailOptOut Boolean is also written again at the end of the
                        ' line.
                        Dim optOut As String = If(cf.isMailOptOut, "-0", "+0")
                        ' Text columns are wrapped in double quotes; the four Format calls are
                        ' joined so that their 28 columns match the configured header in order.
                        Dim data As String = String.Format("{0};{1};{2};""{3}"";""{4}"";{5};{6:yyyy-MM-dd};{7};{8:yyyy-MM-dd};",
                         cf.email, cf.id, cf.numInterne, cf.prenom, cf.nom, cf.mobileNorm, cf.dateCreation, optOut, cf.dateModif) & String.Format("{0};{1};{2};""{3}"";""{4}"";""{5}"";""{6}"";""{7}"";",
                         intitule(cf.intitule), cf.idMag, cf.telNorm, cf.adr, cf.adr2, cf.cp, cf.ville, cf.pays) &
                         String.Format("{0};{1};{2};""{3}"";", moisNaiss, anneNaiss, cf.anneeNaiss, strObservations) &
                         String.Format("{0};{1};{2};{3};{4};{5};{6}",
                         cf.nbrPassages, cf.nbrArticles, cf.totMontant, cf.isWrongMobile, cf.isOptOut, cf.isMailOptOut, cf.provenance)

                        w.WriteLine(data)
                    Next
                End Using

                ' cartes is still a query, so Count sends a separate COUNT query after the file
                ' has been written.
                result &= String.Format("{0} lignes{1}", cartes.Count, vbNewLine)
            End Using

            Return True
        Catch ex As Exception
            result &= ex.Message & vbNewLine
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Liste des magasins
    ''' </summary>
    ''' <param name="fileName">Fichier à générer</param>
    ''' <returns>Tracés</returns>
    ''' <remarks></remarks>
    Private Shared Function Stores(ByVal fileName As String, ByRef result As String) As Boolean
        Try
            Using cx As New dcSplioDataContext(def.gCxString)
                ' The third column is the Boolean result of comparing the store id with the web
                ' store id, written as True or False. Only FournMag rows of type 2 are exported.
                Dim m As IQueryable(Of String) = (From fm In cx.FournMag
                                Where fm.type = 2
                                Select String.Format("{0};""{1}"";{2}", fm.id, fm.raison_sociale, fm.id = def.gConfig.idMagWeb))

                Using w As New IO.StreamWriter(fileName, False, Text.Encoding.UTF8)
                    w.WriteLine(def.gConfig.headers.First(Function(x) x.OutputType = def.OutputFileType.Stores).FileHeader)

                    For Each s As String In m
                        w.WriteLine(s)
                    Next
                End Using

                ' Stores assigns result instead of appending to it, unlike Contacts.
                result = String.Format("{0} lignes{1}", m.Count, vbNewLine)
            End Using

            Return True
        Catch ex As Exception
            result = ex.Message & vbNewLine
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Liste des ordres : concatène la liste des achats sur une seule ligne
    ''' </summary>
    ''' <param name="fileName">Fichier à générer</param>
    ''' <returns>Tracés</returns>
    ''' <remarks></remarks>
    Private Shared Function Orders(ByVal fileName As String, days As Integer, ByRef result As String) As Boolean
        result = ""

        Try
            Using cx As New dcSplioDataContext(def.gCxString)
                cx.CommandTimeout = 600
                'Clôturer les vieilles caisses ouvertes (avant hier)
                Dim caisses2C As IQueryable(Of Caisse) = (From c As Caisse In cx.Caisse
                                                      Where c.idMag = def.gConfig.idMagWeb And
                                                            c.closed = False And
                                                            c.date <= Now.AddDays(-1))
                ' Count and the For Each each run the query; SubmitChanges saves all the closed
                ' flags in one batch.
                Dim c2c As Integer = caisses2C.Count
                If c2c <> 0 Then
                    For Each C As Caisse In caisses2C
                        C.closed = True
                    Next
                    cx.SubmitChanges()
                    result &= String.Format("{0} caisses internet ont été clôturées{1}", c2c, vbNewLine)
                End If

                'Jointure Tickets / Caisses sur ID
                Dim tickets = (
                    From t In cx.Ticket
                    Join c In cx.Caisse On t.idCaisse Equals c.id
                    Where c.date >= Now.Date.AddDays(-days) And c.closed = True And (t.optionTicket And 2) = 0 And t.idFidel <> 0
                    Select t.id, t.idFidel, c.idMag, c.date, t.heure, t.montant, Vendeur = String.Format("{0} {1}", t.Vendeur.nom, t.Vendeur.prenom)
                    )

                'Liste des articles spéciaux (note de frais, etc) pouvant impacter le nombre d'article ou le Total d'achat mais devant être ajoutés au montant du ticket
                Dim aSpeArt As List(Of Long)
                ' idArtSpeciaux is a ";"-separated list of article ids; a non-numeric entry makes
                ' CLng throw, and the Catch fails the whole orders file.
                If Not String.IsNullOrEmpty(def.gConfig.idArtSpeciaux) Then
                    aSpeArt = def.gConfig.idArtSpeciaux.Split(";"c).ToList.ConvertAll(Function(s) CLng(s))
                Else
                    aSpeArt = New List(Of Long)
                End If

                Dim lignes = (From l In cx.TicketLigne
                              Select l.idTicket, l.idArticle, l.remise, l.TVA, l.pVente)

                Using w As New IO.StreamWriter(fileName, False, Text.Encoding.UTF8)
                    w.WriteLine(def.gConfig.headers.First(Function(x) x.OutputType = def.OutputFileType.Orders).FileHeader)

                    For Each t In tickets
                        Dim tot As Decimal = 0
                        Dim remise As Decimal = 0
                        Dim tva As Decimal = 0
                        ' lignes is still a query, so this Where sends one database query per ticket.
                        For Each l In lignes.Where(Function(tl) tl.idTicket = t.id)
                            If l.remise IsNot Nothing Then
                                remise += l.remise
                            End If
                            ' Extracts the tax part from a tax-inclusive price. For example,
                            ' pVente 120 at TVA 20 gives 24 / 1.2 = 20.
                            tva += (l.pVente * l.TVA / 100) / (1 + l.TVA / 100)
                            ' tot sums only the special articles, so it is 0 for a ticket without
                            ' any; the ticket amount is written separately in column 9.
                            If aSpeArt.Contains(l.idArticle) Then
                                tot += l.pVente
                            End If
                        Next

                        ' Only the tax column is formatted with two decimals (N2); tot, remise and
                        ' montant use the default Decimal format.
                        w.WriteLine(String.Format("{0};{1};{2};{3:yyyy-MM-dd};{4:HHmm};{5};{6};{7:N2};{8};""{9}""",
                                              t.id, t.idFidel, t.idMag, t.date, t.heure, tot, remise, tva, t.montant, t.Vendeur))
                    Next
                End Using

                ' Counts the joined ticket query again, separately from the loop above.
                result &= String.Format("{0} lignes{1}", tickets.Count, vbNewLine)
            End Using

            Return True
        Catch ex As Exception
            result &= ex.Message & vbNewLine
            Return False
        End Try
    End Function

    Private Shared Function GetFileName(ByVal scope As String) As String
        ' Both placeholders use Now, giving names such as
        ' privirio_orders_syvoza_yyyyMMdd_HHmm.csv; files from one run share the same minute stamp
        ' and differ only by scope.
        Return String.Format("privirio_{0}_syvoza_{1:yyyyMMdd}_{2:HHmm}.csv", scope, Now, Now)
    End Function

    Private Shared Function LoadExtendedInfo(ByVal fileName As String, ByVal extInfoFile As String) As ExtInfoResult
        Dim eir As ExtInfoResult = New ExtInfoResult

        ' Delete any stale file
        If IO.File.Exists(extInfoFile) Then
            ' Deleting first ensures a failed download cannot leave an older file to be parsed.
            IO.File.Delete(extInfoFile)
        End If

        Dim tmp As String = ""
        If Not PrestaShopFTP.Download(fileName, extInfoFile, tmp) Then
            eir.Result = String.Format("Error downloading extended info file {0}: {1}{2}{3}", fileName, vbNewLine, tmp, vbNewLine)
            Return eir
        End If

        Try
            If IO.File.Exists(extInfoFile) Then
                Using sr As IO.StreamReader = New IO.StreamReader(extInfoFile)
                    ' Skip header
                    sr.ReadLine()
                    ' Each line is split at its first ";": the key is the text before it with
                    ' quotes removed, and the value is the remainder. The first occurrence of a
                    ' key wins, and later duplicates are ignored.
                    While sr.Peek >= 0
                        Dim l As String = sr.ReadLine()
                        ' A line without ";" gives n = -1, and Substring throws; the Catch then
                        ' records the error in Result.
                        Dim n As Integer = l.IndexOf(";")
                        Dim k As String = l.Substring(0, n).Replace("""", "")

                        If Not eir.Data.ContainsKey(k) Then
                            eir.Data.Add(k, l.Substring(n + 1))
                        End If
                    End While
                End Using
            End If

            ' Prepare a header info for contacts that have no orders yet
            Dim nCol As Integer = eir.Data.First.Value.Split(";"c).Length - 1
            eir.EmptyLine = New String(";"c, nCol)

        Catch ex As Exception
            eir.Result = String.Format("Error processing extended info file {0}: {1}{2}{3}", fileName, vbNewLine, ex.Message, vbNewLine)
        End Try

        Return eir

    End Function

    Private Shared Function ReadOptOut(filename As String, ByRef result As String) As Boolean
        result = ""
        Dim bOk As Boolean

        ' The remote report name is built from today's date, so only today's report is read.
        Dim sRemote = String.Format("{0}/report_privirio_{1:yyyy-MM-dd}.csv", def.gConfig.SplioFTPOptOutDir, Now)
        ' On a failed download, result keeps whatever Download wrote to it and the function
        ' returns False without touching the database.
        If SplioFTP.Download(sRemote, filename, result) Then
            bOk = True

            Using cx As New dcSplioDataContext(def.gCxString)

                Using optout As New IO.StreamReader(filename)
                    optout.ReadLine() 'en-tête
                    While optout.Peek >= 0
                        ' Errors are caught per line, so a bad line is logged and makes the result
                        ' False while the remaining lines are still processed.
                        Try
                            ' Only the first field is used, with quotes stripped, as the card id.
                            Dim idCF As Integer = CInt(optout.ReadLine.Split(";"c)(0).Replace("""", ""))
                            ' The id is passed as a {0} parameter of ExecuteCommand, and each line
                            ' is sent as its own UPDATE.
                            cx.ExecuteCommand("UPDATE CarteFidel SET isMailOptOut = 1 WHERE id = {0}", idCF)
                        Catch ex As Exception
                            result &= "Erreur lecture OptOut: " & ex.Message & vbNewLine
                            bOk = False
                        End Try
                    End While
                End Using
            End Using
        Else
            Return False
        End If

        Return bOk
    End Function

End Class
