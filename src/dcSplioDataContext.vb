Imports System.Data.Linq
Imports System.Data.Linq.Mapping

''' <summary>
''' Base fidélité et ventes (LINQ to SQL), ouverte par MySqlConnector
''' </summary>
Partial Public Class dcSplioDataContext
    Inherits DataContext

    Public Sub New(ByVal connection As String)
        ' Each context gets a new MySqlConnection built from the string; callers pass
        ' def.gCxString and wrap the context in Using.
        MyBase.New(New MySqlConnector.MySqlConnection(connection))
    End Sub

    ''' <summary>
    ''' Each table property returns GetTable for its type; queries through them become SQL against
    ''' the table named in that class's Table attribute.
    ''' </summary>
    Public ReadOnly Property CarteFidels As Table(Of CarteFidel)
        Get
            Return GetTable(Of CarteFidel)()
        End Get
    End Property

    Public ReadOnly Property FournMag As Table(Of FournMag)
        Get
            Return GetTable(Of FournMag)()
        End Get
    End Property

    Public ReadOnly Property Caisse As Table(Of Caisse)
        Get
            Return GetTable(Of Caisse)()
        End Get
    End Property

    Public ReadOnly Property Ticket As Table(Of Ticket)
        Get
            Return GetTable(Of Ticket)()
        End Get
    End Property

    Public ReadOnly Property TicketLigne As Table(Of TicketLigne)
        Get
            Return GetTable(Of TicketLigne)()
        End Get
    End Property

    Public ReadOnly Property Article As Table(Of Article)
        Get
            Return GetTable(Of Article)()
        End Get
    End Property
End Class

<Table(Name:="CarteFidel")>
Partial Public Class CarteFidel
    ''' <summary>
    ''' The Column attributes carry no names, so each property name must match its column; among the
    ''' non-string columns only moisNaiss and anneeNaiss accept NULL.
    ''' </summary>
    <Column(IsPrimaryKey:=True)> Public Property id As Integer
    <Column> Public Property email As String
    <Column> Public Property numInterne As String
    <Column> Public Property prenom As String
    <Column> Public Property nom As String
    <Column> Public Property mobileNorm As String
    <Column> Public Property dateCreation As DateTime
    <Column> Public Property dateModif As DateTime
    <Column> Public Property intitule As Short
    <Column> Public Property idMag As Integer
    <Column> Public Property telNorm As String
    <Column> Public Property adr As String
    <Column> Public Property adr2 As String
    <Column> Public Property cp As String
    <Column> Public Property ville As String
    <Column> Public Property pays As String
    <Column> Public Property moisNaiss As Integer?
    <Column> Public Property anneeNaiss As Integer?
    <Column> Public Property observations As String
    <Column> Public Property nbrPassages As Integer
    <Column> Public Property nbrArticles As Integer
    <Column> Public Property totMontant As Decimal
    <Column> Public Property isWrongMobile As Boolean
    ''' <summary>
    ''' The tests read isMailOptOut after a run to see which cards the opt-out report marked.
    ''' </summary>
    <Column> Public Property isOptOut As Boolean
    <Column> Public Property isMailOptOut As Boolean
    <Column> Public Property provenance As String
End Class

<Table(Name:="FournMag")>
Partial Public Class FournMag
    <Column(IsPrimaryKey:=True)> Public Property id As Integer
    <Column> Public Property raison_sociale As String
    ''' <summary>
    ''' Type and Date are VB keywords, hence the brackets here and on Caisse.date.
    ''' </summary>
    <Column> Public Property [type] As Integer
End Class

<Table(Name:="Caisse")>
Partial Public Class Caisse
    <Column(IsPrimaryKey:=True)> Public Property id As Integer
    <Column> Public Property idMag As Integer
    <Column> Public Property [date] As DateTime
    ''' <summary>
    ''' OrderItems keeps only lines of Caisse rows where closed is True.
    ''' </summary>
    <Column> Public Property closed As Boolean
End Class

<Table(Name:="Vendeur")>
Partial Public Class Vendeur
    ''' <summary>
    ''' Vendeur has no table property on the context; it is reached through Ticket.Vendeur.
    ''' </summary>
    <Column(IsPrimaryKey:=True)> Public Property id As Integer
    <Column> Public Property nom As String
    <Column> Public Property prenom As String
End Class

<Table(Name:="Ticket")>
Partial Public Class Ticket
    <Column(IsPrimaryKey:=True)> Public Property id As Integer
    <Column> Public Property idCaisse As Integer
    ''' <summary>
    ''' OrderItems drops tickets whose idFidel is 0.
    ''' </summary>
    <Column> Public Property idFidel As Integer
    ''' <summary>
    ''' Nullable, so a ticket can have no seller; the association below joins idVendeur to
    ''' Vendeur.id.
    ''' </summary>
    <Column> Public Property idVendeur As Integer?
    ''' <summary>
    ''' Read as bit flags: OrderItems masks it with 2.
    ''' </summary>
    <Column> Public Property optionTicket As Integer
    <Column> Public Property heure As DateTime
    <Column> Public Property montant As Decimal
    <Association(ThisKey:="idVendeur", OtherKey:="id")> Public Property Vendeur As Vendeur
End Class

<Table(Name:="TicketLigne")>
Partial Public Class TicketLigne
    ''' <summary>
    ''' No column is marked as primary key, so LINQ to SQL can read these rows but cannot insert or
    ''' update them through the context.
    ''' </summary>
    <Column> Public Property idTicket As Integer
    ''' <summary>
    ''' Long, like Article.id.
    ''' </summary>
    <Column> Public Property idArticle As Long
    ''' <summary>
    ''' The only nullable amount; a Nothing value formats as an empty field in OrderItems.
    ''' </summary>
    <Column> Public Property remise As Decimal?
    <Column> Public Property TVA As Decimal
    <Column> Public Property pVente As Decimal
End Class

<Table(Name:="Article")>
Partial Public Class Article
    <Column(IsPrimaryKey:=True)> Public Property id As Long
    <Column> Public Property libelle As String
    <Column> Public Property pVente As Decimal
End Class
