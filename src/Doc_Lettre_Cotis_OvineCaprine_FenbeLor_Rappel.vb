' Fills a reminder letter for an unpaid ovine/caprine contribution, using one writer for 2013,
' 2014 and 2015 and a per-year template chosen in OnLoadingDocuments. The reminder's rank comes
' from the invoice's edition history of the original call. A duplicate reuses the recorded rank
' and date, while any other mode takes the last rank plus one and today's date. That history also
' yields the list of earlier sends and, through the rank, the new payment deadline.
Imports System
Imports System.IO
Imports System.Text
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.Library
Imports Lordaren.Facturation.Editions.Documents
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Contacts.Objets
Imports GallaTor.Domain.Entities

Friend NotInheritable Class Doc_Lettre_Cotis_OvineCaprine_FenbeLor_Rappel
    Inherits LordarenWordDocument(Of Cotisation)
    Private ReadOnly _Annee As Annee

    Public Overrides ReadOnly Property Description() As String
        Get
            Dim result As String
            Select Case _Annee
                Case 2013, 2014, 2015
                    result = "Lettre - Rappel Cotisation Ovine/Caprine - Année {0}".ToFormatInvariant(_Annee)
                Case Else
                    result = "!! ERROR !!"
            End Select
            Return result
        End Get
    End Property
    Public Sub New(ByVal services As System.IServiceProvider, ByVal nombreExemplaires As Integer, ByVal annee As Annee)
        MyBase.New(services, nombreExemplaires)
        If annee Is Nothing Then Throw New ArgumentNullException(NameOf(annee))
        _Annee = annee
    End Sub
    Protected Overrides Sub OnLoadingDocuments(ByVal e As LoadingDocumentsInteropEventArgs)
        If e Is Nothing Then Throw New ArgumentNullException("e")
        MyBase.OnLoadingDocuments(e)
        Dim modeleDir As String = Path.Combine(Me.ModeleDirectory.FullName, "Cotisation")
        ' Same folder layout as the call letter, with " RAPPEL" added before the extension.
        If _Annee = 2013 Then
            e.ModeleFileName = Path.Combine(modeleDir, "2013", "COTIS_RALLADOR_Courrier Ovins-Caprins 2013 RAPPEL.doc")
        ElseIf _Annee = 2014 Then
            e.ModeleFileName = Path.Combine(modeleDir, "2014", "COTIS_RALLADOR_Courrier Ovins-Caprins 2014 RAPPEL.doc")
        ElseIf _Annee = 2015 Then
            e.ModeleFileName = Path.Combine(modeleDir, "2015", "COTIS_RALLADOR_Courrier Ovins-Caprins 2015 RAPPEL.doc")
        End If
    End Sub
    Protected Overrides Sub OnDocumentBeginWriteData(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        If e Is Nothing Then Throw New ArgumentNullException("e")
        MyBase.OnDocumentBeginWriteData(e)
        ' Here it is Editer mode that is cancelled, while the call letter cancels Reediter
        ' instead.
        If e.ModeEdition = ModeEditionDocument.Editer Then
            e.Cancel = True
            e.Handled = True
            Return
        End If
        ' VB's Or does not short-circuit, so all three comparisons run. The 2013 writer serves all
        ' three years.
        If _Annee = 2013 Or _Annee = 2014 Or _Annee = 2015 Then
            Write2013(e)
            e.Handled = True
        End If
    End Sub
    Private Shared Sub Write2013(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        Dim cotis As Cotisation = e.DataEntity
        Dim fact As Facture = cotis.Facture
        Dim adresse As IAdresse = cotis.Tiers.AdresseCourrier
        Dim cheptel As String = fact.Tiers.FormattedNumeroTiers
        ' Without an edition history of the call letter there is no rank to continue from, so the
        ' write fails and the message gives the invoice id.
        If fact.EditionAppelCotisation Is Nothing Then Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(fact.IdFacture))
        Dim dt As Date
        Dim rang As Byte
        ' Example: a last recorded follow-up of rank 1 gives rang 2. CByte throws
        ' OverflowException if the last rank is 255.
        If e.ModeEdition = ModeEditionDocument.Dupliquer Then
            dt = e.EditHistoView.DateHeureEdition
            rang = e.EditHistoView.Rang
        Else
            dt = Date.Now
            rang = CByte(fact.EditionAppelCotisation.DernierSuivi.Rang + 1)
        End If
        Dim doc As WordDocument = e.Document
        doc.FormFieldSetValue("Annee", fact.Annee.Notation4Chiffres)
        doc.FormFieldSetValue("Rang", "{0}".ToFormatInvariant(rang))
        ' Rank 1 prints as "1er"; every other rank gets "ème".
        If rang = 1 Then
            doc.FormFieldSetValue("Indice", "er")
        Else
            doc.FormFieldSetValue("Indice", "ème")
        End If
        doc.FormFieldSetValue("Cheptel", cheptel)
        doc.FormFieldSetValue("NomEleveur", adresse.Destinataire1)
        doc.FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
        doc.FormFieldSetValue("CPVille", adresse.CodePostalCommune)
        doc.FormFieldSetValue("DtEdition", dt.ToShortDateString)
        doc.FormFieldSetValue("Annee1", fact.Annee.Notation4Chiffres)
        Dim suivis As EditHistoSuiviFactCollection = fact.EditionAppelCotisation.Suivis
        Dim collSuivis As EditHistoSuiviFactCollection
        ' Sorting by rank builds the sentence in send order, whatever the stored order. For
        ' example, ranks 0 and 1 give "<date0> suivi d'un rappel le <date1>".
        collSuivis = EditHistoSuiviFactCollection.NewInstance(suivis.OrderBy(Function(suiv As EditHistoSuiviFact) suiv.Rang))
        Dim sb As New StringBuilder()
        For Each suivi As IEditHistoSuivi In collSuivis
            If suivi.Rang = 0 Then
                sb.Append(suivi.DateHeureEdition.ToShortDateString)
            ElseIf suivi.Rang = 1 Then
                sb.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
            Else
                sb.Append(" et le " & suivi.DateHeureEdition.ToShortDateString)
            End If
            ' Stops at the send just before this reminder. With rang = 2 and ranks 0 to 3
            ' recorded, only ranks 0 and 1 are listed. If no rank equals rang - 1, every send
            ' is listed.
            If suivi.Rang = rang - 1 Then
                Exit For
            End If
        Next
        doc.FormFieldSetValue("ListeEnvois", sb.ToString())
        ' The deadline is the edition date plus the delay that DonneDelaiPaiementRappel gives for
        ' this rank, so a duplicate recomputes it from the recorded date and rank.
        doc.FormFieldSetValue("DtLimite1", dt.AddDays(Cotisation.DonneDelaiPaiementRappel(rang)).ToShortDateString)
        ' Prints the amount still due, not the invoice total.
        doc.FormFieldSetValue("SommeAPayer", fact.RestePayer.ToCurrencyString(2))
    End Sub
    ''' <summary>
    ''' The reset is marked handled after the base call; no field is cleared here.
    ''' </summary>
    Protected Overrides Sub OnDocumentResetWrittenData(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        MyBase.OnDocumentResetWrittenData(e)
        e.Handled = True
    End Sub
End Class
