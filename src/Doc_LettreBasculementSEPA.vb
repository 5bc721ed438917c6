' Fills the Word letter announcing the switch-over to SEPA debit for one Facture, only when the
' invoice qualifies. OnDocumentBeginWriteData delegates to the shared Write, which chooses the
' mailing address, checks the invoice's SepaMuse and then either writes seven form fields or sets
' e.Cancel. The event is marked handled in both cases. The start-up letter uses the same fields
' and address logic under different date and type conditions.
Imports Lordaren.Core.Editions
Imports Lordaren.Core.Entities
Imports Lordaren.Elevage.Objets.Belterex
Imports Lordaren.Facturation.Objets
Imports GallaTor.Domain.Entities
Imports GallaTor.Extensions.StringExtensions
Imports GallaTor.Objets
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.Extensions
Imports GallaTor.Office.Interop

Friend NotInheritable Class Doc_LettreBasculementSEPA
    Inherits LordarenWordDocument(Of Facture)

    Public Sub New(ByVal services As IServiceProvider, ByVal nombreExemplaires As Integer)
        MyBase.New(services, nombreExemplaires)
    End Sub

#Region "Description"
    Public Overrides ReadOnly Property Description As String
        Get
            Return "Lettre d'information basculement SEPA (TELBEVAN Elevage)"
        End Get
    End Property
#End Region

#Region "Appel"

#Region "OnLoadingDocuments"
    Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
        ArgumentNullException.ThrowIfNull(e)

        MyBase.OnLoadingDocuments(e)

        e.ModeleFileName = IO.Path.Combine(ModeleDirectory.FullName, "Facturation", "CARAE_Lettre basculement SEPA.doc")
    End Sub
#End Region

#Region "OnDocumentBeginWriteDataFacture"
    Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        MyBase.OnDocumentBeginWriteData(e)

        Write(e)

        ' Set whether Write filled the fields or cancelled.
        e.Handled = True
    End Sub

    Private Shared Sub Write(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        Dim _facture As Facture
        ' Stays Nothing unless the tiers is a breeding cheptel that casts to Cheptel.
        Dim _cheptel As Cheptel = Nothing
        Dim _sepaMuse As SepaMuse
        Dim _cheptelIdentifiant As String
        Dim _dateEdition As Date
        Dim _adresse As IAdresse

        _facture = e.DataEntity
        _sepaMuse = _facture.Sepa
        _cheptelIdentifiant = _facture.Tiers.FormattedNumeroTiers

        ' Only this tiers type is tried; TryCast leaves Nothing if the object is not a Cheptel.
        If _facture.Tiers.NumeroTiers.TypeTiers = TypeTiersEnum.CheptelElevage Then
            _cheptel = TryCast(_facture.Tiers, Cheptel)
        End If

        ' Uses the cheptel's mailing address when one was found; otherwise it uses the invoice's
        ' own address fields through IAdresse.
        _adresse = If(_cheptel Is Nothing, CType(_facture, IAdresse), _cheptel.AdresseCourrier)

        If _sepaMuse IsNot Nothing Then
            ' Fields are written only for a switch-over mandate with a value date on or before 31
            ' Dec 2014 and IsFirst set. A value date of 5 Jan 2015 therefore cancels the letter.
            If _sepaMuse.TypeInitialisationSepa = TypeInitSepa.Basculement Then
                If _facture.DateValeur <= New DateOnly(2014, 12, 31) AndAlso _sepaMuse.IsFirst Then
                    ' A reprint keeps the first edition date of the debit notice; otherwise
                    ' today's date is used.
                    If _facture.EditionAvisPrelevement Is Nothing Then
                        _dateEdition = Date.Now
                    Else
                        _dateEdition = _facture.EditionAvisPrelevement.SuiviInitial.DateHeureEdition
                    End If

                    With e.Document

                        .FormFieldSetValue("NomEleveur", _adresse.Destinataire1)
                        .FormFieldSetValue("Adresse", _adresse.AdresseSeuleFormatted.ToPrintString)
                        .FormFieldSetValue("CPVille", _adresse.CodePostalCommune)
                        .FormFieldSetValue("DtEdition", _dateEdition.ToShortDateString())
                        .FormFieldSetValue("Cheptel", _cheptelIdentifiant)
                        .FormFieldSetValue("CodeOctave", _facture.Tiers.CodeOctagri)
                        .FormFieldSetValue("NumRUM", _sepaMuse.ReferenceUniqueMandat)

                    End With

                Else
                    ' Every failing check sets e.Cancel instead of writing fields, including a
                    ' missing SepaMuse.
                    e.Cancel = True
                End If
            Else
                e.Cancel = True
            End If
        Else
            e.Cancel = True
        End If
    End Sub

#End Region

#Region "OnDocumentResetWrittenData"
    Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        MyBase.OnDocumentResetWrittenData(e)

        ' Handled with nothing cleared beyond the base call.
        e.Handled = True
        Return
    End Sub

#End Region

#End Region

End Class
