' Fills a cheque-return letter from a Facture. It first recalculates the totals, then writes the
' receipt number, holder, order, dates, mail address and tax-inclusive net amount into named form
' fields of one fixed template. The edition date stays the first print date of the anomaly letter
' whenever that history exists.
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

Friend NotInheritable Class Doc_Lettre_Renvoi_ChequeFenbeLor
    Inherits LordarenWordDocument(Of Facture)

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Renvoi chèque - Organisme Valbrume"
        End Get
    End Property

    Public Sub New(ByVal services As System.IServiceProvider, ByVal nombreExemplaires As Integer)
        MyBase.New(services, nombreExemplaires)
    End Sub
    Protected Overrides Sub OnLoadingDocuments(ByVal e As LoadingDocumentsInteropEventArgs)
        If e Is Nothing Then Throw New ArgumentNullException("e")
        MyBase.OnLoadingDocuments(e)
        e.ModeleFileName = Path.Combine(Me.ModeleDirectory.FullName, "Facturation", "RALLADOR_Lettre renvoi cheque.doc")
    End Sub
    Protected Overrides Sub OnDocumentBeginWriteData(ByVal e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        If e Is Nothing Then Throw New ArgumentNullException(NameOf(e))
        MyBase.OnDocumentBeginWriteData(e)
        Dim fact As Facture = e.DataEntity
        Dim nTiers As String = fact.Tiers.FormattedNumeroTiers
        Dim adresse As IAdresse = fact.Tiers.AdresseCourrier
        ' When the holder has no mail address, the holder itself serves as the address.
        If adresse Is Nothing Then adresse = fact.Tiers
        ' Totals are recalculated before Net.Ttc is read below, so the amount reflects the
        ' invoice's current state.
        fact.RecalculTotaux()
        Dim dtEdit As Date
        ' Uses the first edition date of the anomaly letter when one was recorded, otherwise
        ' today, so a reprint keeps the original date.
        If fact.EditionLettreAnomalie Is Nothing Then
            dtEdit = Date.Now
        Else
            dtEdit = fact.EditionLettreAnomalie.SuiviInitial.DateHeureEdition
        End If
        Dim doc As WordDocument = e.Document
        doc.FormFieldSetValue("NumRecu", fact.LibelleNumeroOrdreComplet)
        doc.FormFieldSetValue("NumTiers", nTiers)
        Dim cmd As Commande = fact.Commande
        ' An invoice with no order prints " - " in the order field.
        If cmd Is Nothing Then
            doc.FormFieldSetValue("NumCommande", " - ")
        Else
            doc.FormFieldSetValue("NumCommande", cmd.LibelleNumeroCommandeComplet)
        End If
        doc.FormFieldSetValue("DtSaisie", fact.DateCreation.ToShortDateString)
        doc.FormFieldSetValue("DtEdition", dtEdit.ToShortDateString)
        doc.FormFieldSetValue("NomEleveur", adresse.Destinataire1)
        doc.FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
        doc.FormFieldSetValue("CPVille", adresse.CodePostalCommune)
        doc.FormFieldSetValue("Montant", fact.Net.Ttc.ToCurrencyString(2))
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Reset runs only the base behaviour and then marks it handled.
    ''' </summary>
    Protected Overrides Sub OnDocumentResetWrittenData(ByVal e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        MyBase.OnDocumentResetWrittenData(e)
        e.Handled = True
    End Sub
End Class
