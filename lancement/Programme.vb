' The host's part, as a console: creates a document through the plug-in's registration, loads
' the data file and edits the document for the entities of its type.
Imports System.ComponentModel.Design
Imports System.Globalization
Imports System.IO
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Core
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Editions.Documents.FenbeLor
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets

Public Module Programme

    Public Function Main(args As String()) As Integer
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("fr-FR")
        CultureInfo.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        Dim mode As ModeEditionDocument
        Dim annee, exemplaires As Integer
        Dim rang As Byte
        If args.Length < 6 OrElse Not Integer.TryParse(args(1), annee) OrElse Not [Enum].TryParse(args(2), mode) _
            OrElse Not Integer.TryParse(args(5), exemplaires) OrElse (args.Length > 6 AndAlso Not Byte.TryParse(args(6), rang)) Then
            Console.Error.WriteLine("Usage : Lancement <document> <année> <mode> <données.json> <dossier de sortie> <exemplaires> [rang de l'historique à rééditer]")
            Console.Error.WriteLine("Modes : " & String.Join(", ", [Enum].GetNames(Of ModeEditionDocument)()))
            Return 2
        End If
        Try
            Dim services As New ServiceContainer
            services.AddService(GetType(ParametresEdition), New ParametresEdition With {
                .DossierModeles = Path.Combine(AppContext.BaseDirectory, "Modeles"), .DossierSortie = args(4)})
            Dim document = EnregistrementDocuments.CreerDocument(args(0), services, exemplaires, New Annee(annee))
            Console.WriteLine(document.Description)
            Dim donnees = BaseDonnees.Charger(args(3))
            Dim historique As Func(Of Object, IEditHistoView) = Nothing
            If args.Length > 6 Then historique = Function(entite) TryCast(entite, Cotisation)?.Editions.FirstOrDefault(Function(h) h.Rang = rang)
            For Each resultat In document.Editer(donnees.Entites(document.TypeEntite), mode, historique)
                Select Case resultat.Etat
                    Case EtatEdition.Imprime
                        Console.WriteLine("{0} : imprimé, {1}", Libelle(resultat.Entite), String.Join(", ", resultat.Fichiers))
                    Case EtatEdition.Annule
                        Console.WriteLine("{0} : annulé ({1})", Libelle(resultat.Entite), resultat.Motif)
                    Case Else
                        Console.WriteLine("{0} : non écrit ({1})", Libelle(resultat.Entite), resultat.Motif)
                End Select
            Next
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("Erreur : " & ex.Message)
            Return 1
        End Try
    End Function

    Private Function Libelle(entite As Object) As String
        Select Case True
            Case TypeOf entite Is Facture : Return "Facture " & DirectCast(entite, Facture).IdFacture
            Case TypeOf entite Is Cotisation : Return "Cotisation " & DirectCast(entite, Cotisation).IdCotisation
            Case TypeOf entite Is Tiers : Return "Tiers " & DirectCast(entite, Tiers).IdTiers
            Case Else : Return "Adhésion " & DirectCast(entite, AdhesionPrelAuto).IdAdhesion
        End Select
    End Function

End Module
