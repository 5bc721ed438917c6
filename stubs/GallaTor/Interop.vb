' Stand-in for Microsoft Word behind the GallaTor framework (a host program that is not rebuilt
' here). A template is a UTF-8 text file: the letter's text, where a form field is written
' {Nom}, and tables, each a line #Tableau_Nom followed by its rows, one line each, cells
' separated by |, up to the next empty line. A printed copy is saved as a text file with the
' fields and the tables filled.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Office.Interop

    ''' <summary>
    ''' The template file to open; a document sets it when its templates are loaded.
    ''' </summary>
    Public Class LoadingDocumentsInteropEventArgs
        Inherits EventArgs

        Public Property ModeleFileName As String
    End Class

    Public NotInheritable Class WordDocument

        Private Shared ReadOnly MotifChamp As New Regex("\{([A-Za-z0-9_]+)\}")

        ' The template's lines; a table stands as its own line "#Tableau_Nom".
        Private ReadOnly _lignes As New List(Of String)
        Private ReadOnly _champs As New Dictionary(Of String, String)
        Private ReadOnly _tableaux As New Dictionary(Of String, List(Of List(Of String)))

        Private Sub New()
        End Sub

        Public Shared Function Ouvrir(fichier As String) As WordDocument
            Dim doc As New WordDocument
            Dim tableau As List(Of List(Of String)) = Nothing
            For Each ligne In File.ReadAllLines(fichier, Encoding.UTF8)
                If tableau IsNot Nothing AndAlso ligne.Length > 0 Then
                    tableau.Add(ligne.Split("|"c).ToList())
                    Continue For
                End If
                tableau = Nothing
                If ligne.StartsWith("#Tableau_", StringComparison.Ordinal) Then
                    tableau = New List(Of List(Of String))
                    doc._tableaux.Add(ligne.Substring(1).Trim(), tableau)
                Else
                    For Each m As Match In MotifChamp.Matches(ligne)
                        doc._champs(m.Groups(1).Value) = String.Empty
                    Next
                End If
                doc._lignes.Add(ligne)
            Next
            Return doc
        End Function

        Public Sub FormFieldSetValue(fieldName As String, value As String)
            If Not _champs.ContainsKey(fieldName) Then Throw New ArgumentException($"Le modèle n'a pas de champ {fieldName}.", NameOf(fieldName))
            _champs(fieldName) = value
        End Sub

        Public Function TableauNombreLignes(table As String) As Integer
            Return TrouverTableau(table).Count
        End Function

        ''' <summary>
        ''' Adds count empty rows, of the row's number of cells, below row (1-based).
        ''' </summary>
        Public Sub TableauAjouterLignesDessous(table As String, row As Integer, count As Integer)
            Dim lignes = TrouverTableau(table)
            Dim cellules = TrouverLigne(lignes, table, row).Count
            For i = 1 To count
                lignes.Insert(row, Enumerable.Repeat(String.Empty, cellules).ToList())
            Next
        End Sub

        Public Sub TableauSetValeurCellule(table As String, row As Integer, col As Integer, text As String)
            Dim cellules = TrouverLigne(TrouverTableau(table), table, row)
            If col < 1 OrElse col > cellules.Count Then Throw New ArgumentOutOfRangeException(NameOf(col), $"{table} n'a pas de colonne {col}.")
            cellules(col - 1) = text
        End Sub

        Public Sub TableauSupprimeLigne(table As String, row As Integer)
            Dim lignes = TrouverTableau(table)
            TrouverLigne(lignes, table, row)
            lignes.RemoveAt(row - 1)
        End Sub

        Public Sub TableauEffaceContenuLigne(table As String, row As Integer)
            Dim cellules = TrouverLigne(TrouverTableau(table), table, row)
            For i = 0 To cellules.Count - 1
                cellules(i) = String.Empty
            Next
        End Sub

        Public Sub TableauEffaceContenuColonne(table As String, col As Integer)
            For Each cellules In TrouverTableau(table)
                If col < 1 OrElse col > cellules.Count Then Throw New ArgumentOutOfRangeException(NameOf(col), $"{table} n'a pas de colonne {col}.")
                cellules(col - 1) = String.Empty
            Next
        End Sub

        ''' <summary>
        ''' Prints one copy: saves the text with the fields and tables filled.
        ''' </summary>
        Public Sub Imprimer(fichier As String)
            Dim texte As New StringBuilder
            For Each ligne In _lignes
                If ligne.StartsWith("#Tableau_", StringComparison.Ordinal) Then
                    For Each cellules In _tableaux(ligne.Substring(1).Trim())
                        texte.AppendLine(String.Join("|", cellules))
                    Next
                Else
                    texte.AppendLine(MotifChamp.Replace(ligne, Function(m) _champs(m.Groups(1).Value)))
                End If
            Next
            File.WriteAllText(fichier, texte.ToString(), New UTF8Encoding(False))
        End Sub

        Private Function TrouverTableau(table As String) As List(Of List(Of String))
            Dim lignes As List(Of List(Of String)) = Nothing
            If Not _tableaux.TryGetValue(table, lignes) Then Throw New ArgumentException($"Le modèle n'a pas de tableau {table}.", NameOf(table))
            Return lignes
        End Function

        Private Shared Function TrouverLigne(lignes As List(Of List(Of String)), table As String, row As Integer) As List(Of String)
            If row < 1 OrElse row > lignes.Count Then Throw New ArgumentOutOfRangeException(NameOf(row), $"{table} n'a pas de ligne {row}.")
            Return lignes(row - 1)
        End Function

    End Class

End Namespace
