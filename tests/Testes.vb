''' <summary>
''' Tests run the program's classes against local fakes instead of real servers. The shared
''' constructor builds a temporary SQLite database from the schema script with three movement rows.
''' It then starts the SqlServer stub on a free port and points the connection and SMTP environment
''' variables at loopback. Receber listens on the submission port while an action sends mail, and
''' returns the SMTP dialogue that Conversar recorded, so mail tests assert on the raw transcript.
''' The shared dates are fixed relative to today, so the expected query results stay valid on any
''' day.
''' </summary>
Public Class Testes
    ''' <summary>
    ''' For example, dtDentro is today at 10:00, dtSaiu is today at 11:00 and dtOntem is yesterday
    ''' at 10:00.
    ''' </summary>
    Shared dtDentro As Date = Date.Today.AddHours(10), dtSaiu As Date = dtDentro.AddHours(1), dtOntem As Date = dtDentro.AddDays(-1)

    Shared Sub New()
        Dim strBanco = Path.GetTempFileName()
        Dim objCmd As New SqliteCommand(File.ReadAllText("../../../../src/SegAuto.sql") &
            "INSERT INTO movimento VALUES (?, NULL), (?, ?), (?, NULL)", New SqliteConnection("Data Source=" & strBanco))
        ' Parameters bind in order, giving the rows (dtDentro, NULL), (dtSaiu, dtSaiu plus one
        ' hour) and (dtOntem, NULL).
        For Each dtValor In {dtDentro, dtSaiu, dtSaiu.AddHours(1), dtOntem}
            objCmd.Parameters.Add(New SqliteParameter With {.Value = dtValor})
        Next
        objCmd.Connection.Open()
        objCmd.ExecuteNonQuery()
        ' Port 0 lets the system pick a free port, and the port Iniciar returns goes into the
        ' connection string.
        Environment.SetEnvironmentVariable("TELDAFEN_CONEXAO", "data source=127.0.0.1," & SqlServer.Iniciar(0, strBanco) & ";User ID=link;Password=x")
        Environment.SetEnvironmentVariable("TELDAFEN_SMTP", "127.0.0.1")
    End Sub

    Private Function Receber(oEnvio As Action) As String
        Dim objOuvinte As New TcpListener(IPAddress.Loopback, 587)
        objOuvinte.Start()
        ' Accepting starts before the send so the client finds a listener, and Result waits until
        ' the dialogue reaches QUIT.
        Dim objTarefa = Task.Run(Function() Conversar(objOuvinte.AcceptTcpClient().GetStream()))
        oEnvio()
        ' If no client connected, stopping makes the pending accept throw, and Result rethrows
        ' that failure.
        objOuvinte.Stop()
        Return objTarefa.Result
    End Function

    Private Function Conversar(objStream As Stream) As String
        Dim objLeitor As New StreamReader(objStream), objEscritor As New StreamWriter(objStream) With {.AutoFlush = True}
        Dim strMsg = "", strLinha = "", bDados = False
        objEscritor.Write("220 ok" & vbCrLf)
        Do Until strLinha = "QUIT"
            strLinha = objLeitor.ReadLine()
            strMsg &= strLinha & vbLf
            ' Outside DATA every line gets a reply. Inside DATA, lines get no reply until the lone
            ' dot, which ends the data and gets 250.
            If Not bDados OrElse strLinha = "." Then
                bDados = strLinha = "DATA"
                objEscritor.Write(If(bDados, "354", "250") & " ok" & vbCrLf)
            End If
        Loop
        Return strMsg
    End Function

    <Fact>
    Sub fData()
        ' The 30 milliseconds check the zero-padded ".030" in the full format.
        Dim oGeral As New clGeral With {.dateTime = New Date(2026, 12, 15, 9, 5, 7, 30)}
        Assert.Equal("'2026-12-15'", oGeral.fData())
        Assert.Equal("'2026-12-15 09:05:07.030'", oGeral.fData(True))
    End Sub

    <Fact>
    Sub fOpenText()
        Dim oGeral As New clGeral With {.Source = Path.GetTempFileName()}
        File.WriteAllText(oGeral.Source, "a" & vbLf & "b" & vbLf)
        ' Finalizers run first so leftover handles don't skew the count of open descriptors under
        ' /proc/self/fd, which exists only on Linux.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim intAbertos = Directory.GetFiles("/proc/self/fd").Length
        oGeral.fOpenText()
        Assert.Equal(intAbertos, Directory.GetFiles("/proc/self/fd").Length)
        Assert.Equal("a|b|", oGeral.reader)
        Assert.Equal({"a", "b"}, oGeral.readerArr)
        ' The appended character makes the path nonexistent, and reader must then be Nothing.
        oGeral.Source &= "x"
        oGeral.fOpenText()
        Assert.Null(oGeral.reader)
    End Sub

    <Fact>
    Sub envioTeste()
        Dim objEmail As New clEmail
        Dim strMsg = Receber(Sub() objEmail.envioTeste("a@b.example", "Assunto", "c@b.example", "<b>corpo</b>"))
        Assert.Matches("(?s)RCPT TO:<a@b.example>.*Subject: Assunto.*Content-Type: text/html.*<b>corpo</b>", strMsg)
        Dim objSaida As New StringWriter
        Console.SetOut(objSaida)
        ' Receber is no longer listening, so this send fails and the error text must reach the
        ' console.
        objEmail.envioTeste("a@b.example", "Assunto", "c@b.example", "corpo")
        Assert.StartsWith("Ocorreram problemas no envio do e-mail.", objSaida.ToString())
    End Sub

    <Fact>
    Sub spSendMail()
        Dim strMsg = Receber(Sub() clEmail.StoredProcedure.spSendMail("a@b.example", "Aviso", "c@b.example", "texto"))
        Assert.Contains("MAIL FROM:<c@b.example>", strMsg)
    End Sub

    <Fact>
    Sub consultarFluxoEstacionamento()
        ' Each entry lists the first-column values expected for query cases 1 to 5; case 6 must
        ' throw.
        Dim oEsperado = {({dtDentro}), ({dtSaiu}), ({dtDentro, dtSaiu}), ({dtSaiu}), ({dtDentro})}
        Dim objConn As New clConn
        Assert.ThrowsAny(Of Exception)(Function() objConn.consultarFluxoEstacionamento(6))
        For oCase = 1 To 5
            Dim objLinhas = objConn.consultarFluxoEstacionamento(oCase).Rows.Cast(Of DataRow)
            ' Values are compared as text, because the stub delivers every value as a string.
            Assert.Equal(oEsperado(oCase - 1).Select(Function(d) d.ToString()), objLinhas.Select(Function(r) r(0).ToString()))
        Next
    End Sub

    <Fact>
    Sub Main()
        Dim strMsg = Receber(Sub() Principal.Main())
        ' Only today's row with no exit appears, with an empty cell for its NULL exit; yesterday's
        ' open row and the closed row are absent.
        Assert.Contains("<table><tr><th>MovDatEnt</th><th>MovDatSai</th></tr><tr><td>" & dtDentro.ToString() & "</td><td></td></tr></table>", strMsg)
    End Sub
End Class
