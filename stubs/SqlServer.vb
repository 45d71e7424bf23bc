' Stand-in for SQL Server, not the real server: just enough TDS for Mono's SqlClient; SQLite runs the SQL.
Public Module SqlServer
    Private objBanco As SqliteConnection

    Sub Main(args() As String)
        Iniciar(args(0), args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Function Iniciar(intPorta As Integer, strBanco As String) As Integer
        objBanco = New SqliteConnection("Data Source=" & strBanco)
        objBanco.Open()
        Dim objOuvinte As New TcpListener(IPAddress.Loopback, intPorta)
        objOuvinte.Start()
        Dim objThread As New Thread(Sub() Escutar(objOuvinte)) With {.IsBackground = True}
        objThread.Start()
        Return CType(objOuvinte.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Escutar(objOuvinte As TcpListener)
        Do
            Dim objCliente = objOuvinte.AcceptTcpClient()
            Dim objThread As New Thread(Sub() Atender(objCliente.GetStream())) With {.IsBackground = True}
            objThread.Start()
        Loop
    End Sub

    Private Sub Atender(objStream As Stream)
        Dim objEntrada As New BinaryReader(objStream)
        Try
            Do
                Dim bCab() As Byte, objMsg As New List(Of Byte)
                Do
                    bCab = objEntrada.ReadBytes(8)
                    objMsg.AddRange(objEntrada.ReadBytes(bCab(2) * 256 + bCab(3) - 8))
                Loop Until (bCab(1) And 1) = 1
                Dim objResp As New BinaryWriter(New MemoryStream)
                Select Case bCab(0)
                    Case &H12
                        objResp.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 9, 0, 0, 0, 0, 0, 2})
                    Case &H10
                        objResp.Write(New Byte() {&HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 9, 0, 0, 0})
                        Done(objResp, 0, 0, 0)
                    Case 1
                        Dim intCab = BitConverter.ToInt32(objMsg.ToArray(), 0)
                        Executar(Encoding.Unicode.GetString(objMsg.ToArray(), intCab, objMsg.Count - intCab), objResp)
                End Select
                Enviar(objStream, CType(objResp.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Executar(strSql As String, objResp As BinaryWriter)
        SyncLock objBanco
            ' A failing statement throws out to the catch in Atender, which ends that connection's
            ' loop without any reply, whereas SQL Server would report the error to the client and
            ' keep the session open.
            Using objLeitor = New SqliteCommand(strSql, objBanco).ExecuteReader()
                objResp.Write(CByte(&H81))
                objResp.Write(CShort(objLeitor.FieldCount))
                For i = 0 To objLeitor.FieldCount - 1
                    objResp.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34, objLeitor.GetName(i).Length})
                    objResp.Write(Encoding.Unicode.GetBytes(objLeitor.GetName(i)))
                Next
                Dim intLinhas = 0
                Do While objLeitor.Read()
                    objResp.Write(CByte(&HD1))
                    For i = 0 To objLeitor.FieldCount - 1
                        ' Each value goes out as the Unicode text of its ToString, whatever the
                        ' column's type, so clients receive strings where SQL Server would return
                        ' typed values such as dates or integers.
                        Dim strValor = objLeitor.GetValue(i).ToString()
                        objResp.Write(CUShort(If(objLeitor.IsDBNull(i), &HFFFF, strValor.Length * 2)))
                        objResp.Write(Encoding.Unicode.GetBytes(strValor))
                    Next
                    intLinhas += 1
                Loop
                Done(objResp, &H10, &HC1, intLinhas)
            End Using
        End SyncLock
    End Sub

    Private Sub Done(objResp As BinaryWriter, intStatus As Short, intCmd As Short, lngLinhas As Long)
        objResp.Write(CByte(&HFD))
        objResp.Write(intStatus)
        objResp.Write(intCmd)
        objResp.Write(lngLinhas)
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
