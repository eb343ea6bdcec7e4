Module Program
    ''' <summary>
    ''' Génération complète, ou des seuls contacts avec l'argument "contacts". Code de sortie 1 en cas d'erreur
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        def.LoadSettings(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SplioExport.xml"))
        Dim result As String = ""
        Dim ok As Boolean
        If args.Length > 0 AndAlso args(0) = "contacts" Then
            ok = SplioGenerate.StartContactGeneration(result)
        Else
            ok = SplioGenerate.StartGeneration(result)
        End If
        Console.WriteLine(result)
        Return If(ok, 0, 1)
    End Function
End Module
