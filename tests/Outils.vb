Imports System.IO
Imports Lordaren.Editions.Lancement
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the start as a user does, on a data file of tests/Donnees, and keeps what it printed
''' and saved.
''' </summary>
Friend NotInheritable Class Lancement

    Public ReadOnly Property Code As Integer
    Public ReadOnly Property Sortie As String
    Public ReadOnly Property Erreurs As String
    Public ReadOnly Property Dossier As String

    Public Sub New(document As String, annee As Integer, mode As String, donnees As String, ParamArray autres As String())
        Dossier = Path.Combine(Path.GetTempPath(), "lordaren-tests", Guid.NewGuid().ToString("N"))
        Dim fichier = Path.Combine(AppContext.BaseDirectory, "Donnees", donnees)
        Dim sortie As New StringWriter, erreurs As New StringWriter
        Dim consoleSortie = Console.Out, consoleErreurs = Console.Error
        Console.SetOut(sortie)
        Console.SetError(erreurs)
        Try
            Code = Programme.Main({document, annee.ToString(), mode, fichier, Dossier, "1"}.Concat(autres).ToArray())
        Finally
            Console.SetOut(consoleSortie)
            Console.SetError(consoleErreurs)
        End Try
        Me.Sortie = sortie.ToString()
        Me.Erreurs = erreurs.ToString()
    End Sub

    ''' <summary>
    ''' The copy printed for the entity of this rank in the run (1 for the first), its
    ''' no-break spaces read as spaces.
    ''' </summary>
    Public Function Copie(document As String, numero As Integer) As String
        Return File.ReadAllText(Path.Combine(Dossier, $"{document}_{numero:000}_1.txt")).Replace(ChrW(&HA0), " "c).Replace(ChrW(&H202F), " "c)
    End Function

    Public Function Imprime(document As String, numero As Integer) As Boolean
        Return File.Exists(Path.Combine(Dossier, $"{document}_{numero:000}_1.txt"))
    End Function

End Class
