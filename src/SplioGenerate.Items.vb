Partial Public Class SplioGenerate
    ''' <summary>
    ''' Liste des produits : identifiant, libellé, prix
    ''' </summary>
    ''' <param name="fileName">Fichier à générer</param>
    ''' <returns>Tracés</returns>
    Private Shared Function Products(ByVal fileName As String, ByRef result As String) As Boolean
        ' String.Format runs with the thread's culture, so the decimal separator of the price
        ' follows it; the tests set the invariant culture to get 49.90.
        Return WriteLines(fileName, def.OutputFileType.Products, result,
                          Function(cx) From a In cx.Article
                                       Select String.Format("{0};""{1}"";{2}", a.id, a.libelle, a.pVente))
    End Function

    ''' <summary>
    ''' Lignes des tickets que Orders écrit pour les mêmes jours
    ''' </summary>
    ''' <param name="fileName">Fichier à générer</param>
    ''' <returns>Tracés</returns>
    Private Shared Function OrderItems(ByVal fileName As String, days As Integer, ByRef result As String) As Boolean
        ' Keeps lines whose ticket has a card (idFidel not 0) and bit 2 of optionTicket clear, and
        ' whose Caisse is closed and dated from midnight days ago on: with days = 2, a Caisse at
        ' 00:00 two days ago is kept, one a second earlier is not.
        Return WriteLines(fileName, def.OutputFileType.OrderItems, result,
                          Function(cx) From l In cx.TicketLigne
                                       Join t In cx.Ticket On l.idTicket Equals t.id
                                       Join c In cx.Caisse On t.idCaisse Equals c.id
                                       Where c.date >= Now.Date.AddDays(-days) And c.closed = True And (t.optionTicket And 2) = 0 And t.idFidel <> 0
                                       Select String.Format("{0};{1};{2};{3};{4}", l.idTicket, l.idArticle, l.remise, l.TVA, l.pVente))
    End Function

    ''' <summary>
    ''' Ecrit l'en-tête du type de fichier puis une ligne par résultat de la requête
    ''' </summary>
    Private Shared Function WriteLines(ByVal fileName As String, outputType As def.OutputFileType, ByRef result As String,
                                       query As Func(Of dcSplioDataContext, IQueryable(Of String))) As Boolean
        Try
            Using cx As New dcSplioDataContext(def.gCxString)
                ' Calling query only builds the SQL; it runs when the loop below enumerates it.
                Dim m As IQueryable(Of String) = query(cx)

                Using w As New IO.StreamWriter(fileName, False, Text.Encoding.UTF8)
                    ' The writer has already created or emptied the file, so a missing header for
                    ' this type leaves it empty and First throws into the Catch.
                    w.WriteLine(def.gConfig.headers.First(Function(x) x.OutputType = outputType).FileHeader)

                    For Each s As String In m
                        w.WriteLine(s)
                    Next
                End Using

                ' Count runs the query again as a separate count after the file is closed; that
                ' second result is what gets reported.
                result = String.Format("{0} lignes{1}", m.Count, vbNewLine)
            End Using

            Return True
        Catch ex As Exception
            ' A partly written file is left in place.
            result = ex.Message & vbNewLine
            Return False
        End Try
    End Function
End Class
