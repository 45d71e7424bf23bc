' Stand-in for SQL Server, not the real server: speaks just enough TDS for Mono's SqlClient
' (prelogin, login, SQL batch) on 127.0.0.1 and hands each batch's SQL on to SQLite.
Public Module SqlServer
    Private objBanco As SqliteConnection

    Sub Main(args() As String)
        Iniciar(args(0), args(1))
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Function Iniciar(intPorta As Integer, strBanco As String) As Integer
        objBanco = New SqliteConnection("Data Source=" & strBanco)
        objBanco.Open()
        Dim objOuvinte As New TcpListener(IPAddress.Loopback, intPorta)
        objOuvinte.Start()
        Dim objThread As New Thread(Sub()
                                        Do
                                            Dim objCliente = objOuvinte.AcceptTcpClient()
                                            Dim objAtende As New Thread(Sub() Atender(objCliente.GetStream()))
                                            objAtende.IsBackground = True
                                            objAtende.Start()
                                        Loop
                                    End Sub)
        objThread.IsBackground = True
        objThread.Start()
        Return CType(objOuvinte.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Atender(objStream As Stream)
        Dim bCab(7) As Byte
        Try
            Do
                Dim objMsg As New MemoryStream
                Do
                    Ler(objStream, bCab)
                    Dim bDados(bCab(2) * 256 + bCab(3) - 9) As Byte
                    Ler(objStream, bDados)
                    objMsg.Write(bDados, 0, bDados.Length)
                Loop Until (bCab(1) And 1) = 1
                Dim objResp As New BinaryWriter(New MemoryStream)
                Select Case bCab(0)
                    Case &H12
                        objResp.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 9, 0, 0, 0, 0, 0, 2})
                    Case &H10
                        objResp.Write(New Byte() {&HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 9, 0, 0, 0})
                        Done(objResp, 0, 0, 0)
                    Case 1
                        Dim bSql = objMsg.ToArray()
                        Dim intCab = BitConverter.ToInt32(bSql, 0)
                        Executar(Encoding.Unicode.GetString(bSql, intCab, bSql.Length - intCab), objResp)
                End Select
                Enviar(objStream, CType(objResp.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As EndOfStreamException
        End Try
    End Sub

    Private Sub Executar(strSql As String, objResp As BinaryWriter)
        SyncLock objBanco
            Using objLeitor = New SqliteCommand(strSql, objBanco).ExecuteReader()
                If objLeitor.FieldCount = 0 Then
                    Done(objResp, &H10, 0, objLeitor.RecordsAffected)
                    Return
                End If
                objResp.Write(CByte(&H81))
                objResp.Write(CShort(objLeitor.FieldCount))
                For i = 0 To objLeitor.FieldCount - 1
                    objResp.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                    Texto(objResp, objLeitor.GetName(i), True)
                Next
                Dim intLinhas = 0
                Do While objLeitor.Read()
                    objResp.Write(CByte(&HD1))
                    For i = 0 To objLeitor.FieldCount - 1
                        Texto(objResp, If(objLeitor.IsDBNull(i), Nothing, objLeitor.GetValue(i).ToString()), False)
                    Next
                    intLinhas += 1
                Loop
                Done(objResp, &H10, &HC1, intLinhas)
            End Using
        End SyncLock
    End Sub

    Private Sub Texto(objResp As BinaryWriter, strTexto As String, bNome As Boolean)
        If strTexto Is Nothing Then
            objResp.Write(CUShort(&HFFFF))
        ElseIf bNome Then
            objResp.Write(CByte(strTexto.Length))
        Else
            objResp.Write(CShort(strTexto.Length * 2))
        End If
        If strTexto IsNot Nothing Then objResp.Write(Encoding.Unicode.GetBytes(strTexto))
    End Sub

    Private Sub Done(objResp As BinaryWriter, intStatus As Short, intCmd As Short, lngLinhas As Long)
        objResp.Write(CByte(&HFD))
        objResp.Write(intStatus)
        objResp.Write(intCmd)
        objResp.Write(lngLinhas)
    End Sub

    Private Sub Ler(objStream As Stream, b() As Byte)
        Dim n = 0
        Do While n < b.Length
            Dim r = objStream.Read(b, n, b.Length - n)
            If r = 0 Then Throw New EndOfStreamException
            n += r
        Loop
    End Sub

    Private Sub Enviar(objStream As Stream, b() As Byte)
        Dim i = 0
        Do
            Dim n = Math.Min(4000, b.Length - i)
            objStream.Write(New Byte() {4, If(i + n = b.Length, 1, 0), (n + 8) \ 256, (n + 8) Mod 256, 0, 0, 1, 0}, 0, 8)
            objStream.Write(b, i, n)
            i += n
        Loop While i < b.Length
    End Sub
End Module
