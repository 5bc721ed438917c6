' Stand-in for the GallaTor framework (outside code, not part of this project): the postal
' address contract.

Namespace Domain.Entities

    Public Interface IAdresse
        ''' <summary>The addressee's name.</summary>
        ReadOnly Property Destinataire1 As String
        ''' <summary>The identity line and the three address lines, one line each.</summary>
        ReadOnly Property AdresseSeuleFormatted As String
        ReadOnly Property CodePostalCommune As String
    End Interface

End Namespace
