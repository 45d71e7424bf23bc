Imports System.Data.SqlClient

''' <summary>
''' Runs one of five fixed queries on the movimento table and returns the rows as a DataTable. The
''' query text goes into strInstrucao and then into the shared command. The connection is opened for
''' the fill and closed afterwards, so each call can reuse it.
''' </summary>
Public Class clConn
    Inherits clGeral
    ''' <summary>
    ''' When the environment variable is set, it replaces the built-in connection string.
    ''' </summary>
    Public strConexao As String = If(Environment.GetEnvironmentVariable("TELDAFEN_CONEXAO"), "data source=192.168.20.101\SQLEXPRESS;initial catalog=SegAuto;Integrated Security=false;User ID=link;Password=<password>")
    Public strInstrucao As String = String.Empty
    ''' <summary>
    ''' Field initializers run in order, so strConexao already holds its value here.
    ''' </summary>
    Public objConexao As New SqlClient.SqlConnection(strConexao)

    Public objCommand As New SqlClient.SqlCommand(strInstrucao, objConexao)
    'Ja abre como dataTable
    Public Function consultarFluxoEstacionamento(Optional oCase As Integer = 1) As DataTable
        Dim objDataTable As New DataTable
        Dim objDataset As New DataSet
        Dim oDate As New clGeral
        oDate.dateTime = DateTime.Now
        Dim dtd As String = oDate.fData(False)
        ' Cases 1 and 2 use fData, whose result already carries the single quotes. Cases 3 to 5
        ' quote the value themselves. Any other number leaves strInstrucao with its earlier text.
        Select Case oCase
            Case 1
                strInstrucao = "SELECT * from movimento where MovDatEnt >= " & dtd & " and MovDatSai is null"
            Case 2
                strInstrucao = "SELECT * from movimento where MovDatEnt >= " & dtd & " and MovDatSai is not null"
            Case 3
                dtd = Format(Date.Now, "yyyy-MM-dd 00:00:01.000")
                strInstrucao = "SELECT * from movimento where MovDatEnt >= '" & dtd & "'"
            Case 4
                dtd = Format(Date.Now, "yyyy-MM-dd 00:00:01.000")
                strInstrucao = "SELECT * from movimento where MovDatEnt >= '" & dtd & "' and MovDatSai is not null "
            Case 5
                dtd = Format(Date.Now, "yyyy-MM-dd 00:00:01.000")
                strInstrucao = "SELECT * from movimento where MovDatEnt >= '" & dtd & "' and MovDatSai is null"

        End Select

        objCommand.CommandText = strInstrucao
        objCommand.Connection = objConexao
        ' The connection is opened outside Try, so a failed open propagates without reaching
        ' Close.
        objConexao.Open()
        Try
            Dim objAdapter As New SqlDataAdapter(objCommand)
            objAdapter.Fill(objDataset)
            objDataTable = objDataset.Tables(0)
        Finally
            objConexao.Close()
        End Try
        Return objDataTable

    End Function
End Class
