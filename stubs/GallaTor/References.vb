' Stand-in for the GallaTor framework (outside code, not part of this project): the reference
' objects that the documents use.
Imports System.Globalization

Namespace Objets.References

    ''' <summary>
    ''' A year. Compared with a whole number (_Annee = 2013, _Annee &lt;= 2013) and shifted by one
    ''' (Annee - 1); its text is the year itself.
    ''' </summary>
    Public NotInheritable Class Annee

        Public Sub New(valeur As Integer)
            Me.Valeur = valeur
        End Sub

        Public ReadOnly Property Valeur As Integer

        Public ReadOnly Property Notation4Chiffres As String
            Get
                Return Valeur.ToString("0000", CultureInfo.InvariantCulture)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Notation4Chiffres
        End Function

        Public Shared Operator =(annee As Annee, valeur As Integer) As Boolean
            Return annee.Valeur = valeur
        End Operator

        Public Shared Operator <>(annee As Annee, valeur As Integer) As Boolean
            Return annee.Valeur <> valeur
        End Operator

        Public Shared Operator <=(annee As Annee, valeur As Integer) As Boolean
            Return annee.Valeur <= valeur
        End Operator

        Public Shared Operator >=(annee As Annee, valeur As Integer) As Boolean
            Return annee.Valeur >= valeur
        End Operator

        Public Shared Operator -(annee As Annee, nombre As Integer) As Annee
            Return New Annee(annee.Valeur - nombre)
        End Operator

    End Class

    ''' <summary>
    ''' A French département, valued by its number.
    ''' </summary>
    Public Enum Departement
        BasRhin = 67
        HautRhin = 68
    End Enum

    ''' <summary>
    ''' A reference value, such as a species code ("BO", "OC").
    ''' </summary>
    Public Class EspeceReference
        Public Property ValRef As String
    End Class

End Namespace
