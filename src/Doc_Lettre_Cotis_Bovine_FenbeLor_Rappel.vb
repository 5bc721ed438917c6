' Fills the Word reminder letter for a bovine Cotisation, for the years 2013 to 2015. The base
' LordarenWordDocument first raises the loading hook, where the year picks a template, and then
' the begin-write hook. That hook either cancels the letter in the original list edition mode or
' passes it to Write2013_2015, which fills the form fields. The year given to the constructor is
' the only state, and it decides the description, the template and whether any data is written.
' The reminder rank and the list of earlier sendings both come from the invoice's
' call-for-contribution edition history.
Imports System.IO
Imports System.Text
Imports Lordaren.Core.Editions
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Office.Interop
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Facturation.Objets

Friend NotInheritable Class Doc_Lettre_Cotis_Bovine_FenbeLor_Rappel
	Inherits LordarenWordDocument(Of Cotisation)

	''' <summary>
	''' Year chosen at construction; it is not Nothing once the constructor returns, and each hook
	''' compares it with whole years.
	''' </summary>
	Private ReadOnly _Annee As Annee

	Public Sub New(ByVal services As IServiceProvider,
		ByVal nombreExemplaires As Integer,
		ByVal annee As Annee)

		MyBase.New(services, nombreExemplaires)

		' The check runs after MyBase.New, so the base constructor has already run when a null
		' year throws.
		If (annee Is Nothing) Then Throw New ArgumentNullException("annee")

		Me._Annee = annee
	End Sub

	Public Overrides ReadOnly Property Description() As String
		Get
			' Only 2013, 2014 and 2015 give a real label; any other year gets the error marker
			' text.
			Select Case Me._Annee

				Case 2013, 2014, 2015
					Return "Lettre - Rappel Cotisation Bovine - Ann�e {0}".ToFormatInvariant(Me._Annee)

				Case Else
					Return "!! ERROR !!"

			End Select
		End Get
	End Property

	Protected Overrides Sub OnLoadingDocuments(ByVal e As LoadingDocumentsInteropEventArgs)
		If (e Is Nothing) Then Throw New ArgumentNullException("e")

		MyBase.OnLoadingDocuments(e)

		' Templates sit in a "Cotisation" subfolder of the model directory, then in a folder per
		' year; for any other year ModeleFileName stays as the base call left it.
		Dim path As String = System.IO.Path.Combine(Me.ModeleDirectory.FullName, "Cotisation")

		If (Me._Annee = 2013) Then
			e.ModeleFileName = System.IO.Path.Combine(path, "2013", "COTIS_CARAE_Courrier Bovins 2013 RAPPEL.doc")
		ElseIf (Me._Annee = 2014) Then
			e.ModeleFileName = System.IO.Path.Combine(path, "2014", "COTIS_CARAE_Courrier Bovins 2014 RAPPEL.doc")
		ElseIf (Me._Annee = 2015) Then
			e.ModeleFileName = System.IO.Path.Combine(path, "2015", "COTIS_CARAE_Courrier Bovins 2015 RAPPEL.doc")
		End If
	End Sub

	Protected Overrides Sub OnDocumentBeginWriteData(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
		If (e Is Nothing) Then Throw New ArgumentNullException("e")

		MyBase.OnDocumentBeginWriteData(e)

		' In the original list edition mode the letter is cancelled and marked handled, so nothing
		' is written; for the three supported years the fields are filled and Handled is set;
		' other years keep whatever Handled the base call left.
		If (e.ModeEdition = ModeEditionDocument.Liste_N_EditionOriginale) Then
			e.Cancel = True
			e.Handled = True
		ElseIf (Me._Annee = 2013 Or Me._Annee = 2014 Or Me._Annee = 2015) Then
			Doc_Lettre_Cotis_Bovine_FenbeLor_Rappel.Write2013_2015(e)
			e.Handled = True
		End If
	End Sub

	Private Shared Sub Write2013_2015(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

		' Mise en place des variables.
		Dim cotis As Cotisation = e.DataEntity
		Dim facture As Facture = cotis.Facture
		Dim adresse As GallaTor.Domain.Entities.IAdresse = cotis.Tiers.AdresseCourrier
		Dim numeroCheptel As String = facture.Tiers.FormattedNumeroTiers
		' Without a call-for-contribution edition history there is no last follow-up to take a
		' rank from, so the method throws with the invoice ID.
		If (facture.EditionAppelCotisation Is Nothing) Then
			Throw New InvalidOperationException("Aucun historique d'�dition n'a �t� trouv� pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
		End If
		Dim rang As Byte
		Dim dtEdition As Date
		' When following an original edition, the date and rank come from the recorded history
		' entry; otherwise this is a new letter dated now, ranked one past the last follow-up,
		' e.g. a last rank of 2 gives rank 3.
		If (e.ModeEdition = ModeEditionDocument.SuiviEditionOriginale) Then
			dtEdition = e.EditHistoView.DateHeureEdition
			rang = e.EditHistoView.Rang
		Else
			dtEdition = DateTime.Now
			rang = CByte(facture.EditionAppelCotisation.DernierSuivi.Rang + 1)
		End If

		' Ecriture dans le doc Word.
		Dim document As WordDocument = e.Document
		document.FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
		document.FormFieldSetValue("Rang", "{0}".ToFormatInvariant(rang))
		' Rank 1 gets the "er" ordinal suffix after the number; every other rank gets the other
		' suffix.
		If (rang = 1) Then
			document.FormFieldSetValue("Indice", "er")
		Else
			document.FormFieldSetValue("Indice", "�me")
		End If
		document.FormFieldSetValue("Cheptel", numeroCheptel)
		document.FormFieldSetValue("NomEleveur", adresse.Destinataire1)
		document.FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
		document.FormFieldSetValue("CPVille", adresse.CodePostalCommune)
		document.FormFieldSetValue("DtEdition", dtEdition.ToShortDateString)
		document.FormFieldSetValue("Annee1", facture.Annee.Notation4Chiffres)
		' Follow-ups are copied into a new collection sorted by rank, so the sentence lists
		' sendings in order.
		Dim tmpCollSuivis As EditHistoSuiviFactCollection = facture.EditionAppelCotisation.Suivis
		Dim collSuivis As EditHistoSuiviFactCollection = EditHistoSuiviFactCollection.NewInstance(
		 tmpCollSuivis.OrderBy(Function(suiv As EditHistoSuiviFact) suiv.Rang))
		Dim s As New StringBuilder
		' Rank 0 writes the first date, rank 1 appends the first reminder and higher ranks append
		' further dates; the loop stops after rank minus one, so for rank 3 the text covers ranks
		' 0, 1 and 2 and leaves out this letter.
		For Each suiv As IEditHistoSuivi In collSuivis
			If (suiv.Rang = 0) Then
				s.Append(suiv.DateHeureEdition.ToShortDateString)
			ElseIf (suiv.Rang = 1) Then
				s.Append(" suivi d'un rappel le " & suiv.DateHeureEdition.ToShortDateString)
			Else
				s.Append(" et le " & suiv.DateHeureEdition.ToShortDateString)
			End If

			If (suiv.Rang = rang - 1) Then Exit For
		Next
		document.FormFieldSetValue("ListeEnvois", s.ToString)
		' The deadline is the edition date plus the delay that Cotisation.DonneDelaiPaiementRappel
		' returns for this rank; DtLimite2 gets the same value.
		document.FormFieldSetValue("DtLimite1", dtEdition.AddDays(Cotisation.DonneDelaiPaiementRappel(rang)).ToShortDateString)
		document.FormFieldSetValue("SommeAPayer", facture.RestePayer.ToCurrencyString(2))
		document.FormFieldSetValue("DtLimite2", dtEdition.AddDays(Cotisation.DonneDelaiPaiementRappel(rang)).ToShortDateString)
	End Sub

	''' <summary>
	''' The reset is declared handled once the base class has run its own reset.
	''' </summary>
	Protected Overrides Sub OnDocumentResetWrittenData(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
		MyBase.OnDocumentResetWrittenData(e)
		e.Handled = True
	End Sub

End Class
