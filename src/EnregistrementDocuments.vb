Imports GallaTor.Objets.References
Imports Lordaren.Core.Editions

''' <summary>
''' The plug-in's registration: the host creates each document by its class name.
''' </summary>
Public NotInheritable Class EnregistrementDocuments

    ''' <summary>
    ''' The class has only shared members, so this private constructor keeps it from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates the document named, for the year; the documents without a year variant take
    ''' none.
    ''' </summary>
    Public Shared Function CreerDocument(nomClasse As String, services As IServiceProvider, nombreExemplaires As Integer, annee As Annee) As LordarenWordDocument
        ' The name must equal a class name exactly as NameOf gives it. Because the labels use
        ' NameOf, renaming a document class renames its label too, but the host must then pass the
        ' new name.
        Select Case nomClasse
            ' Each branch builds a new document, passing the services and the number of copies
            ' unchanged.
            Case NameOf(Doc_AppelCotisationTransfertDetteCvoFenbeLor) : Return New Doc_AppelCotisationTransfertDetteCvoFenbeLor(services, nombreExemplaires, annee)
            Case NameOf(Doc_AvenantPrelevementAutoFenbeLor) : Return New Doc_AvenantPrelevementAutoFenbeLor(services, nombreExemplaires, annee)
            Case NameOf(Doc_AvisPrelevementAuto_RemiseFenbeLor) : Return New Doc_AvisPrelevementAuto_RemiseFenbeLor(services, nombreExemplaires, annee)
            Case NameOf(Doc_Cotis_AvisPrelevementAuto_RemiseFenbeLor) : Return New Doc_Cotis_AvisPrelevementAuto_RemiseFenbeLor(services, nombreExemplaires, annee)
            Case NameOf(Doc_Info_AdhesionPrelevementAuto) : Return New Doc_Info_AdhesionPrelevementAuto(services, nombreExemplaires, annee)
            Case NameOf(Doc_Info_AvenantPrelevementAuto) : Return New Doc_Info_AvenantPrelevementAuto(services, nombreExemplaires, annee)
            Case NameOf(Doc_LettreAbandonCvo) : Return New Doc_LettreAbandonCvo(services, nombreExemplaires, annee)
            ' This letter, the SEPA start letter and the cheque return letter take no year, so
            ' annee is ignored for them.
            Case NameOf(Doc_LettreBasculementSEPA) : Return New Doc_LettreBasculementSEPA(services, nombreExemplaires)
            Case NameOf(Doc_LettreDemarrageSEPA) : Return New Doc_LettreDemarrageSEPA(services, nombreExemplaires)
            Case NameOf(Doc_Lettre_Cotis_Bovine_FenbeLor) : Return New Doc_Lettre_Cotis_Bovine_FenbeLor(services, nombreExemplaires, annee)
            Case NameOf(Doc_Lettre_Cotis_Bovine_FenbeLor_Rappel) : Return New Doc_Lettre_Cotis_Bovine_FenbeLor_Rappel(services, nombreExemplaires, annee)
            Case NameOf(Doc_Lettre_Cotis_Bovine_SansAvisPrel_FenbeLor) : Return New Doc_Lettre_Cotis_Bovine_SansAvisPrel_FenbeLor(services, nombreExemplaires, annee)
            Case NameOf(Doc_Lettre_Cotis_OvineCaprine_FenbeLor) : Return New Doc_Lettre_Cotis_OvineCaprine_FenbeLor(services, nombreExemplaires, annee)
            Case NameOf(Doc_Lettre_Cotis_OvineCaprine_FenbeLor_Rappel) : Return New Doc_Lettre_Cotis_OvineCaprine_FenbeLor_Rappel(services, nombreExemplaires, annee)
            Case NameOf(Doc_Lettre_Renvoi_ChequeFenbeLor) : Return New Doc_Lettre_Renvoi_ChequeFenbeLor(services, nombreExemplaires)
            ' Any unlisted name, Nothing included, throws an ArgumentException that names the
            ' nomClasse parameter.
            Case Else : Throw New ArgumentException($"Document inconnu : {nomClasse}.", NameOf(nomClasse))
        End Select
    End Function

End Class
