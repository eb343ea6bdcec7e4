''' <summary>
''' Paramètres du programme, lus dans SplioExport.xml
''' </summary>
Public Module def
    ''' <summary>
    ''' Each value names one output file and picks its Header by OutputType in WriteLines, so
    ''' headers needs an entry for every value used.
    ''' </summary>
    Public Enum OutputFileType
        Contacts
        Stores
        Products
        Orders
        OrderItems
    End Enum

    Public Class Header
        Public OutputType As OutputFileType
        Public FileHeader As String
        Public SyvozaFields As String
    End Class

    Public Class Config
        Public GenerateAllFidel As Boolean
        Public DaysToGenerate As Integer
        Public headers As List(Of Header)
        Public FTPDoTransfer As Boolean
        Public idMagWeb As Integer
        Public idArtSpeciaux As String
        Public SplioFTPOptOutDir As String
        Public SplioFTP As FTPServer
        Public PrestaShopFTP As FTPServer
    End Class

    ''' <summary>
    ''' Racine du fichier de paramètres
    ''' </summary>
    Public Class Settings
        Public ConnectionString As String
        Public Config As Config
    End Class

    ''' <summary>
    ''' Shared by the whole program and set only by LoadSettings; the tests change gConfig fields
    ''' directly between runs.
    ''' </summary>
    Public gConfig As Config
    Public gCxString As String

    Public Sub LoadSettings(ByVal fileName As String)
        Using r As New IO.StreamReader(fileName)
            ' XmlSerializer maps elements to these public fields by name; a missing file or
            ' invalid XML throws out of LoadSettings.
            Dim s As Settings = New Xml.Serialization.XmlSerializer(GetType(Settings)).Deserialize(r)
            gConfig = s.Config
            gCxString = s.ConnectionString
        End Using
    End Sub
End Module
