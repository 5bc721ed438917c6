' Fills, for one Facture, the Word letter about the transfer of the CVO to the ATM.
' OnLoadingDocuments chooses a single fixed model. OnDocumentBeginWriteData reads the invoice, its
' complementary cotisation and that cotisation's transfer cotisation. From these it derives the
' species wording, the amounts, the edition date and the reminder history, then writes them into
' named form fields. The constructor's year only feeds the description; the years printed in the
' fields come from the invoice. Reset does nothing beyond the base call and marks the event
' handled.
Imports System.Text
Imports Lordaren.Core.Application
Imports Lordaren.Core.Editions
Imports Lordaren.InterServices.Bases
Imports Lordaren.Facturation.Objets
Imports GallaTor.Extensions
Imports GallaTor.Extensions.ObjectExtensions
Imports GallaTor.Extensions.StringExtensions
Imports GallaTor.Objets
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.Extensions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop

Friend NotInheritable Class Doc_LettreAbandonCvo
    Inherits BaseMultiDepartementWordDocument(Of Facture)

    ''' <summary>
    ''' Used only in Description; never Nothing after construction.
    ''' </summary>
    Private ReadOnly _Annee As Annee

#Region "Constructeurs"
    Public Sub New(ByVal services As IServiceProvider, ByVal nombreExemplaires As Integer, ByVal annee As Annee)
        MyBase.New(services, nombreExemplaires)
        ArgumentNullException.ThrowIfNull(annee)
        _Annee = annee
    End Sub
#End Region

#Region "Description"
    Public Overrides ReadOnly Property Description As String
        Get
            ' The year is formatted with the invariant culture into the label.
            Return "Lettre d'information - Transfert de la C.V.O � l'A.T.M - Ann�e {0}".ToFormatInvariant(_Annee)
        End Get
    End Property
#End Region

#Region "Appel"

#Region "OnLoadingDocuments"
    Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
        ArgumentNullException.ThrowIfNull(e)

        MyBase.OnLoadingDocuments(e)

        e.ModeleFileName = IO.Path.Combine(ModeleDirectory.FullName, "Facturation", "CARAE - Lettre information - Transfert CVO � ATM.doc")
    End Sub
#End Region

#Region "OnDocumentBeginWriteDataFacture"
    Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        ArgumentNullException.ThrowIfNull(e)

        MyBase.OnDocumentBeginWriteData(e)

        Dim _facture As Facture
        Dim _cotisation As Cotisation
        Dim _typeCotisation As TypeCotisation
        Dim _cotisationAtm As Cotisation
        Dim _cheptel As String
        Dim _dateEdition As DateTime
        Dim _montantTotal As Decimal

        _facture = e.DataEntity
        ' ComplementCotisation, its TypeCotisation and its CotisationTransfertAtm are used without
        ' checks, so the invoice must carry all three.
        _cotisation = _facture.ComplementCotisation
        _typeCotisation = _cotisation.TypeCotisation
        _cotisationAtm = _cotisation.CotisationTransfertAtm
        _cheptel = _facture.Tiers.FormattedNumeroTiers
        ' The printed total leaves out the CVO when the invoice has one: a net TTC of 150.00 with
        ' a CVO TTC of 30.00 gives 120.00.
        If _facture.HasCvo Then
            _montantTotal = (_facture.Net.Ttc - _facture.CvoTotal.Ttc)
        Else
            _montantTotal = _facture.Net.Ttc
        End If

        ' Called after _montantTotal is taken, so that total comes from the invoice figures as
        ' they stood before this call.
        _facture.RecalculTotaux()

        ' A reprint keeps the date of the letter's first edition; a first print uses the current
        ' date and time.
        If _facture.EditionLettreAbandonCvo Is Nothing Then
            _dateEdition = Date.Now
        Else
            _dateEdition = _facture.EditionLettreAbandonCvo.SuiviInitial.DateHeureEdition
        End If

        Dim _especeString As String
        ' The species code picks the wording written to Espece1, Espece2 and Espece3; any other
        ' code writes the literal #ERROR# text into those fields.
        Select Case _typeCotisation.Espece.ValRef
            Case "BO"
                _especeString = "bovine"
            Case "OC"
                _especeString = "ovine / caprine"
            Case Else
                _especeString = "#ERROR#"
        End Select

        'R�cup�ration des suivis d'�dition
        Dim _dateEnvoiInitial As String = String.Empty
        Dim _nbRappel As String = String.Empty
        Dim _sbDateRappel As New StringBuilder()

        ' History is read in ascending rank. Rank 0 gives the initial sending date, rank 1 starts
        ' the reminder list, and each higher rank is appended after a comma. Ranks 0, 1 and 2 give
        ' the initial date plus "d1, d2".
        For Each edition As EditHistoViewFact In _facture.EditionAppelCotisation.EditHistoViewCollection.OrderBy(Function(ed) ed.Rang)
            If edition.Rang = 0 Then
                _dateEnvoiInitial = edition.DateHeureEdition.ToShortDateString()
            ElseIf edition.Rang = 1 Then
                _sbDateRappel.Append(edition.DateHeureEdition.ToShortDateString())
            Else
                _sbDateRappel.Append(", " & edition.DateHeureEdition.ToShortDateString())
            End If
        Next edition
        ' The reminder count is the follow-up count minus one for the initial sending: 3
        ' follow-ups print 2. It is taken from Suivis, not from the ranked history above.
        _nbRappel = (_facture.EditionAppelCotisation.Suivis.Count - 1).ToNumberString

        With e.Document

            .FormFieldSetValue("Cheptel", _cheptel)
            .FormFieldSetValue("Espece1", _especeString)
            .FormFieldSetValue("Annee1", _facture.Annee.Notation4Chiffres)
            .FormFieldSetValue("NomEleveur", _facture.Destinataire1)
            .FormFieldSetValue("Adresse", _facture.AdresseSeuleFormatted.ToPrintString)
            .FormFieldSetValue("CPVille", _facture.CodePostalCommune)
            .FormFieldSetValue("DtEdition", _dateEdition.ToShortDateString())
            .FormFieldSetValue("DtEnvoiInit", _dateEnvoiInitial)
            .FormFieldSetValue("Espece2", _especeString)
            .FormFieldSetValue("Annee2", _facture.Annee.Notation4Chiffres)
            ' Adds the TTC totals of both cotisations, for example 100.00 + 20.00 prints 120.00
            ' with two decimals.
            .FormFieldSetValue("MontantCot", (_cotisation.TotalTtc + _cotisationAtm.TotalTtc).ToCurrencyString(2))
            .FormFieldSetValue("MontantCvo", _cotisationAtm.TotalHT.ToCurrencyString(2))
            .FormFieldSetValue("MontantCvoTTC", _cotisationAtm.TotalTtc.ToCurrencyString(2))
            .FormFieldSetValue("NbRappel", _nbRappel)
            .FormFieldSetValue("DatesRappel", _sbDateRappel.ToString())
            .FormFieldSetValue("Espece3", _especeString)
            .FormFieldSetValue("Annee3", _facture.Annee.Notation4Chiffres)
            .FormFieldSetValue("Montant", _montantTotal.ToCurrencyString(2))
            .FormFieldSetValue("Montant2", _montantTotal.ToCurrencyString(2))
            ' Uses the transfer cotisation's CVO total, whereas MontantCvoTTC uses its overall TTC
            ' total.
            .FormFieldSetValue("MontantCvo2", _cotisationAtm.CvoTotal.Ttc.ToCurrencyString(2))
        End With

        ' Marked handled once every field has been written.
        e.Handled = True
        Return
    End Sub
#End Region

#Region "OnDocumentResetWrittenData"
    Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        MyBase.OnDocumentResetWrittenData(e)

        e.Handled = True
        Return
    End Sub
#End Region

#End Region

End Class
