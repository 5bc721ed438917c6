' Stand-in for the GallaTor framework (outside code, not part of this project): the user
' message box, written to standard error since the host here is a console.

Namespace UI.Core

    Public NotInheritable Class UserMessage

        Private Sub New()
        End Sub

        Public Shared Sub MessageCritical(titre As String, format As String, ParamArray args As Object())
            Console.Error.WriteLine("{0} : {1}", titre, String.Format(format, args))
        End Sub

    End Class

End Namespace
