' Fills a Word letter template that calls a breeder's yearly bovine contribution, using one
' Cotisation entity per document, for the years 2013, 2014 and 2015. The year given to the
' constructor picks both the template file in OnLoadingDocuments and the writer routine that
' OnDocumentBeginWriteData calls. Each writer reads the invoice, the mailing address, the previous
' year's UBE figures and the last livestock book edition, then fills fixed fields. It then builds
' a queue of numbered optional paragraphs, which is drained in order into the ComplementNTitre,
' ComplementNA and ComplementNB slots. Draft GGF mode cancels writing before any field is set. A
' missing UBE load shows a critical message, and the writer returns False after the header fields
' have already been written.
Option Strict On

Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.Statistiques
Imports Lordaren.Facturation.Objets
Imports Lordaren.Core
Imports Lordaren.Core.Editions
Imports GallaTor.Extensions
Imports GallaTor.Objets.References
Imports GallaTor.Objets.Editions
Imports GallaTor.UI.Core
Imports GallaTor.Domain.Entities
Imports GallaTor.Office.Interop
Imports System.IO

''' <summary>
''' Word document bound to a Cotisation entity. Each instance serves one contribution year, which
''' the constructor fixes.
''' </summary>
Friend NotInheritable Class Doc_Lettre_Cotis_Bovine_FenbeLor
    Inherits LordarenWordDocument(Of Cotisation)

#Region " Propri�t�s "

    ''' <summary>
    ''' The only state of the class. Description, template selection and writer dispatch all compare
    ''' it against 2013, 2014 and 2015. For any other value, no template path is set here and no
    ''' writer runs.
    ''' </summary>
    Private ReadOnly _Annee As Annee

#End Region

#Region " Constructeurs "

    ''' <summary>
    ''' The copy count and the services go to the base document. VB requires the MyBase.New call to
    ''' come first, so the null check on the year runs after base construction.
    ''' </summary>
    Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As Annee)

        MyBase.New(services, nombreExemplaires)

        ' A null year is rejected here, so every later comparison on _Annee can assume a value.
        ArgumentNullException.ThrowIfNull(annee)

        _Annee = annee

    End Sub

#End Region

#Region " Impl�mentations de BaseDocument "

    ''' <summary>
    ''' Label of the document. For a supported year it is the fixed text with the year appended
    ''' through invariant formatting, so 2014 gives the label ending in "Année 2014". Any other year
    ''' returns the error marker string instead.
    ''' </summary>
    Public Overrides ReadOnly Property Description As String
        Get
            Select Case _Annee
                ' The same three years as the template and writer branches below; adding a year
                ' means extending all three places together.
                Case 2013, 2014, 2015 : Return "Lettre - Appel Cotisation Bovine - Ann�e {0}".ToFormatInvariant(_Annee)
                Case Else : Return "!! ERROR !!"
            End Select
        End Get
    End Property

#End Region

