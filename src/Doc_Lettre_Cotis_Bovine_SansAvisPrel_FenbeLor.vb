' Fills the Word call letter for a bovine Cotisation sent without a debit notice, with a template
' and written data only for 2014, although the description also accepts 2013. The loading hook
' sets the 2014 template. The begin-write hook cancels invoice follow-up editions and otherwise
' hands the event to Write2014, whose Boolean result becomes Handled. Write2014 gathers the
' address, herd number, last livre edition and department. It then either cancels the letter or
' fills the form fields, including up to three numbered complement blocks that are passed through
' a queue.
Imports System.IO
Imports Lordaren.Core.Editions
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Office.Interop
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Facturation.Objets

Friend NotInheritable Class Doc_Lettre_Cotis_Bovine_SansAvisPrel_FenbeLor
    Inherits LordarenWordDocument(Of Cotisation)

    ''' <summary>
    ''' Year chosen at construction and not Nothing after it; only 2014 leads to a template and to
    ''' written data.
    ''' </summary>
    Private ReadOnly _Annee As Annee

    Public Sub New(ByVal services As IServiceProvider,
        ByVal nombreExemplaires As Integer,
        ByVal annee As Annee)

        MyBase.New(services, nombreExemplaires)

        If (annee Is Nothing) Then Throw New ArgumentNullException("annee")

        Me._Annee = annee
    End Sub

    Public Overrides ReadOnly Property Description() As String
        Get
            ' 2013 and 2014 give a label; every other year gets the error marker text.
            Select Case Me._Annee

                Case 2013, 2014
                    Return "Lettre - Appel Cotisation Bovine - Ann�e {0}".ToFormatInvariant(Me._Annee)

                Case Else
                    Return "!! ERROR !!"

            End Select
        End Get
    End Property

    Protected Overrides Sub OnLoadingDocuments(ByVal e As LoadingDocumentsInteropEventArgs)
        If (e Is Nothing) Then Throw New ArgumentNullException("e")

        MyBase.OnLoadingDocuments(e)

        ' Only 2014 sets a template path; any other year keeps what the base call set.
        If (Me._Annee = 2014) Then
            e.ModeleFileName = System.IO.Path.Combine(Me.ModeleDirectory.FullName,
             "Cotisation",
             "2014",
             "COTIS_CARAE_Courrier Bovins 2014 - Sans avis pr�l�vement.doc")
        End If
    End Sub

    Protected Overrides Sub OnDocumentBeginWriteData(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        If (e Is Nothing) Then Throw New ArgumentNullException("e")

        MyBase.OnDocumentBeginWriteData(e)

        ' Invoice follow-up editions are cancelled and marked handled; for 2014 Handled takes
        ' Write2014's result; other years leave Handled as the base call set it.
        If (e.ModeEdition = ModeEditionDocument.Suivi_N_EditionFacture) Then
            e.Cancel = True
            e.Handled = True
        ElseIf (Me._Annee = 2014) Then
            e.Handled = Doc_Lettre_Cotis_Bovine_SansAvisPrel_FenbeLor.Write2014(e)
        End If
    End Sub

    ''' <summary>
    ''' Returns the value used for Handled; both branches return True, and the second one also
    ''' cancels the letter.
    ''' </summary>
    Private Shared Function Write2014(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument)) As Boolean

        ' Mise en place des variables.
        Dim cotis As Cotisation = e.DataEntity
        Dim facture As Facture = cotis.Facture
        Dim adresse As GallaTor.Domain.Entities.IAdresse = cotis.Tiers.AdresseCourrier
        Dim numeroCheptel As String = facture.Tiers.FormattedNumeroTiers
        ' Fetches the last livre edition for the year before the contribution year; the Tiers is
        ' cast with DirectCast to Cheptel, so a Tiers of another type throws InvalidCastException
        ' here, and a Nothing result only drops the livre parts below.
        Dim livreBovin As HistoArsoeEdit = DirectCast(facture.Tiers, Cheptel).EditionsArsoe.GetLastEditionLivreBovin(cotis.Annee - 1, True)
        ' The department comes from the tiers number and is used only to add the Haut-Rhin
        ' complement.
        Dim departement As Departement = cotis.NumeroTiers.ToDepartement

        ' Data is written only when EstPrelevement is True and it is not the case that the invoice
        ' HasTitre in the original list edition mode; for example EstPrelevement False, or
        ' HasTitre True in Liste_N_EditionOriginale, both lead to the cancel branch.
        If Not (cotis.EstPrelevement = False Or (facture.HasTitre = True And e.ModeEdition = ModeEditionDocument.Liste_N_EditionOriginale)) Then

            ' Ecriture dans le doc Word.
            ' 03/05/2012 - Modification du numero de telephone.
            Dim document As WordDocument = e.Document
            Dim telIPG As String = "03.00.00.00.00"
            ' The insertion note joins its tags with " - " only between tags: for example an
            ' invoice with a livre of 4 pages and no electronic notification gives "Env.Ret.",
            ' then the LB tag with the previous year and "pg: 4", then "Info. Internet".
            Dim infoPlic As String = String.Empty
            If (facture.EstFacture) Then infoPlic = "Env.Ret."
            If (livreBovin IsNot Nothing) Then
                If (Not String.IsNullOrEmpty(infoPlic)) Then infoPlic &= " - "
                infoPlic &= "LB {0} (pg: {1})".ToFormatInvariant(cotis.Annee - 1, livreBovin.NombrePages)
            End If
            If (Not cotis.AdherantNotificationElectronique) Then
                If (Not String.IsNullOrEmpty(infoPlic)) Then infoPlic &= " - "
                infoPlic &= "Info. Internet"
            End If
            document.FormFieldSetValue("InfoMiseSousPli", infoPlic)
            ' A re-edition of the original reuses the recorded edition date; every other mode
            ' prints today's date.
            If (e.ModeEdition = ModeEditionDocument.ReeditionOriginale) Then
                document.FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString)
            Else
                document.FormFieldSetValue("DtEdition", DateTime.Now.ToShortDateString)
            End If
            document.FormFieldSetValue("Cheptel", numeroCheptel)
            document.FormFieldSetValue("NomEleveur", adresse.Destinataire1)
            document.FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
            document.FormFieldSetValue("CPVille", adresse.CodePostalCommune)
            ' Initialisation du Rang et de la liste courante de Complement.
            Dim rangListeComplement As Integer = 2
            ' The queue keeps blocks in insertion order, so missing blocks let later ones move up:
            ' with no livre, Haut-Rhin and no notification, the department block is numbered 2 in
            ' the Complement1 fields, the notification block is numbered 3 in the Complement2
            ' fields, and the Complement3 fields are left empty.
            Dim listeComplement As New Queue(Of String)
            ' Complement 1 - Livre Bovin
            If (livreBovin IsNot Nothing) Then
                listeComplement.Enqueue(("{0}." & vbTab & "Votre livre des bovins et votre r�capitulatif fiscal pour 2013.").ToFormatInvariant(rangListeComplement))
                listeComplement.Enqueue("Le livre des bovins et le r�capitualitif fiscal vous sont envoy�s par d�faut pour l'ann�e 2013 (01/01 au 31/12).")
                listeComplement.Enqueue("Depuis 2011, nous vous proposons de vous envoyer ces documents � un autre moment de l'ann�e, en fonction de vos besoins, en particulier comptables. Si vous �tes int�ress�, merci de nous contacter au " & telIPG & ".")
                rangListeComplement += 1
            End If
            ' Complement 2 - Departement 68.
            If (departement = Departement.HautRhin) Then
                listeComplement.Enqueue(("{0}." & vbTab & "Une information concernant la r�organisation du service identification.").ToFormatInvariant(rangListeComplement))
                listeComplement.Enqueue("A partir du 10/02/2014, le service identification s'est r�organis� et de nouveaux interlocuteurs sont � votre dispositon.")
                listeComplement.Enqueue("Le courrier ci-joint vous pr�cise tous les d�tails de cette r�organisation. Merci d'en prendre bonne note.")
                rangListeComplement += 1
            End If
            ' Complement 3 - Adhesion telenotif.
            If (Not cotis.AdherantNotificationElectronique) Then
                listeComplement.Enqueue(("{0}." & vbTab & "Une information concernant la notification �lectronique.").ToFormatInvariant(rangListeComplement))
                listeComplement.Enqueue("A partir du 01/01/2014, l'acc�s � la notification �lectronique est inclus dans la cotisation bovine.")
                listeComplement.Enqueue("Nous vous invitons � nous contacter si vous �tes int�ress� par ce service.")
            End If
            ' Nine fields are filled in a fixed order; each takes the next queued line, or an
            ' empty string once the queue is empty, so unused template fields are blanked.
            Dim complement As String = String.Empty
            If (listeComplement.Count > 0) Then complement = listeComplement.Dequeue
            document.FormFieldSetValue("Complement1Titre", complement)
            complement = String.Empty
            If (listeComplement.Count > 0) Then complement = listeComplement.Dequeue
            document.FormFieldSetValue("Complement1A", complement)
            complement = String.Empty
            If (listeComplement.Count > 0) Then complement = listeComplement.Dequeue
            document.FormFieldSetValue("Complement1B", complement)
            complement = String.Empty
            If (listeComplement.Count > 0) Then complement = listeComplement.Dequeue
            document.FormFieldSetValue("Complement2Titre", complement)
            complement = String.Empty
            If (listeComplement.Count > 0) Then complement = listeComplement.Dequeue
            document.FormFieldSetValue("Complement2A", complement)
            complement = String.Empty
            If (listeComplement.Count > 0) Then complement = listeComplement.Dequeue
            document.FormFieldSetValue("Complement2B", complement)
            complement = String.Empty
            If (listeComplement.Count > 0) Then complement = listeComplement.Dequeue
            document.FormFieldSetValue("Complement3Titre", complement)
            complement = String.Empty
            If (listeComplement.Count > 0) Then complement = listeComplement.Dequeue
            document.FormFieldSetValue("Complement3A", complement)
            complement = String.Empty
            If (listeComplement.Count > 0) Then complement = listeComplement.Dequeue
            document.FormFieldSetValue("Complement3B", complement)
            ' The closing depends on the invoice type "F" or "P"; any other type leaves the
            ' Salutations field untouched.
            If (cotis.TypeFacture = "F") Then
                document.FormFieldSetValue("Salutations", "Dans l�attente de la r�ception de votre cotisation et restant")
            ElseIf (cotis.TypeFacture = "P") Then
                document.FormFieldSetValue("Salutations", "Restant")
            End If
            ' The same telephone value is also written into the livre complement text, so both
            ' places show one number.
            document.FormFieldSetValue("TelIPG", telIPG)
            Return True
        Else
            ' A cancelled letter still returns True, so the caller marks the event handled and no
            ' other writer runs.
            e.Cancel = True
            Return True
        End If
    End Function

    ''' <summary>
    ''' The reset is declared handled once the base class has run its own reset.
    ''' </summary>
    Protected Overrides Sub OnDocumentResetWrittenData(ByVal e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        MyBase.OnDocumentResetWrittenData(e)
        e.Handled = True
    End Sub

End Class
