''' <summary>
''' Entry point that creates a clEmail and runs its montaEmail method.
''' </summary>
Public Module Principal
    Sub Main()
        Dim objEmail As New clEmail
        objEmail.montaEmail()
    End Sub
End Module
