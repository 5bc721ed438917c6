' Fills a Word letter that calls the ovine/caprine contribution for one year, from a Cotisation
' entity. The year given to the constructor picks both the template file in OnLoadingDocuments and
' the writer in OnDocumentBeginWriteData, so the two must agree. Only 2013, 2014 and 2015 get a
' template and a writer; any other year gets the error description and no data is written. Each
' writer reads the contribution, its invoice and the holder's mail address, then fills named form
' fields of the template. In Reediter mode the write is cancelled before any field is touched.
Imports System
Imports System.IO
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.Commandes
Imports Lordaren.Facturation.Objets.Library
Imports Lordaren.Facturation.Editions.Documents
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Contacts.Objets
Imports Lordaren.Contacts.Objets.Library
Imports GallaTor.Domain.Entities

''' <summary>
''' Typed on Cotisation, so e.DataEntity in each write hook is the contribution being printed.
''' </summary>
Friend NotInheritable Class Doc_Lettre_Cotis_OvineCaprine_FenbeLor
    Inherits LordarenWordDocument(Of Cotisation)
    ''' <summary>
    ''' Campaign year. It is set once in the constructor, is never Nothing afterwards, and every
    ''' hook compares it against 2013, 2014 and 2015.
    ''' </summary>
    Private ReadOnly _Annee As Annee

    Public Overrides ReadOnly Property Description() As String
        Get
            Dim result As String
            ' Only the three supported years get a readable title, e.g. 2014 gives "Lettre - Appel
            ' Cotisation Ovine/Caprine - Année 2014"; any other year returns the literal "!! ERROR
            ' !!" text.
            Select Case _Annee
                Case 2013, 2014, 2015
                    result = "Lettre - Appel Cotisation Ovine/Caprine - Année {0}".ToFormatInvariant(_Annee)
                Case Else
                    result = "!! ERROR !!"
            End Select
            Return result
        End Get
    End Property

    Public Sub New(ByVal services As System.IServiceProvider, ByVal nombreExemplaires As Integer, ByVal annee As Annee)
        MyBase.New(services, nombreExemplaires)
        ' The null check comes after MyBase.New because VB requires the base constructor call to
        ' be the first statement; a Nothing year is still rejected before any hook can compare it.
        If annee Is Nothing Then Throw New ArgumentNullException(NameOf(annee))
        _Annee = annee
    End Sub
    Protected Overrides Sub OnLoadingDocuments(ByVal e As LoadingDocumentsInteropEventArgs)
        If e Is Nothing Then Throw New ArgumentNullException("e")
        MyBase.OnLoadingDocuments(e)
        ' Templates sit in a Cotisation subfolder of the template directory, then in one folder
        ' per year, e.g. 2014 resolves to Cotisation\2014\COTIS_RALLADOR_Courrier Ovins-Caprins
        ' 2014.doc.
        Dim modeleDir As String = Path.Combine(Me.ModeleDirectory.FullName, "Cotisation")
        ' For a year other than the three, ModeleFileName keeps the value it had after the base
        ' call.
        If _Annee = 2013 Then
            e.ModeleFileName = Path.Combine(modeleDir, "2013", "COTIS_RALLADOR_Courrier Ovins-Caprins 2013.doc")
        ElseIf _Annee = 2014 Then
            e.ModeleFileName = Path.Combine(modeleDir, "2014", "COTIS_RALLADOR_Courrier Ovins-Caprins 2014.doc")
        ElseIf _Annee = 2015 Then
            e.ModeleFileName = Path.Combine(modeleDir, "2015", "COTIS_RALLADOR_Courrier Ovins-Caprins 2015.doc")
        End If
    End Sub
    Protected Overrides Sub OnDocumentBeginWriteData(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        If e Is Nothing Then Throw New ArgumentNullException("e")
        MyBase.OnDocumentBeginWriteData(e)
        ' In reissue mode the write is both cancelled and marked handled, so nothing from the
        ' contribution reaches the document.
        If e.ModeEdition = ModeEditionDocument.Reediter Then
            e.Cancel = True
            e.Handled = True
            Return
        End If
        ' Each year has its own writer because the templates differ: 2013 also fills a second
        ' identity block, 2015 adds the rendering establishment, and only 2013 and 2014 test the
        ' flat-fee flag. Handled is set only when a writer has run.
        If _Annee = 2013 Then
            Write2013(e)
            e.Handled = True
        ElseIf _Annee = 2014 Then
            Write2014(e)
            e.Handled = True
        ElseIf _Annee = 2015 Then
            Write2015(e)
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Fills the 2013 template. Every value is read from the contribution, its invoice and the
    ''' holder's mail address, so all three must be present.
    ''' </summary>
    Private Shared Sub Write2013(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        Dim cotis As Cotisation = e.DataEntity
        Dim fact As Facture = cotis.Facture
        Dim adresse As IAdresse = cotis.Tiers.AdresseCourrier
        ' The holder number comes from the invoice's holder, while the address comes from the
        ' contribution's holder.
        Dim cheptel As String = fact.Tiers.FormattedNumeroTiers
        Dim doc As WordDocument = e.Document
        ' When only viewing, the date of the recorded edition is shown, so the letter reads as it
        ' did when printed; every other mode prints today's date.
        If e.ModeEdition = ModeEditionDocument.Visualiser Then
            doc.FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString)
        Else
            doc.FormFieldSetValue("DtEdition", Date.Now.ToShortDateString)
        End If
        doc.FormFieldSetValue("Cheptel", cheptel)
        doc.FormFieldSetValue("NomEleveur", adresse.Destinataire1)
        doc.FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
        doc.FormFieldSetValue("CPVille", adresse.CodePostalCommune)
        Dim libAppelCotis As String = String.Empty
        ' TypeFacture picks the wording. "F" quotes the invoice payment deadline, and "P" quotes
        ' the debit date of the billing request. Any other code leaves the field as an empty
        ' string.
        If cotis.TypeFacture = "F" Then
            libAppelCotis = "comme en 2012, l’appel de cotisation ovine/caprine pour l’année 2013 à régler avant le {0}".ToFormatInvariant(fact.DateLimitePaiement.ToShortDateString)
        ElseIf cotis.TypeFacture = "P" Then
            libAppelCotis = "l'avis de prélèvement de votre cotisation ovine/caprine 2013, dont la somme sera prélevée sur votre compte le {0}".ToFormatInvariant(fact.DemandeFacturation.DateReglement.ToShortDateString)
        End If
        doc.FormFieldSetValue("LibelleAppelCotis", libAppelCotis)
        doc.FormFieldSetValue("NbDocCirc", cotis.NombreDocumentCirculationOC.ToNumberString)
        ' The 2013 template repeats the holder number, the name and the postcode/town in a second
        ' block, filled from the same values as the first.
        doc.FormFieldSetValue("Cheptel2", cheptel)
        doc.FormFieldSetValue("NomEleveur2", adresse.Destinataire1)
        doc.FormFieldSetValue("CPVille2", adresse.CodePostalCommune)
        Dim txtInfoDernierRecens As String
        ' Three texts are possible: flat fee with no census, flat fee with a census holding
        ' neither breeders nor fattened animals, and no flat fee. In the last case a census year
        ' is expected, since its year is formatted into the text.
        If cotis.AvecForfaitCvoOC Then
            If cotis.AnneeRecensementOC Is Nothing Then
                'FORFAIT + PAS RECENS
                txtInfoDernierRecens = "A ce jour, aucun recensement ne nous a été transmis pour votre cheptel. Votre C.V.O Equarissage est par conséquent basée sur un forfait de 3,00 € HT."
            Else
                'FORFAIT + AUTRE RECENS
                txtInfoDernierRecens = "A ce jour, le dernier recensement que vous nous avez transmis correspond à l'année {0}. Cependant, ce recensement ne comportant ni reproducteurs, ni animaux engraissés, vous êtes redevable d'un forfait de 3,00 € HT.".ToFormat(cotis.AnneeRecensementOC.Notation4Chiffres)
            End If
        Else
            'PAS FORFAIT + RECENS
            txtInfoDernierRecens = "A ce jour, le dernier recensement que vous nous avez transmis correspond à l'année {0}. Le calcul du nombre d'UBE à partir de ce recensement est détaillé ci-dessous.".ToFormat(cotis.AnneeRecensementOC.Notation4Chiffres)
        End If
        doc.FormFieldSetValue("InfoDernierRec", txtInfoDernierRecens)
        ' Head counts are written with precision 0 and UBE values with precision 2, in the field
        ' names the template expects.
        doc.FormFieldSetValue("REOVLA", cotis.OvinsLaitReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("REOVVI", cotis.OvinsViandeReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("ENGOVI", cotis.OvinsEngraissesAnneePassee.ToNumberString(0))
        doc.FormFieldSetValue("REOV", cotis.TotalOvinsReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("UbeRepOv", cotis.UbeOvinsReproducteurs.ToNumberString(2))
        doc.FormFieldSetValue("UbeEngOv", cotis.UbeOvinsEngraissement.ToNumberString(2))
        doc.FormFieldSetValue("UbeOvi", cotis.UbeTotalOvins.ToNumberString(2))

        ' The goat block mirrors the sheep block field for field, with the same precisions.
        doc.FormFieldSetValue("RECALA", cotis.CaprinsLaitReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("RECAVI", cotis.CaprinsViandeReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("ENGCAP", cotis.CaprinsEngraissesAnneePassee.ToNumberString(0))
        doc.FormFieldSetValue("RECA", cotis.TotalCaprinsReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("UbeRepCa", cotis.UbeCaprinsReproducteurs.ToNumberString(2))
        doc.FormFieldSetValue("UbeEngCa", cotis.UbeCaprinsEngraissement.ToNumberString(2))
        doc.FormFieldSetValue("UbeCap", cotis.UbeTotalCaprins.ToNumberString(2))
    End Sub
    ''' <summary>
    ''' Same as Write2013, except that the payment wording no longer mentions the previous year and
    ''' the second identity block is not filled.
    ''' </summary>
    Private Shared Sub Write2014(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        Dim cotis As Cotisation = e.DataEntity
        Dim fact As Facture = cotis.Facture
        Dim adresse As IAdresse = cotis.Tiers.AdresseCourrier
        Dim cheptel As String = fact.Tiers.FormattedNumeroTiers
        Dim doc As WordDocument = e.Document
        If e.ModeEdition = ModeEditionDocument.Visualiser Then
            doc.FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString)
        Else
            doc.FormFieldSetValue("DtEdition", Date.Now.ToShortDateString)
        End If
        doc.FormFieldSetValue("Cheptel", cheptel)
        doc.FormFieldSetValue("NomEleveur", adresse.Destinataire1)
        doc.FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
        doc.FormFieldSetValue("CPVille", adresse.CodePostalCommune)
        Dim libAppelCotis As String = String.Empty
        If cotis.TypeFacture = "F" Then
            libAppelCotis = "l’appel de cotisation ovine/caprine pour l’année 2014 à régler avant le {0}".ToFormatInvariant(fact.DateLimitePaiement.ToShortDateString)
        ElseIf cotis.TypeFacture = "P" Then
            libAppelCotis = "l'avis de prélèvement de votre cotisation ovine/caprine 2014, dont la somme sera prélevée sur votre compte le {0}".ToFormatInvariant(fact.DemandeFacturation.DateReglement.ToShortDateString)
        End If
        doc.FormFieldSetValue("LibelleAppelCotis", libAppelCotis)
        doc.FormFieldSetValue("NbDocCirc", cotis.NombreDocumentCirculationOC.ToNumberString)
        Dim txtInfoDernierRecens As String
        ' Same three-way census text as 2013, with the same flat-fee amount.
        If cotis.AvecForfaitCvoOC Then
            If cotis.AnneeRecensementOC Is Nothing Then
                'FORFAIT + PAS RECENS
                txtInfoDernierRecens = "A ce jour, aucun recensement ne nous a été transmis pour votre cheptel. Votre C.V.O Equarissage est par conséquent basée sur un forfait de 3,00 € HT."
            Else
                'FORFAIT + AUTRE RECENS
                txtInfoDernierRecens = "A ce jour, le dernier recensement que vous nous avez transmis correspond à l'année {0}. Cependant, ce recensement ne comportant ni reproducteurs, ni animaux engraissés, vous êtes redevable d'un forfait de 3,00 € HT.".ToFormat(cotis.AnneeRecensementOC.Notation4Chiffres)
            End If
        Else
            'PAS FORFAIT + RECENS
            txtInfoDernierRecens = "A ce jour, le dernier recensement que vous nous avez transmis correspond à l'année {0}. Le calcul du nombre d'UBE à partir de ce recensement est détaillé ci-dessous.".ToFormat(cotis.AnneeRecensementOC.Notation4Chiffres)
        End If
        doc.FormFieldSetValue("InfoDernierRec", txtInfoDernierRecens)
        ' Livestock and UBE fields keep the 2013 names and precisions, so both templates must
        ' declare these fields.
        doc.FormFieldSetValue("REOVLA", cotis.OvinsLaitReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("REOVVI", cotis.OvinsViandeReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("ENGOVI", cotis.OvinsEngraissesAnneePassee.ToNumberString(0))
        doc.FormFieldSetValue("REOV", cotis.TotalOvinsReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("UbeRepOv", cotis.UbeOvinsReproducteurs.ToNumberString(2))
        doc.FormFieldSetValue("UbeEngOv", cotis.UbeOvinsEngraissement.ToNumberString(2))
        doc.FormFieldSetValue("UbeOvi", cotis.UbeTotalOvins.ToNumberString(2))

        doc.FormFieldSetValue("RECALA", cotis.CaprinsLaitReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("RECAVI", cotis.CaprinsViandeReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("ENGCAP", cotis.CaprinsEngraissesAnneePassee.ToNumberString(0))
        doc.FormFieldSetValue("RECA", cotis.TotalCaprinsReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("UbeRepCa", cotis.UbeCaprinsReproducteurs.ToNumberString(2))
        doc.FormFieldSetValue("UbeEngCa", cotis.UbeCaprinsEngraissement.ToNumberString(2))
        doc.FormFieldSetValue("UbeCap", cotis.UbeTotalCaprins.ToNumberString(2))
    End Sub
    ''' <summary>
    ''' Adds the rendering establishment name and drops the flat-fee flag, so the census text
    ''' depends only on whether a census year is recorded.
    ''' </summary>
    Private Shared Sub Write2015(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        Dim cotis As Cotisation = e.DataEntity
        Dim fact As Facture = cotis.Facture
        Dim adresse As IAdresse = cotis.Tiers.AdresseCourrier
        Dim cheptel As String = fact.Tiers.FormattedNumeroTiers
        ' The cheptel identifier is built from the invoice's raw holder number, not from the
        ' formatted one used for display.
        Dim idCheptel As New Elevage.Objets.Arsoe.IdentifiantCheptel(fact.NumeroTiers)
        Dim doc As WordDocument = e.Document
        ' The rendering establishment is looked up as of the current date, even in viewing mode,
        ' where DtEdition shows the recorded edition date instead.
        Dim equarissage As Elevage.Objets.References.EquarissageCommune = Elevage.Objets.References.EquarissageCommune.Load(idCheptel, Date.Now)
        doc.FormFieldSetValue("InfoMiseSousPli", equarissage.NomEtablissementEquarissage)
        If e.ModeEdition = ModeEditionDocument.Visualiser Then
            doc.FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString)
        Else
            doc.FormFieldSetValue("DtEdition", Date.Now.ToShortDateString)
        End If
        doc.FormFieldSetValue("Cheptel", cheptel)
        doc.FormFieldSetValue("NomEleveur", adresse.Destinataire1)
        doc.FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
        doc.FormFieldSetValue("CPVille", adresse.CodePostalCommune)
        Dim libAppelCotis As String = String.Empty
        If cotis.TypeFacture = "F" Then
            libAppelCotis = "l’appel de cotisation ovine/caprine pour l’année 2015 à régler avant le {0}".ToFormatInvariant(fact.DateLimitePaiement.ToShortDateString)
        ElseIf cotis.TypeFacture = "P" Then
            libAppelCotis = "l'avis de prélèvement de votre cotisation ovine/caprine 2015, dont la somme sera prélevée sur votre compte le {0}".ToFormatInvariant(fact.DemandeFacturation.DateReglement.ToShortDateString)
        End If
        doc.FormFieldSetValue("LibelleAppelCotis", libAppelCotis)
        doc.FormFieldSetValue("NbDocCirc", cotis.NombreDocumentCirculationOC.ToNumberString)
        Dim txtInfoDernierRecens As String
        ' With no census year, the letter shows the flat-fee text at 5,00 € HT. Any recorded
        ' census year gives the UBE-detail text, whatever the livestock counts.
        If cotis.AnneeRecensementOC Is Nothing Then
            'FORFAIT + PAS RECENS
            txtInfoDernierRecens = "A ce jour, aucun recensement ne nous a été transmis pour votre cheptel. Votre C.V.O Equarissage est par conséquent basée sur un forfait de 5,00 € HT."
        Else
            'PAS FORFAIT + RECENS
            txtInfoDernierRecens = "A ce jour, le dernier recensement que vous nous avez transmis correspond à l'année {0}. Le calcul du nombre d'UBE à partir de ce recensement est détaillé ci-dessous.".ToFormat(cotis.AnneeRecensementOC.Notation4Chiffres)
        End If
        doc.FormFieldSetValue("InfoDernierRec", txtInfoDernierRecens)
        doc.FormFieldSetValue("REOVLA", cotis.OvinsLaitReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("REOVVI", cotis.OvinsViandeReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("ENGOVI", cotis.OvinsEngraissesAnneePassee.ToNumberString(0))
        doc.FormFieldSetValue("REOV", cotis.TotalOvinsReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("UbeRepOv", cotis.UbeOvinsReproducteurs.ToNumberString(2))
        doc.FormFieldSetValue("UbeEngOv", cotis.UbeOvinsEngraissement.ToNumberString(2))
        doc.FormFieldSetValue("UbeOvi", cotis.UbeTotalOvins.ToNumberString(2))

        doc.FormFieldSetValue("RECALA", cotis.CaprinsLaitReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("RECAVI", cotis.CaprinsViandeReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("ENGCAP", cotis.CaprinsEngraissesAnneePassee.ToNumberString(0))
        doc.FormFieldSetValue("RECA", cotis.TotalCaprinsReproducteurs.ToNumberString(0))
        doc.FormFieldSetValue("UbeRepCa", cotis.UbeCaprinsReproducteurs.ToNumberString(2))
        doc.FormFieldSetValue("UbeEngCa", cotis.UbeCaprinsEngraissement.ToNumberString(2))
        doc.FormFieldSetValue("UbeCap", cotis.UbeTotalCaprins.ToNumberString(2))
    End Sub
    ''' <summary>
    ''' The reset is marked handled after the base call; no field is cleared here.
    ''' </summary>
    Protected Overrides Sub OnDocumentResetWrittenData(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        MyBase.OnDocumentResetWrittenData(e)
        e.Handled = True
    End Sub
End Class
