Imports Microsoft.SqlServer.Server
Imports System.Net
Imports System.Net.Mail

''' <summary>
''' Sends HTML mail over SMTP on port 587, to a host taken from an environment variable or a
''' fallback name. montaEmail queries open parking entries through clConn, turns the rows into an
''' HTML table and passes it to SendMail. SendMail writes success or failure to the console instead
''' of raising. The nested spSendMail is marked as a SQL Server procedure and lets send errors reach
''' its caller.
''' </summary>
Public Class clEmail

    Public Class StoredProcedure
        <SqlProcedure>
        Public Shared Sub spSendMail(recipients As String, subject As String, from As String, body As Object)
            Dim usertx = "ti@company.example"
            Dim passtx = "<password>"

            Dim mail As New MailMessage(from, recipients, subject, body)

            Try
                Dim client As New SmtpClient(If(Environment.GetEnvironmentVariable("TELDAFEN_SMTP"), "mail.company.example"), 587)
                client.Credentials = New NetworkCredential(usertx, passtx)
                client.Send(mail)
            Catch ex As Exception
                Throw
            End Try

            mail.Dispose()

        End Sub

    End Class

    ''' <summary>
    ''' The parameters are untyped and are converted to String on the call to SendMail.
    ''' </summary>
    Sub envioTeste(ByVal oMailAddress, ByVal oSubject, ByVal oFromAddress, ByVal oBody)

        SendMail(oMailAddress, oSubject, oFromAddress, oBody)
    End Sub

    ''' <summary>
    ''' The from argument is not used; the sender is always MailFrom.
    ''' </summary>
    Sub SendMail(ByVal recipients As String, ByVal subject As String, ByVal from As String, ByVal body As String)
        Dim MailFrom = "ti@company.example"
        Dim usertx = "ti@company.example"
        Dim passtx = "<password>"

        Dim mail As New MailMessage(MailFrom, recipients, subject, body)
        mail.IsBodyHtml = True

        Try
            Dim client As New SmtpClient(If(Environment.GetEnvironmentVariable("TELDAFEN_SMTP"), "mail.company.example"), 587)
            client.Credentials = New NetworkCredential(usertx, passtx)
            client.Send(mail)

            Console.WriteLine(" - E-mail enviado com sucesso !") ' para preenchimento de uma linha de log.
        Catch ex As Exception

            Console.WriteLine("Ocorreram problemas no envio do e-mail. Erro = " + ex.Message)
        End Try


    End Sub
    Sub montaEmail()
        Dim objConn As New clConn
        ' With the default case, only rows entered from today on that have no exit date yet are
        ' returned.
        Dim objDataTable As DataTable = objConn.consultarFluxoEstacionamento()
        Dim strHtml As String = "<table><tr>"
        For Each objColuna As DataColumn In objDataTable.Columns
            strHtml &= "<th>" & objColuna.ColumnName & "</th>"
        Next
        strHtml &= "</tr>"
        For Each objLinha As DataRow In objDataTable.Rows
            strHtml &= "<tr>"
            For Each oValor In objLinha.ItemArray
                ' A database null prints as an empty cell, since DBNull.ToString returns an empty
                ' string.
                strHtml &= "<td>" & oValor.ToString() & "</td>"
            Next
            strHtml &= "</tr>"
        Next
        strHtml &= "</table>"
        SendMail("ti@company.example", "Fluxo do Estacionamento " & Date.Now.ToString("dd/MM/yyyy"), "ti@company.example", strHtml)
    End Sub
End Class
