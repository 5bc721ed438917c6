' Fills a Word template for an amendment to an automatic debit membership with the holder's
' identity, address and bank details. The year passed at construction selects both the description
' and the template: 2013 or earlier uses the non-SEPA file, later years the SEPA file. Write fills
' fields only when the current tiers is an Eleveur; for any other type it sets e.Cancel and writes
' nothing. Reset adds nothing to the base behaviour, since the template has only form fields.
Imports System.IO
Imports System.IO.Abstractions
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Core.Entities
Imports GallaTor.Domain.Entities
Imports Lordaren.InterServices.Objets
Imports Lordaren.Facturation.Objets

Friend NotInheritable Class Doc_AvenantPrelevementAutoFenbeLor
    Inherits LordarenWordDocument(Of AdhesionPrelAuto)

    Private ReadOnly _Annee As Annee

    Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As Annee)
        MyBase.New(services, nombreExemplaires)
        ArgumentNullException.ThrowIfNull(annee, NameOf(annee))
        _Annee = annee
    End Sub

    Public Overrides ReadOnly Property Description As String
        Get
            ' The same 2013 threshold as in OnLoadingDocuments keeps the description and the
            ' template in step. For example, 2014 gives the SEPA wording.
            If Not (_Annee <= 2013) Then
                Return "Avenant � l'adh�sion au pr�l�vement automatique SEPA (CARA Elevage)"
            Else
                Return "Avenant � l'adh�sion au pr�l�vement automatique (CARA Elevage)"
            End If
        End Get
    End Property

    Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
        ArgumentNullException.ThrowIfNull(e, NameOf(e))
        MyBase.OnLoadingDocuments(e)
        If _Annee <= 2013 Then
            e.ModeleFileName = Path.Combine(ModeleDirectory.FullName, "Facturation", "CARAE - Avenant Adh�sion pr�l�vement automatique.doc")
        Else
            e.ModeleFileName = Path.Combine(ModeleDirectory.FullName, "Facturation", "CARAE - Avenant Adh�sion pr�l�vement automatique SEPA.doc")
        End If
    End Sub

    Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of AdhesionPrelAuto, WordDocument))
        MyBase.OnDocumentBeginWriteData(e)
        Call Write(e)
        e.Handled = True
    End Sub

    Private Shared Sub Write(e As DocumentWriteDataEventArgs(Of AdhesionPrelAuto, WordDocument))
        'Modele : Aucun acces edition document disponible.
        'Champs:
        '       -Cheptel ; 
        '       -NomEleveur ; 
        '       -Adresse ; 
        '       -CPVille ; 
        '       -Cheptel2 ; 
        '       -NomBanque ; 
        '       -RIB ; 
        '       -IBAN; 
        '       -BIC

        With e.DataEntity
            ' Data comes from the tiers' current record (TiersActuel) and its billing address, not
            ' from the adhesion's own tiers reference.
            Dim tiersActuel As Tiers = .Tiers.TiersActuel
            Dim adresseFacturation As IAdresse = tiersActuel.AdresseFacturation
            Dim referenceTiers As String = tiersActuel.FormattedNumeroTiers
            If tiersActuel.NumeroTiers.TypeTiers = TypeTiersEnum.Eleveur Then
                With e.Document
                    .FormFieldSetValue("Cheptel", referenceTiers)
                    .FormFieldSetValue("NomEleveur", adresseFacturation.Destinataire1)
                    .FormFieldSetValue("Adresse", adresseFacturation.AdresseSeuleFormatted.ToPrintString)
                    .FormFieldSetValue("CPVille", adresseFacturation.CodePostalCommune)
                    .FormFieldSetValue("Cheptel2", referenceTiers)
                    .FormFieldSetValue("RIB", e.DataEntity.RibComplet)
                    .FormFieldSetValue("NomBanque", e.DataEntity.NomBanque)
                    .FormFieldSetValue("IBAN", e.DataEntity.IbanFormatted)
                    .FormFieldSetValue("BIC", e.DataEntity.Bic)
                End With
            Else
                ' Cancel is set for non-Eleveur tiers, yet the caller still sets Handled to True
                ' after Write returns.
                e.Cancel = True
            End If
            '------- End Remplissage --------
        End With
    End Sub

    Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of AdhesionPrelAuto, WordDocument))
        MyBase.OnDocumentResetWrittenData(e)
        ' No tables need clearing here; the next write simply overwrites the form fields.
        e.Handled = True
    End Sub

End Class
