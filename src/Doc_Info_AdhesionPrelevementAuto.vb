' Information notice for a Tiers about joining automatic direct debit. The year is fixed in the
' constructor and read by both Description and OnLoadingDocuments, so the label and the Word model
' always match: years up to 2013 get the older notice, later years the SEPA one. The data-writing
' and reset overrides only call the base and mark the event handled, so no form field is written
' here.
Imports Lordaren.Core.Application
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports GallaTor.Extensions.ObjectExtensions
Imports GallaTor.Extensions.StringExtensions
Imports GallaTor.Objets
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.Extensions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop

Friend NotInheritable Class Doc_Info_AdhesionPrelevementAuto
    Inherits LordarenWordDocument(Of Tiers)

    ''' <summary>
    ''' Year kept for the document's lifetime; the constructor rejects Nothing, so it is always set.
    ''' </summary>
    Private ReadOnly _Annee As Annee

    Public Sub New(ByVal services As IServiceProvider, ByVal nombreExemplaires As Integer, ByVal annee As Annee)
        MyBase.New(services, nombreExemplaires)
        ArgumentNullException.ThrowIfNull(annee)
        _Annee = annee
    End Sub

#Region "Description"
    Public Overrides ReadOnly Property Description As String
        Get
            ' Example: 2013 takes the older label, 2014 the SEPA label.
            If _Annee <= 2013 Then
                Return "Notice d'information - Adh�sion au pr�l�vement automatique (TELBEVAN Elevage)"
            End If

            Return "Notice d'information - Adh�sion au pr�l�vement automatique SEPA (TELBEVAN Elevage)"
        End Get
    End Property
#End Region

#Region "Appel"

#Region "OnLoadingDocuments"
    Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
        ArgumentNullException.ThrowIfNull(e)

        ' The base runs first, so the path set below is the value left on the event.
        MyBase.OnLoadingDocuments(e)

        ' Same year cut as Description, so the chosen model agrees with the label shown.
        If _Annee <= 2013 Then
            e.ModeleFileName = IO.Path.Combine(ModeleDirectory.FullName, "Facturation", "CARAE - Adh�sion Pr�l�vement Automatique - Explications.doc")
        Else
            e.ModeleFileName = IO.Path.Combine(ModeleDirectory.FullName, "Facturation", "CARAE - Adh�sion Pr�l�vement Automatique SEPA - Explications.doc")
        End If
    End Sub
#End Region

#Region "OnDocumentBeginWriteDataFacture"
    'Ignor�, car r�alis�e par le doc_info_aide_recouvrement
    Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Tiers, WordDocument))
        ArgumentNullException.ThrowIfNull(e)

        MyBase.OnDocumentBeginWriteData(e)

        ' Handled right after the base call; the notice is produced without filling any field.
        e.Handled = True
        Return
    End Sub
#End Region

#Region "OnDocumentResetWrittenData"
    'Ignor�, car r�alis�e par le doc_info_aide_recouvrement
    Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Tiers, WordDocument))
        MyBase.OnDocumentResetWrittenData(e)

        ' Nothing is cleared here, since nothing was written.
        e.Handled = True
        Return
    End Sub
#End Region

#End Region

End Class