#Region " Impl�mentations de WordDocument "

    ''' <summary>
    ''' Lets the base set up loading first, then points ModeleFileName at a year-specific template
    ''' under the model directory. For 2014 the path becomes
    ''' ModeleDirectory\Cotisation\2014\COTIS_CARAE_Courrier Bovins 2014.doc. For an unsupported
    ''' year, whatever the base assigned is kept.
    ''' </summary>
    Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)

        ' Fails fast on missing event arguments before the base handler or the path logic touches
        ' them.
        ArgumentNullException.ThrowIfNull(e)

        MyBase.OnLoadingDocuments(e)

        ' Common parent folder of all the yearly template subfolders.
        Dim cotiDir As String = Path.Combine(ModeleDirectory.FullName, "Cotisation")

        If (_Annee = 2013) Then
            e.ModeleFileName = Path.Combine(cotiDir, "2013", "COTIS_CARAE_Courrier Bovins 2013.doc")
        ElseIf (_Annee = 2014) Then
            e.ModeleFileName = Path.Combine(cotiDir, "2014", "COTIS_CARAE_Courrier Bovins 2014.doc")
        ElseIf (_Annee = 2015) Then
            e.ModeleFileName = Path.Combine(cotiDir, "2015", "COTIS_CARAE_Courrier Bovins 2015.doc")
        End If

    End Sub

    ''' <summary>
    ''' Entry point for filling one document. The base handler runs first, then draft GGF mode stops
    ''' everything, then the year-specific writer runs and its result becomes Handled.
    ''' </summary>
    Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

        ArgumentNullException.ThrowIfNull(e)

        MyBase.OnDocumentBeginWriteData(e)

        ' In draft GGF mode both Cancel and Handled are set and the method leaves before any
        ' writer runs, so no field of the template is touched.
        If e.ModeEdition = ModeEditionDocument.EditionBrouillonGGF Then
            e.Cancel = True
            e.Handled = True
            Exit Sub
        End If

        ' A writer returns False only when the UBE data could not be loaded, so Handled then
        ' reports the document as not handled. For years outside 2013 to 2015, Handled keeps the
        ' base value.
        If (_Annee = 2013) Then
            e.Handled = Write2013(e)
        ElseIf (_Annee = 2014) Then
            e.Handled = Write2014(e)
        ElseIf (_Annee = 2015) Then
            e.Handled = Write2015(e)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Writes the 2013 letter. It fills the mailing note, the date, the address, the call wording
    ''' and the movement recap, then the discount message. Only after those does it check the UBE
    ''' data, so a failed load still leaves those fields filled. It returns True once all optional
    ''' paragraphs and the closing fields are written.
    ''' </summary>
    Private Shared Function Write2013(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument)) As Boolean

        ' The contribution is the single data entity of the document, and the invoice and
        ' contribution type are reached through it.
        Dim _Co As Cotisation = e.DataEntity
        Dim _Fact As Facture = _Co.Facture
        Dim _TypCo As TypeCotisation = _Co.TypeCotisation

        ' UBE figures are loaded for the previous year (Annee - 1), keyed by a cheptel identifier
        ' built from the contribution's tiers number. Nothing means no data, which is handled
        ' further down after the header fields.
        Dim Ubes As CalculUbe

        'R�cup UBE
        Ubes = CalculUbe.Load(New Lordaren.Elevage.Objets.Arsoe.IdentifiantCheptel(_Co.NumeroTiers), _Co.Annee - 1)

        ' The address comes from the contribution's tiers, while the printed cheptel number comes
        ' from the invoice's tiers.
        Dim Adresse As IAdresse = _Co.Tiers.AdresseCourrier
        Dim NumCheptel As String = _Fact.Tiers.FormattedNumeroTiers

        ' DirectCast throws InvalidCastException if the invoice's tiers is not a Cheptel. The
        ' result is the last livestock book edition for the previous year, or Nothing when there
        ' is none. It drives both the mailing note and the optional book paragraph.
        Dim _EditLivre As HistoArsoeEdit = DirectCast(_Fact.Tiers, Cheptel).EditionsArsoe.GetLastEditionLivreBovin(_Co.Annee - 1, True)
        ' The department is used in 2013 only to choose the contact sentence for electronic
        ' notification.
        Dim dept As Departement = _Co.NumeroTiers.ToDepartement()
        Dim msgRemise As String


        ' Number inserted into the book paragraph text below.
        Dim noTelIPG As String = "01.02.03.04.05"
        ' Builds the mailing instruction note. "Env.Ret." is set for invoices, and " - " is added
        ' only when something precedes it. For example, an invoice with a 12-page book in 2013
        ' gives "Env.Ret. - LB 2012 (pg: 12)", and a direct-debit contribution gives only "LB 2012
        ' (pg: 12)".
        Dim infosMepSP As String = String.Empty
        If _Fact.EstFacture Then
            infosMepSP = "Env.Ret."
        End If
        If _EditLivre IsNot Nothing Then
            If (Not String.IsNullOrEmpty(infosMepSP)) Then
                infosMepSP &= " - "
            End If
            infosMepSP &= "LB {0} (pg: {1})".ToFormatInvariant(_Co.Annee - 1, _EditLivre.NombrePages)
        End If

        ' Every FormFieldSetValue call inside this block writes to the Word document being
        ' produced for this contribution.
        With e.Document

            .FormFieldSetValue("InfoMiseSousPli", infosMepSP)

            'Edition

            If e.ModeEdition = ModeEditionDocument.EditionRefactoHistorique Then
                ' A historical re-edition prints the date of the original edition taken from
                ' EditHistoView; every other mode prints today's date.
                .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
            Else
                .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString)
            End If

            'Cheptel
            .FormFieldSetValue("Cheptel", NumCheptel)

            'Adresse
            .FormFieldSetValue("NomEleveur", Adresse.Destinataire1)
            .FormFieldSetValue("Adresse", Adresse.AdresseSeuleFormatted.ToPrintString)
            .FormFieldSetValue("CPVille", Adresse.CodePostalCommune)

            ' The call wording depends on TypeFacture. "F" shows the payment deadline from
            ' DateLimitePaiement, and "P" shows the debit date from the billing request's
            ' DateReglement. Any other code leaves the field empty.
            Dim LibAppelCotis As String = String.Empty
            If _Co.TypeFacture = "F" Then
                'F: Facture, P: Pr�l�vement
                LibAppelCotis = "L�appel de cotisation bovine 2013, � r�gler avant le {0}, incluant :".ToFormatInvariant(_Fact.DateLimitePaiement.ToShortDateString)
            ElseIf _Co.TypeFacture = "P" Then
                LibAppelCotis = "L'avis de pr�l�vement de votre cotisation bovine 2013, dont la somme sera pr�lev�e sur votre compte le {0} et compos� des �l�ments suivants :".ToFormatInvariant(_Fact.DemandeFacturation.DateReglement.ToShortDateString)
            End If
            .FormFieldSetValue("LibelleAppelCotis", LibAppelCotis)
            ' Starts empty; if TauxMouvementElectronique matches none of the three branches below
            ' (a negative value), the InfoRemise field is written empty.
            msgRemise = String.Empty

            'R�capitulatif
            .FormFieldSetValue("NbPapier", _Co.NombreMouvementPapier.ToNumberString)
            .FormFieldSetValue("NbElectronique", _Co.NombreMouvementElectronique.ToNumberString)
            ' The ignored-purchases note appears only for a positive count. Otherwise the field is
            ' written empty so the template placeholder is cleared.
            If _Co.NombreMouvementIgnore > 0 Then
                .FormFieldSetValue("InfoNbIgnore", "+ {0} achats d�animaux �trangers ignor�s dans le calcul du taux.".ToFormatInvariant(_Co.NombreMouvementIgnore))
            Else
                .FormFieldSetValue("InfoNbIgnore", "")
            End If

            .FormFieldSetValue("TxPapier", _Co.LibelleTauxMouvementPapier)
            .FormFieldSetValue("TxElec", _Co.LibelleTauxMouvementElectronique)

            ' TauxMouvementElectronique is a fraction, while TauxMinRemiseNotifElectronique is a
            ' percentage, hence the division by 100. With a threshold of 50 and a rate of 0.3, the
            ' middle branch applies, where the discount depends on AvecRemiseNotifElectronique.
            ' With a rate of 0.6, the last branch grants it. A zero rate only switches the wording
            ' on whether the breeder is enrolled.
            If _Co.TauxMouvementElectronique = 0 Then
                If _Co.AdherantNotificationElectronique Then
                    msgRemise = "Avec {0} de notifications saisies par internet, vous ne b�n�ficiez pas de la r�duction de cotisation de 0,20 � HT par bovin.".ToFormat(_Co.LibelleTauxMouvementElectronique)
                Else
                    msgRemise = "N'�tant pas inscrit � un service de d�claration par voie �lectronique, vous ne b�n�ficiez pas de la remise de 0,20 � HT par bovin."
                End If
            ElseIf (_Co.TauxMouvementElectronique > 0 And _Co.TauxMouvementElectronique < _TypCo.TauxMinRemiseNotifElectronique / 100) Then
                If _Co.AvecRemiseNotifElectronique Then
                    ' The discount amount is 0.20 per bovine, formatted as currency with two
                    ' decimals; 45 bovines give 9.00.
                    msgRemise = "Malgr� seulement {0} de notifications saisies par internet, vous b�n�ficiez exceptionnellement de la r�duction de cotisation qui repr�sente {1:C2} HT cette ann�e.".ToFormat(_Co.LibelleTauxMouvementElectronique, _Co.NombreBovins * 0.2D)
                Else
                    msgRemise = "Avec {0} de notifications saisies par internet, vous ne b�n�ficiez pas de la r�duction de cotisation de 0,20 � HT par bovin cette ann�e.".ToFormat(_Co.LibelleTauxMouvementElectronique)
                End If
            ElseIf _Co.TauxMouvementElectronique >= _TypCo.TauxMinRemiseNotifElectronique / 100 Then
                msgRemise = "Avec {0} de notifications saisies par internet, vous b�n�ficiez de la r�duction de cotisation qui repr�sente {1:C2} HT cette ann�e.".ToFormat(_Co.LibelleTauxMouvementElectronique, _Co.NombreBovins * 0.2D)
            End If
            .FormFieldSetValue("InfoRemise", msgRemise)

            'Information N�tification �lectronique
            If _Co.NombreMouvementElectronique = 0 Then
                ' With no electronic movements, the contact sentence depends on the department.
                ' For any department other than the two tested, nothing is written and the field
                ' keeps its template content. When there are electronic movements, the field is
                ' cleared.
                If (dept = Departement.BasRhin) Then
                    .FormFieldSetValue("InfoContactNotifElec", "Si ce service vous int�resse, vous pouvez nous contacter au 01.02.03.04.07 pour plus de renseignements.")
                ElseIf (dept = Departement.HautRhin) Then
                    .FormFieldSetValue("InfoContactNotifElec", "Si ce service vous int�resse, vous pouvez nous contacter au 01.02.03.04.08 pour plus de renseignements.")
                End If
            Else
                .FormFieldSetValue("InfoContactNotifElec", "")
            End If


            'V�rif Ubes

            If Ubes Is Nothing Then
                ' Without UBE data the user gets a critical message naming the cheptel, and False
                ' is returned. The fields above stay filled, while the day counts, UBEs, optional
                ' paragraphs and closing are not written.
                UserMessage.MessageCritical("Erreur chargement C.V.O", "Aucune donn�e C.V.O d�taill�e n'a pu �tre charg�e pour le cheptel {0}.", NumCheptel)
                Return False
            Else

                'Jours Pr�sents
                .FormFieldSetValue("NbJVache", Ubes.NombreJoursVache.ToNumberString)
                ' Day counts are printed as whole numbers; the averages below turn them into mean
                ' head counts.
                .FormFieldSetValue("NbJGenisse", Ubes.NombreJoursGenisse.ToNumberString)
                .FormFieldSetValue("NbJMale", Ubes.NombreJoursMale.ToNumberString)
                ' The average herd size is days present divided by 365.25 with two decimals; 7305
                ' cow-days give 20.00.
                .FormFieldSetValue("MoyVache", (Ubes.NombreJoursVache / 365.25).ToNumberString(2))
                .FormFieldSetValue("MoyGenisse", (Ubes.NombreJoursGenisse / 365.25).ToNumberString(2))
                .FormFieldSetValue("MoyMale", (Ubes.NombreJoursMale / 365.25).ToNumberString(2))

                'UBEs
                .FormFieldSetValue("UbeVache", Ubes.UbeVache.ToNumberString(2))
                .FormFieldSetValue("UbeAutre", Ubes.UbeAutresBovins.ToNumberString(2))
                ' The total UBE is computed here as the sum of the cow and other-bovine figures
                ' rather than read from the data.
                .FormFieldSetValue("UbeTotal", (Ubes.UbeVache + Ubes.UbeAutresBovins).ToNumberString(2))

                ' Paragraph numbers continue the letter's numbered list from 3. Each optional
                ' paragraph that is added uses the current value in its title and then advances
                ' it.
                Dim index As Integer = 3 'Index num�ro de page
                ' Each optional paragraph is exactly three entries: a title, line A and line B.
                ' The order of the enqueues therefore fixes which Complement slot group each
                ' paragraph lands in.
                Dim lstInfos As New Queue(Of String)
                'Livre & R�cap Fisc.
                If _EditLivre IsNot Nothing Then
                    ' The book paragraph is added only when a previous-year book edition exists,
                    ' so the paragraph that follows it takes number 3 otherwise.
                    lstInfos.Enqueue(("{0}." & vbTab & "Votre livre des bovins et votre r�capitulatif fiscal pour 2012.").ToFormatInvariant(index))
                    lstInfos.Enqueue("Le livre des bovins et le r�capitualitif fiscal vous sont envoy�s par d�faut pour l'ann�e 2012 (01/01 au 31/12).")
                    lstInfos.Enqueue("Depuis 2011, nous vous proposons de vous envoyer ces documents � un autre moment de l'ann�e, en fonction de vos besoins, en particulier comptables. Si vous �tes int�ress�, merci de nous contacter au " & noTelIPG & ".")
                    index += 1
                End If

                ' Stays True when no active direct-debit adhesion for this contribution's
                ' organisme is found. The check runs only when the invoice is not already paid by
                ' direct debit; otherwise no payment paragraph is added.
                Dim avecPMNT As Boolean = True
                If Not _Fact.EstPrelevement Then
                    ' A Nothing or empty collection leaves avecPMNT True, so the breeder receives
                    ' the new-payment-mode offer.
                    Dim adhs As AdhesionPrelAutoCollection = AdhesionPrelAutoCollection.Load(_Co.Tiers)
                    If (adhs IsNot Nothing) AndAlso adhs.Count > 0 Then
                        For Each adh As AdhesionPrelAuto In adhs
                            ' In 2013 an adhesion matches on active status and organisme code
                            ' alone. The later years also require the same detenteur number.
                            If adh.EstActif And adh.CodeOrganisme = _Co.CodeOrganisme Then
                                avecPMNT = False
                                Exit For
                            End If
                        Next
                    End If

                    If avecPMNT Then
                        ' The offer is made only when the net amount including tax is at least
                        ' 100; below that, no paragraph is added and the number stays as it is.
                        ' The reply deadline is DateLimitePaiement minus 7 days, so a limit of
                        ' 15/03 prints 08/03.
                        If _Fact.Net.Ttc >= 100D Then
                            lstInfos.Enqueue(("{0}." & vbTab & "Un nouveau mode de paiement : le pr�l�vement automatique.").ToFormatInvariant(index))
                            lstInfos.Enqueue("Pour payer cette cotisation, nous vous proposons depuis 2010 de souscrire au pr�l�vement automatique et de b�n�ficier d'une remise de 3 % sur cette somme.")
                            lstInfos.Enqueue("Si vous �tes int�ress�, vous pouvez nous contacter au 01.02.03.04.05 avant le {0}. Vous recevrez ensuite les documents n�cessaires � la mise en place de ce pr�l�vement automatique.".ToFormatInvariant(_Fact.DateLimitePaiement.AddDays(-7).ToShortDateString))
                            index += 1
                        End If
                    Else
                        ' An active adhesion for the same organisme leads instead to an invitation
                        ' to add this contribution to the existing direct debit, with the same
                        ' 7-day-early deadline.
                        lstInfos.Enqueue(("{0}." & vbTab & "Payer cette cotisation par pr�l�vement automatique, c'est encore possible !").ToFormatInvariant(index))
                        lstInfos.Enqueue("Vous avez souscrit au pr�l�vement automatique pour d'autres prestations de l'Organisme Exemple.")
                        lstInfos.Enqueue("Si vous souhaitez inclure la cotisation I.P.G � votre autorisation de pr�l�vement et b�n�ficier de la remise de 3 %, vous pouvez nous contacter au 01.02.03.04.05 avant le {0}.".ToFormatInvariant(_Fact.DateLimitePaiement.AddDays(-7).ToShortDateString))
                        index += 1
                    End If
                End If


                'Facturation des bouclettes 2012  
                If _Co.AvecFactBouclesN10 Or _Co.AvecFactBouclesR2Elec Then
                    ' The loop paragraph is added when either loop-billing flag is set. It is the
                    ' last paragraph, so the index is not advanced afterwards.
                    lstInfos.Enqueue(("{0}." & vbTab & "La liste des boucles �lectroniques command�es en 2012.").ToFormatInvariant(index))
                    lstInfos.Enqueue("Comme pr�vu, l'appel de cotisation 2013 comporte cette ann�e la refacturation du surco�t des boucles �l�ctroniques que vous avez command� en 2012.")
                    lstInfos.Enqueue("Vous trouverez ci-joint une liste d�taillant l'ensemble des boucles qui vous sont refactur�es au titre de 2012.")
                End If


                ' Drains the queue into the slots in order, writing an empty string once the queue
                ' runs out. The three 2013 groups hold nine entries, which is exactly the book,
                ' payment and loop paragraphs together. For example, with only the loop paragraph,
                ' it fills Complement1 numbered 3, and groups 2 and 3 are blanked.
                Dim complement As String = String.Empty

                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement1Titre", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement1A", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement1B", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement2Titre", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement2A", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement2B", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement3Titre", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement3A", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement3B", complement)

                ' The closing phrase depends on TypeFacture. The invoice wording mentions waiting
                ' for payment, and any code other than "F" or "P" writes nothing.
                If _Co.TypeFacture = "F" Then
                    .FormFieldSetValue("Salutations", "Dans l�attente de la r�ception de votre cotisation et restant")
                ElseIf _Co.TypeFacture = "P" Then
                    .FormFieldSetValue("Salutations", "Restant")
                End If

                ' Fixed contact number for the footer field.
                .FormFieldSetValue("TelIPG", "01.02.03.04.05")
            End If
        End With

        'Succ�s Doc
        Return True
    End Function

    ''' <summary>
    ''' Writes the 2014 letter along the same path as 2013. The discount is 0.10 per bovine. The
    ''' mailing note can also flag internet information. A previous edition with model code 40108
    ''' suppresses the dashboard and book paragraphs. Four paragraph groups are available, numbered
    ''' from 2.
    ''' </summary>
    Private Shared Function Write2014(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument)) As Boolean

        Dim _Co As Cotisation = e.DataEntity
        Dim _Fact As Facture = _Co.Facture
        Dim _TypCo As TypeCotisation = _Co.TypeCotisation

        Dim Ubes As CalculUbe

        'R�cup UBE
        Ubes = CalculUbe.Load(New Lordaren.Elevage.Objets.Arsoe.IdentifiantCheptel(_Co.NumeroTiers), _Co.Annee - 1)

        Dim Adresse As IAdresse = _Co.Tiers.AdresseCourrier
        Dim NumCheptel As String = _Fact.Tiers.FormattedNumeroTiers

        Dim _EditLivre As HistoArsoeEdit = DirectCast(_Fact.Tiers, Cheptel).EditionsArsoe.GetLastEditionLivreBovin(_Co.Annee - 1, True)
        Dim dept As Departement = _Co.NumeroTiers.ToDepartement()
        Dim msgRemise As String


        ' Becomes True when any earlier edition of this contribution has model code 40108. Every
        ' edition is scanned, and the result suppresses the dashboard and book paragraphs.
        Dim wasRelanced As Boolean = False
        With e.Document
            For Each edition As EditHistoViewFact In _Co.Editions
                If edition.CodeModele = 40108 Then
                    wasRelanced = True
                End If
            Next
        End With


        ' Picks the first number for the department tested here, or for any department once the
        ' current date reaches the fixed cutoff in the code; otherwise it picks the second number.
        ' It is used only inside the book paragraph.
        Dim noTelIPG As String = If(dept = Departement.BasRhin Or Date.Now >= New Date(2014, 2, 10), "01.02.03.04.05", "01.02.03.04.06")

        Dim infosMepSP As String = String.Empty
        If _Fact.EstFacture Then
            infosMepSP = "Env.Ret."
        End If
        If _EditLivre IsNot Nothing Then
            If (Not String.IsNullOrEmpty(infosMepSP)) Then
                infosMepSP &= " - "
            End If
            infosMepSP &= "LB {0} (pg: {1})".ToFormatInvariant(_Co.Annee - 1, _EditLivre.NombrePages)
        End If
        ' Breeders not enrolled in electronic notification get "Info. Internet" appended to the
        ' note. An invoice with no book edition and no enrollment gives "Env.Ret. - Info.
        ' Internet".
        If Not _Co.AdherantNotificationElectronique Then
            If (Not String.IsNullOrEmpty(infosMepSP)) Then
                infosMepSP &= " - "
            End If
            infosMepSP &= "Info. Internet"
        End If

        With e.Document

            .FormFieldSetValue("InfoMiseSousPli", infosMepSP)

            'Edition

            If e.ModeEdition = ModeEditionDocument.EditionRefactoHistorique Then
                ' As in 2013, a historical re-edition reprints the original edition date instead
                ' of today's date.
                .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
            Else
                .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString)
            End If

            'Cheptel
            .FormFieldSetValue("Cheptel", NumCheptel)

            'Adresse
            .FormFieldSetValue("NomEleveur", Adresse.Destinataire1)
            .FormFieldSetValue("Adresse", Adresse.AdresseSeuleFormatted.ToPrintString)
            .FormFieldSetValue("CPVille", Adresse.CodePostalCommune)

            Dim LibAppelCotis As String = String.Empty
            If _Co.TypeFacture = "F" Then
                'F: Facture, P: Pr�l�vement
                LibAppelCotis = "L�appel de cotisation bovine 2014, � r�gler avant le {0}, incluant :".ToFormatInvariant(_Fact.DateLimitePaiement.ToShortDateString)
            ElseIf _Co.TypeFacture = "P" Then
                LibAppelCotis = "L'avis de pr�l�vement de votre cotisation bovine 2014, dont la somme sera pr�lev�e sur votre compte le {0} et compos� des �l�ments suivants :".ToFormatInvariant(_Fact.DemandeFacturation.DateReglement.ToShortDateString)
            End If
            .FormFieldSetValue("LibelleAppelCotis", LibAppelCotis)
            msgRemise = String.Empty

            'R�capitulatif
            .FormFieldSetValue("NbPapier", _Co.NombreMouvementPapier.ToNumberString)
            .FormFieldSetValue("NbElectronique", _Co.NombreMouvementElectronique.ToNumberString)
            If _Co.NombreMouvementIgnore > 0 Then
                .FormFieldSetValue("InfoNbIgnore", "+ {0} achats d�animaux �trangers ignor�s dans le calcul du taux.".ToFormatInvariant(_Co.NombreMouvementIgnore))
            Else
                .FormFieldSetValue("InfoNbIgnore", "")
            End If

            .FormFieldSetValue("TxPapier", _Co.LibelleTauxMouvementPapier)
            .FormFieldSetValue("TxElec", _Co.LibelleTauxMouvementElectronique)

            ' Same three-branch decision as 2013, but with a discount of 0.10 per bovine, so 45
            ' bovines give 4.50 in the currency format.
            If _Co.TauxMouvementElectronique = 0 Then
                If _Co.AdherantNotificationElectronique Then
                    msgRemise = "Avec {0} de notifications saisies par internet, vous ne b�n�ficiez pas de la r�duction de cotisation de 0,10 � HT par bovin.".ToFormat(_Co.LibelleTauxMouvementElectronique)
                Else
                    msgRemise = "N'�tant pas inscrit � un service de d�claration par voie �lectronique, vous ne b�n�ficiez pas de la remise de 0,10 � HT par bovin."
                End If
            ElseIf (_Co.TauxMouvementElectronique > 0 And _Co.TauxMouvementElectronique < _TypCo.TauxMinRemiseNotifElectronique / 100) Then
                If _Co.AvecRemiseNotifElectronique Then
                    msgRemise = "Malgr� seulement {0} de notifications saisies par internet, vous b�n�ficiez exceptionnellement de la r�duction de cotisation qui repr�sente {1:C2} HT cette ann�e.".ToFormat(_Co.LibelleTauxMouvementElectronique, _Co.NombreBovins * 0.1D)
                Else
                    msgRemise = "Avec {0} de notifications saisies par internet, vous ne b�n�ficiez pas de la r�duction de cotisation de 0,10 � HT par bovin cette ann�e.".ToFormat(_Co.LibelleTauxMouvementElectronique)
                End If
            ElseIf _Co.TauxMouvementElectronique >= _TypCo.TauxMinRemiseNotifElectronique / 100 Then
                msgRemise = "Avec {0} de notifications saisies par internet, vous b�n�ficiez de la r�duction de cotisation qui repr�sente {1:C2} HT cette ann�e.".ToFormat(_Co.LibelleTauxMouvementElectronique, _Co.NombreBovins * 0.1D)
            End If
            .FormFieldSetValue("InfoRemise", msgRemise)

            'Information N�tification �lectronique
            If _Co.NombreMouvementElectronique = 0 Then
                ' In 2014 the contact sentence does not depend on the department; it is written
                ' whenever no electronic movement was recorded.
                .FormFieldSetValue("InfoContactNotifElec", "Si ce service vous int�resse, vous pouvez nous contacter au 01.02.03.04.07 pour plus de renseignements.")
            Else
                .FormFieldSetValue("InfoContactNotifElec", "")
            End If


            'V�rif Ubes

            If Ubes Is Nothing Then
                ' On missing UBE data the writer stops here with False, after the header and recap
                ' fields are already set.
                UserMessage.MessageCritical("Erreur chargement C.V.O", "Aucune donn�e C.V.O d�taill�e n'a pu �tre charg�e pour le cheptel {0}.", NumCheptel)
                Return False
            Else

                'Jours Pr�sents
                .FormFieldSetValue("NbJVache", Ubes.NombreJoursVache.ToNumberString)
                .FormFieldSetValue("NbJGenisse", Ubes.NombreJoursGenisse.ToNumberString)
                .FormFieldSetValue("NbJMale", Ubes.NombreJoursMale.ToNumberString)
                ' Same 365.25-day averaging as 2013: 3652 heifer-days give 10.00.
                .FormFieldSetValue("MoyVache", (Ubes.NombreJoursVache / 365.25).ToNumberString(2))
                .FormFieldSetValue("MoyGenisse", (Ubes.NombreJoursGenisse / 365.25).ToNumberString(2))
                .FormFieldSetValue("MoyMale", (Ubes.NombreJoursMale / 365.25).ToNumberString(2))

                'UBEs
                .FormFieldSetValue("UbeVache", Ubes.UbeVache.ToNumberString(2))
                .FormFieldSetValue("UbeAutre", Ubes.UbeAutresBovins.ToNumberString(2))
                .FormFieldSetValue("UbeTotal", (Ubes.UbeVache + Ubes.UbeAutresBovins).ToNumberString(2))

                ' Numbering starts at 2 in 2014 because the dashboard paragraph may take the first
                ' optional position.
                Dim index As Integer = 2 'Index num�ro de page
                Dim lstInfos As New Queue(Of String)

                'Tableau de bord avant Mars
                If (Not wasRelanced And _Co.DateCreation.Month <= 3) Then
                    lstInfos.Enqueue(("{0}." & vbTab & "Votre tableau de bord I.P.G pour l�ann�e 2013.").ToFormatInvariant(index))
                    lstInfos.Enqueue("Ce document reprend les principaux crit�res qualit� I.P.G calcul�s pour votre cheptel.")
                    lstInfos.Enqueue("Nous vous rappelons qu�une identification d�ficiente peut avoir des cons�quences financi�res importantes dans le cadre de la conditionnalit� des aides PAC, en cas de contr�le.")
                    index += 1
                End If

                'Livre & R�cap Fisc.
                If _EditLivre IsNot Nothing And Not wasRelanced Then
                    lstInfos.Enqueue(("{0}." & vbTab & "Votre livre des bovins et votre r�capitulatif fiscal pour 2013.").ToFormatInvariant(index))
                    lstInfos.Enqueue("Le livre des bovins et le r�capitualitif fiscal vous sont envoy�s par d�faut pour l'ann�e 2013 (01/01 au 31/12).")
                    lstInfos.Enqueue("Depuis 2011, nous vous proposons de vous envoyer ces documents � un autre moment de l'ann�e, en fonction de vos besoins, en particulier comptables. Si vous �tes int�ress�, merci de nous contacter au " & noTelIPG & ".")
                    index += 1
                End If

                Dim avecPMNT As Boolean = True
                If Not _Fact.EstPrelevement Then
                    Dim adhs As AdhesionPrelAutoCollection = AdhesionPrelAutoCollection.Load(_Co.Tiers)
                    If (adhs IsNot Nothing) AndAlso adhs.Count > 0 Then
                        For Each adh As AdhesionPrelAuto In adhs
                            ' An adhesion counts only when it is active, belongs to the same
                            ' organisme and has the same detenteur number as the contribution's
                            ' tiers. Otherwise the new-payment-mode offer is made.
                            If (adh.EstActif And adh.CodeOrganisme = _Co.CodeOrganisme) And (adh.NumeroDetenteur = _Co.NumeroTiers.NumeroDetenteur) Then
                                avecPMNT = False
                                Exit For
                            End If
                        Next
                    End If

                    If avecPMNT Then
                        ' Same threshold of 100 in net amount including tax, and the same
                        ' 7-day-early reply date, as in 2013.
                        If _Fact.Net.Ttc >= 100D Then
                            lstInfos.Enqueue(("{0}." & vbTab & "Un nouveau mode de paiement : le pr�l�vement automatique.").ToFormatInvariant(index))
                            lstInfos.Enqueue("Pour payer cette cotisation, nous vous proposons depuis 2010 de souscrire au pr�l�vement automatique et de b�n�ficier d'une remise de 3 % sur cette somme.")
                            lstInfos.Enqueue("Si vous �tes int�ress�, vous pouvez nous contacter au 01.02.03.04.05 avant le {0}. Vous recevrez ensuite les documents n�cessaires � la mise en place de ce pr�l�vement automatique.".ToFormatInvariant(_Fact.DateLimitePaiement.AddDays(-7).ToShortDateString))
                            index += 1
                        End If
                    Else
                        lstInfos.Enqueue(("{0}." & vbTab & "Payer cette cotisation par pr�l�vement automatique, c'est encore possible !").ToFormatInvariant(index))
                        lstInfos.Enqueue("Vous avez souscrit au pr�l�vement automatique pour d'autres prestations de l'Organisme Exemple.")
                        lstInfos.Enqueue("Si vous souhaitez inclure la cotisation I.P.G � votre autorisation de pr�l�vement et b�n�ficier de la remise de 3 %, vous pouvez nous contacter au 01.02.03.04.05 avant le {0}.".ToFormatInvariant(_Fact.DateLimitePaiement.AddDays(-7).ToShortDateString))
                        index += 1
                    End If
                End If


                'Facturation des bouclettes 2013  
                If _Co.AvecFactBouclesN10 Or _Co.AvecFactBouclesR2Elec Then
                    ' The loop paragraph again comes last and leaves the index unchanged.
                    lstInfos.Enqueue(("{0}." & vbTab & "La liste des boucles �lectroniques command�es en 2013.").ToFormatInvariant(index))
                    lstInfos.Enqueue("Comme pr�vu, l'appel de cotisation 2014 comporte cette ann�e la refacturation du surco�t des boucles �l�ctroniques que vous avez command� en 2013.")
                    lstInfos.Enqueue("Vous trouverez ci-joint une liste d�taillant l'ensemble des boucles qui vous sont refactur�es au titre de 2013.")
                End If


                ' Four slot groups take up to twelve entries, which is every optional 2014
                ' paragraph at once: dashboard, book, payment and loops. Unused slots receive
                ' empty strings.
                Dim complement As String = String.Empty

                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement1Titre", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement1A", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement1B", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement2Titre", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement2A", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement2B", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement3Titre", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement3A", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement3B", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement4Titre", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement4A", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement4B", complement)

                ' The closing phrase follows TypeFacture as in 2013; other codes leave the field
                ' untouched.
                If _Co.TypeFacture = "F" Then
                    .FormFieldSetValue("Salutations", "Dans l�attente de la r�ception de votre cotisation et restant")
                ElseIf _Co.TypeFacture = "P" Then
                    .FormFieldSetValue("Salutations", "Restant")
                End If

                .FormFieldSetValue("TelIPG", "01.02.03.04.05")
            End If
        End With

        'Succ�s Doc
        Return True
    End Function


    ''' <summary>
    ''' Writes the 2015 letter along the same path as 2014, with the 0.10 discount and four slot
    ''' groups. There is no model-code check and no department or date logic. The dashboard
    ''' paragraph is always first, and the contact number is fixed in the texts.
    ''' </summary>
    Private Shared Function Write2015(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument)) As Boolean

        Dim _Co As Cotisation = e.DataEntity
        Dim _Fact As Facture = _Co.Facture
        Dim _TypCo As TypeCotisation = _Co.TypeCotisation

        Dim Ubes As CalculUbe

        'R�cup UBE

        Ubes = CalculUbe.Load(New Lordaren.Elevage.Objets.Arsoe.IdentifiantCheptel(_Co.NumeroTiers), _Co.Annee - 1)

        Dim Adresse As IAdresse = _Co.Tiers.AdresseCourrier
        Dim NumCheptel As String = _Fact.Tiers.FormattedNumeroTiers

        ' The cast to Cheptel and the previous-year book lookup behave as in 2013, and a Nothing
        ' result removes both the note part and the book paragraph.
        Dim _EditLivre As HistoArsoeEdit = DirectCast(_Fact.Tiers, Cheptel).EditionsArsoe.GetLastEditionLivreBovin(_Co.Annee - 1, True)
        Dim msgRemise As String

        ' Same note building as 2014: a non-enrolled invoice recipient with an 8-page book gives
        ' "Env.Ret. - LB 2014 (pg: 8) - Info. Internet".
        Dim infosMepSP As String = String.Empty
        If _Fact.EstFacture Then
            infosMepSP = "Env.Ret."
        End If

        If _EditLivre IsNot Nothing Then
            If (Not String.IsNullOrEmpty(infosMepSP)) Then
                infosMepSP &= " - "
            End If
            infosMepSP &= "LB {0} (pg: {1})".ToFormatInvariant(_Co.Annee - 1, _EditLivre.NombrePages)
        End If

        If Not _Co.AdherantNotificationElectronique Then
            If (Not String.IsNullOrEmpty(infosMepSP)) Then
                infosMepSP &= " - "
            End If
            infosMepSP &= "Info. Internet"
        End If

        With e.Document

            .FormFieldSetValue("InfoMiseSousPli", infosMepSP)

            'Edition

            If e.ModeEdition = ModeEditionDocument.EditionRefactoHistorique Then
                ' A historical re-edition prints the original edition date; every other mode
                ' prints today's date.
                .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
            Else
                .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString)
            End If

            'Cheptel
            .FormFieldSetValue("Cheptel", NumCheptel)

            'Adresse
            .FormFieldSetValue("NomEleveur", Adresse.Destinataire1)
            .FormFieldSetValue("Adresse", Adresse.AdresseSeuleFormatted.ToPrintString)
            .FormFieldSetValue("CPVille", Adresse.CodePostalCommune)

            Dim LibAppelCotis As String = String.Empty
            If _Co.TypeFacture = "F" Then
                'F: Facture, P: Pr�l�vement
                LibAppelCotis = "L�appel de cotisation bovine 2015, � r�gler avant le {0}, incluant :".ToFormatInvariant(_Fact.DateLimitePaiement.ToShortDateString)
            ElseIf _Co.TypeFacture = "P" Then
                LibAppelCotis = "L'avis de pr�l�vement de votre cotisation bovine 2015, dont la somme sera pr�lev�e sur votre compte le {0} et compos� des �l�ments suivants :".ToFormatInvariant(_Fact.DemandeFacturation.DateReglement.ToShortDateString)
            End If
            .FormFieldSetValue("LibelleAppelCotis", LibAppelCotis)
            msgRemise = String.Empty

            'R�capitulatif
            .FormFieldSetValue("NbPapier", _Co.NombreMouvementPapier.ToNumberString)
            .FormFieldSetValue("NbElectronique", _Co.NombreMouvementElectronique.ToNumberString)
            If _Co.NombreMouvementIgnore > 0 Then
                .FormFieldSetValue("InfoNbIgnore", "+ {0} achats d�animaux �trangers ignor�s dans le calcul du taux.".ToFormatInvariant(_Co.NombreMouvementIgnore))
            Else
                .FormFieldSetValue("InfoNbIgnore", "")
            End If

            .FormFieldSetValue("TxPapier", _Co.LibelleTauxMouvementPapier)
            .FormFieldSetValue("TxElec", _Co.LibelleTauxMouvementElectronique)

            ' Same discount rules as 2014, with 0.10 per bovine; 120 bovines above the threshold
            ' give 12.00.
            If _Co.TauxMouvementElectronique = 0 Then
                If _Co.AdherantNotificationElectronique Then
                    msgRemise = "Avec {0} de notifications saisies par internet, vous ne b�n�ficiez pas de la r�duction de cotisation de 0,10 � HT par bovin.".ToFormat(_Co.LibelleTauxMouvementElectronique)
                Else
                    msgRemise = "N'�tant pas inscrit � un service de d�claration par voie �lectronique, vous ne b�n�ficiez pas de la remise de 0,10 � HT par bovin."
                End If
            ElseIf (_Co.TauxMouvementElectronique > 0 And _Co.TauxMouvementElectronique < _TypCo.TauxMinRemiseNotifElectronique / 100) Then
                If _Co.AvecRemiseNotifElectronique Then
                    msgRemise = "Malgr� seulement {0} de notifications saisies par internet, vous b�n�ficiez exceptionnellement de la r�duction de cotisation qui repr�sente {1:C2} HT cette ann�e.".ToFormat(_Co.LibelleTauxMouvementElectronique, _Co.NombreBovins * 0.1D)
                Else
                    msgRemise = "Avec {0} de notifications saisies par internet, vous ne b�n�ficiez pas de la r�duction de cotisation de 0,10 � HT par bovin cette ann�e.".ToFormat(_Co.LibelleTauxMouvementElectronique)
                End If
            ElseIf _Co.TauxMouvementElectronique >= _TypCo.TauxMinRemiseNotifElectronique / 100 Then
                msgRemise = "Avec {0} de notifications saisies par internet, vous b�n�ficiez de la r�duction de cotisation qui repr�sente {1:C2} HT cette ann�e.".ToFormat(_Co.LibelleTauxMouvementElectronique, _Co.NombreBovins * 0.1D)
            End If
            .FormFieldSetValue("InfoRemise", msgRemise)

            'Information N�tification �lectronique
            If _Co.NombreMouvementElectronique = 0 Then
                ' The contact sentence is written whenever no electronic movement was recorded,
                ' without any department test.
                .FormFieldSetValue("InfoContactNotifElec", "Si ce service vous int�resse, vous pouvez nous contacter au 01.02.03.04.05 pour plus de renseignements.")
            Else
                .FormFieldSetValue("InfoContactNotifElec", "")
            End If


            'V�rif Ubes

            If Ubes Is Nothing Then
                UserMessage.MessageCritical("Erreur chargement C.V.O", "Aucune donn�e C.V.O d�taill�e n'a pu �tre charg�e pour le cheptel {0}.", NumCheptel)
                Return False
            Else

                'Jours Pr�sents
                .FormFieldSetValue("NbJVache", Ubes.NombreJoursVache.ToNumberString)
                .FormFieldSetValue("NbJGenisse", Ubes.NombreJoursGenisse.ToNumberString)
                .FormFieldSetValue("NbJMale", Ubes.NombreJoursMale.ToNumberString)
                ' Averages use 365.25 days, as in the other years.
                .FormFieldSetValue("MoyVache", (Ubes.NombreJoursVache / 365.25).ToNumberString(2))
                .FormFieldSetValue("MoyGenisse", (Ubes.NombreJoursGenisse / 365.25).ToNumberString(2))
                .FormFieldSetValue("MoyMale", (Ubes.NombreJoursMale / 365.25).ToNumberString(2))

                'UBEs
                .FormFieldSetValue("UbeVache", Ubes.UbeVache.ToNumberString(2))
                .FormFieldSetValue("UbeAutre", Ubes.UbeAutresBovins.ToNumberString(2))
                .FormFieldSetValue("UbeTotal", (Ubes.UbeVache + Ubes.UbeAutresBovins).ToNumberString(2))

                Dim index As Integer = 2 'Index num�ro de page
                Dim lstInfos As New Queue(Of String)

                ' The dashboard paragraph is unconditional in 2015, so it always takes number 2
                ' and the first slot group, and the book paragraph, when present, becomes number
                ' 3.
                lstInfos.Enqueue(("{0}." & vbTab & "Votre tableau de bord I.P.G pour l�ann�e 2014.").ToFormatInvariant(index))
                lstInfos.Enqueue("Ce document reprend les principaux crit�res qualit� I.P.G calcul�s pour votre cheptel.")
                lstInfos.Enqueue("Nous vous rappelons qu�une identification d�ficiente peut avoir des cons�quences financi�res importantes dans le cadre de la conditionnalit� des aides PAC, en cas de contr�le.")
                index += 1

                'Livre & R�cap Fisc.
                If _EditLivre IsNot Nothing Then
                    lstInfos.Enqueue(("{0}." & vbTab & "Votre livre des bovins et votre r�capitulatif fiscal pour 2014.").ToFormatInvariant(index))
                    lstInfos.Enqueue("Le livre des bovins et le r�capitualitif fiscal vous sont envoy�s par d�faut pour l'ann�e 2014 (01/01 au 31/12).")
                    ' The contact number is written directly in this sentence rather than taken
                    ' from a computed variable.
                    lstInfos.Enqueue("Depuis 2011, nous vous proposons de vous envoyer ces documents � un autre moment de l'ann�e, en fonction de vos besoins, en particulier comptables. Si vous �tes int�ress�, merci de nous contacter au 01.02.03.04.05.")
                    index += 1
                End If

                Dim avecPMNT As Boolean = True
                If Not _Fact.EstPrelevement Then
                    Dim adhs As AdhesionPrelAutoCollection = AdhesionPrelAutoCollection.Load(_Co.Tiers)
                    If (adhs IsNot Nothing) AndAlso adhs.Count > 0 Then
                        For Each adh As AdhesionPrelAuto In adhs
                            ' The adhesion must be active, belong to the same organisme and carry
                            ' the same detenteur number to suppress the new-payment offer.
                            If (adh.EstActif And adh.CodeOrganisme = _Co.CodeOrganisme) And (adh.NumeroDetenteur = _Co.NumeroTiers.NumeroDetenteur) Then
                                avecPMNT = False
                                Exit For
                            End If
                        Next
                    End If

                    If avecPMNT Then
                        ' The offer is made only for a net amount including tax of at least 100,
                        ' with a reply date 7 days before the payment deadline.
                        If _Fact.Net.Ttc >= 100D Then
                            lstInfos.Enqueue(("{0}." & vbTab & "Un nouveau mode de paiement : le pr�l�vement automatique.").ToFormatInvariant(index))
                            lstInfos.Enqueue("Pour payer cette cotisation, nous vous proposons depuis 2010 de souscrire au pr�l�vement automatique et de b�n�ficier d'une remise de 3 % sur cette somme.")
                            lstInfos.Enqueue("Si vous �tes int�ress�, vous pouvez nous contacter au 01.02.03.04.05 avant le {0}. Vous recevrez ensuite les documents n�cessaires � la mise en place de ce pr�l�vement automatique.".ToFormatInvariant(_Fact.DateLimitePaiement.AddDays(-7).ToShortDateString))
                            index += 1
                        End If
                    Else
                        lstInfos.Enqueue(("{0}." & vbTab & "Payer cette cotisation par pr�l�vement automatique, c'est encore possible !").ToFormatInvariant(index))
                        lstInfos.Enqueue("Vous avez souscrit au pr�l�vement automatique pour d'autres prestations de l'Organisme Exemple.")
                        lstInfos.Enqueue("Si vous souhaitez inclure la cotisation I.P.G � votre autorisation de pr�l�vement et b�n�ficier de la remise de 3 %, vous pouvez nous contacter au 01.02.03.04.05 avant le {0}.".ToFormatInvariant(_Fact.DateLimitePaiement.AddDays(-7).ToShortDateString))
                        index += 1
                    End If
                End If


                'Facturation des bouclettes 2014  
                If _Co.AvecFactBouclesN10 Or _Co.AvecFactBouclesR2Elec Then
                    ' The loop paragraph, when present, is the last queued group and leaves the
                    ' index unchanged.
                    lstInfos.Enqueue(("{0}." & vbTab & "La liste des boucles �lectroniques command�es en 2014.").ToFormatInvariant(index))
                    lstInfos.Enqueue("Comme pr�vu, l'appel de cotisation 2015 comporte cette ann�e la refacturation du surco�t des boucles �l�ctroniques que vous avez command� en 2014.")
                    lstInfos.Enqueue("Vous trouverez ci-joint une liste d�taillant l'ensemble des boucles qui vous sont refactur�es au titre de 2014.")
                End If


                ' At most twelve entries can be queued (dashboard, book, payment, loops), which
                ' fits the four slot groups exactly; emptied slots are written as empty strings.
                Dim complement As String = String.Empty

                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement1Titre", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement1A", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement1B", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement2Titre", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement2A", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement2B", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement3Titre", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement3A", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement3B", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement4Titre", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement4A", complement)

                complement = String.Empty
                If lstInfos.Count > 0 Then
                    complement = lstInfos.Dequeue
                End If
                .FormFieldSetValue("Complement4B", complement)

                ' The closing phrase depends on TypeFacture as in the earlier years; 2015 writes
                ' no TelIPG field.
                If _Co.TypeFacture = "F" Then
                    .FormFieldSetValue("Salutations", "Dans l�attente de la r�ception de votre cotisation et restant")
                ElseIf _Co.TypeFacture = "P" Then
                    .FormFieldSetValue("Salutations", "Restant")
                End If

            End If
        End With

        'Succ�s Doc
        Return True
    End Function

    ''' <summary>
    ''' After the base reset runs, Handled is set to True so the reset is reported as done; no form
    ''' field is cleared here.
    ''' </summary>
    Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        MyBase.OnDocumentResetWrittenData(e)

        e.Handled = True
    End Sub

End Class
