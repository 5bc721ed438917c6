' Stand-in for the GallaTor framework (outside code, not part of this project): the string and
' number formatting extensions that the documents call, in the current culture unless named.
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace Extensions

    Public Module StringExtensions

        ''' <summary>
        ''' Formats in the current culture.
        ''' </summary>
        <Extension>
        Public Function ToFormat(format As String, ParamArray args As Object()) As String
            Return String.Format(CultureInfo.CurrentCulture, format, args)
        End Function

        ''' <summary>
        ''' Formats in the invariant culture.
        ''' </summary>
        <Extension>
        Public Function ToFormatInvariant(format As String, ParamArray args As Object()) As String
            Return String.Format(CultureInfo.InvariantCulture, format, args)
        End Function

        ''' <summary>
        ''' Makes a formatted address printable: its lines trimmed, the empty ones dropped, one
        ''' line each.
        ''' </summary>
        <Extension>
        Public Function ToPrintString(texte As String) As String
            If texte Is Nothing Then Return String.Empty
            Dim lignes = texte.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.TrimEntries Or StringSplitOptions.RemoveEmptyEntries)
            Return String.Join(vbLf, lignes)
        End Function

    End Module

    Public Module NumberExtensions

        <Extension>
        Public Function ToCurrencyString(valeur As Decimal, decimales As Integer) As String
            Return valeur.ToString("C" & decimales, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' A rate held as a fraction: 0.2 prints "20,00 %" in French.
        ''' </summary>
        <Extension>
        Public Function ToPourcentString(valeur As Decimal, decimales As Integer) As String
            Return valeur.ToString("P" & decimales, CultureInfo.CurrentCulture)
        End Function

        <Extension>
        Public Function ToCustomString(valeur As Decimal, format As String) As String
            Return valeur.ToString(format, CultureInfo.CurrentCulture)
        End Function

        <Extension>
        Public Function ToNumberString(valeur As Integer, Optional decimales As Integer = 0) As String
            Return valeur.ToString("N" & decimales, CultureInfo.CurrentCulture)
        End Function

        <Extension>
        Public Function ToNumberString(valeur As Double, decimales As Integer) As String
            Return valeur.ToString("N" & decimales, CultureInfo.CurrentCulture)
        End Function

        <Extension>
        Public Function ToNumberString(valeur As Decimal, decimales As Integer) As String
            Return valeur.ToString("N" & decimales, CultureInfo.CurrentCulture)
        End Function

    End Module

End Namespace
