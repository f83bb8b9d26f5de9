' Stand-in for the SQL Server Express instance ".\SQLEXPRESS" that the program reads; it is not SQL
' Server. It answers the SQL Server Browser on UDP 127.0.0.1:1434 and speaks as much TDS as the
' program's SqlClient uses on a loopback TCP port. Database "X" is the SQL script X.mdf in the data
' folder given as the argument, loaded into an in-memory SQLite database at login, where each batch
' runs as it is. Sign-in is not rebuilt: the login's SSPI token is not checked.
Imports System.Data
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' Each accepted connection gets its own background thread that reads one TDS message at a time,
''' answers PRELOGIN, LOGIN7 or SQL batch messages into a buffer and sends that buffer back as reply
''' packets; the SQLite connection opened at login serves that client's later batches and is
''' disposed when the client disconnects.
''' </summary>
Public Module SqlExpress

    Private pastaDados As String

    Public Sub Main(ByVal args As String())
        Iniciar(args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Starts the browser and the TDS listener on background threads.
    Public Sub Iniciar(ByVal pasta As String)
        pastaDados = pasta
        Dim tcp As New TcpListener(IPAddress.Loopback, 0)
        tcp.Start()
        Dim porta As Integer = CType(tcp.LocalEndpoint, IPEndPoint).Port
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Dim resposta As Byte() = Encoding.ASCII.GetBytes("ServerName;" & Dns.GetHostName() & ";InstanceName;SQLEXPRESS;IsClustered;No;Version;11.0.0.0;tcp;" & porta & ";;")
        resposta = New Byte() {5, CByte(resposta.Length And 255), CByte(resposta.Length >> 8)}.Concat(resposta).ToArray()
        EmSegundoPlano(Sub()
                           Do
                               Dim cliente As IPEndPoint = Nothing
                               Dim pedido As Byte() = udp.Receive(cliente)
                               ' Only unicast instance requests (type 4) naming SQLEXPRESS get an
                               ' answer, whereas SQL Server Browser also answers broadcast and
                               ' instance-list requests.
                               If pedido(0) = 4 AndAlso Encoding.ASCII.GetString(pedido, 1, pedido.Length - 1).TrimEnd(Chr(0)).ToUpper() = "SQLEXPRESS" Then
                                   udp.Send(resposta, resposta.Length, cliente)
                               End If
                           Loop
                       End Sub)
        EmSegundoPlano(Sub()
                           Do
                               Dim cliente As TcpClient = tcp.AcceptTcpClient()
                               EmSegundoPlano(Sub() Atender(cliente))
                           Loop
                       End Sub)
    End Sub

    Private Sub EmSegundoPlano(ByVal acao As ThreadStart)
        Dim t As New Thread(acao)
        t.IsBackground = True
        t.Start()
    End Sub

    ' PRELOGIN answer: VERSION 11.0, ENCRYPTION not supported, INSTOPT 0, MARS off.
    Private ReadOnly Prelogin As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0, 0}

    Private Sub Atender(ByVal cliente As TcpClient)
        Dim fluxo As NetworkStream = cliente.GetStream()
        Dim banco As SqliteConnection = Nothing
        Try
            Do
                Dim tipo As Byte
                Dim mensagem As Byte() = LerMensagem(fluxo, tipo)
                If mensagem Is Nothing Then Exit Do
                Dim saida As New MemoryStream
                Dim w As New BinaryWriter(saida)
                If tipo = &H12 Then
                    w.Write(Prelogin)
                ElseIf tipo = &H10 Then
                    ' LOGIN7: the database name's offset and length stand at bytes 68 and 70.
                    Dim nome As String = Encoding.Unicode.GetString(mensagem, BitConverter.ToUInt16(mensagem, 68), 2 * BitConverter.ToUInt16(mensagem, 70))
                    Try
                        banco = Abrir(nome)
                        Token(w, &HE3, New Byte() {1}.Concat(Texto(nome, False)).Concat(Texto(nome, False)).ToArray())
                        Token(w, &HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(Texto("SQLEXPRESS", False)).Concat(New Byte() {11, 0, 0, 0}).ToArray())
                        Done(w, 0, 0, 0)
                    Catch ex As Exception
                        Erro(w, 4060, 11, "Cannot open database """ & nome & """ requested by the login. The login failed.")
                    End Try
                ElseIf tipo = 1 Then
                    ' SQL batch: ALL_HEADERS, whose length is its first field, then the text.
                    Dim inicio As Integer = BitConverter.ToInt32(mensagem, 0)
                    Executar(banco, Encoding.Unicode.GetString(mensagem, inicio, mensagem.Length - inicio), w)
                End If
                Enviar(fluxo, saida.ToArray())
            Loop
        Catch ex As Exception
        Finally
            If banco IsNot Nothing Then banco.Dispose()
            cliente.Close()
        End Try
    End Sub

    Private Function Abrir(ByVal nome As String) As SqliteConnection
        Dim script As String = File.ReadAllText(Path.Combine(pastaDados, nome & ".mdf"))
        Dim banco As New SqliteConnection("Data Source=:memory:")
        banco.Open()
        Try
            ' information_schema.columns here has only TABLE_NAME and COLUMN_NAME and is built
            ' once at login, whereas SQL Server's view has many more columns and follows later
            ' schema changes.
            For Each sql As String In {script, "ATTACH ':memory:' AS information_schema; " &
                    "CREATE TABLE information_schema.columns AS SELECT m.name AS TABLE_NAME, p.name AS COLUMN_NAME " &
                    "FROM main.sqlite_master m, pragma_table_info(m.name) p WHERE m.type = 'table'"}
                Using cmd As New SqliteCommand(sql, banco)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Catch
            banco.Dispose()
            Throw
        End Try
        Return banco
    End Function

    ' Runs a batch and writes COLMETADATA (nvarchar columns), a ROW a row and DONE, or ERROR.
    Private Sub Executar(ByVal banco As SqliteConnection, ByVal sql As String, ByVal w As BinaryWriter)
        Dim corpo As New MemoryStream
        Dim r As New BinaryWriter(corpo)
        Dim linhas As Long = 0
        Try
            Using cmd As New SqliteCommand(sql, banco), leitor As IDataReader = cmd.ExecuteReader()
                If leitor.FieldCount > 0 Then
                    r.Write(CByte(&H81))
                    r.Write(CUShort(leitor.FieldCount))
                    For i As Integer = 0 To leitor.FieldCount - 1
                        r.Write(0)
                        r.Write(CUShort(1))
                        r.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                        r.Write(Texto(leitor.GetName(i), False))
                    Next
                    While leitor.Read()
                        r.Write(CByte(&HD1))
                        For i As Integer = 0 To leitor.FieldCount - 1
                            If leitor.IsDBNull(i) Then
                                r.Write(UShort.MaxValue)
                            Else
                                Dim valor As Byte() = Encoding.Unicode.GetBytes(leitor.GetValue(i).ToString())
                                r.Write(CUShort(valor.Length))
                                r.Write(valor)
                            End If
                        Next
                        linhas += 1
                    End While
                Else
                    linhas = leitor.RecordsAffected
                End If
            End Using
        Catch ex As Exception
            ' Every failure is reported as error 50000, class 16, with SQLite's message, where SQL
            ' Server gives each error its own number and severity.
            Erro(w, 50000, 16, ex.Message)
            Return
        End Try
        w.Write(corpo.ToArray())
        Done(w, &H10, &HC1, linhas)
    End Sub

    Private Sub Erro(ByVal w As BinaryWriter, ByVal numero As Integer, ByVal classe As Byte, ByVal mensagem As String)
        Dim corpo As New MemoryStream
        Dim r As New BinaryWriter(corpo)
        r.Write(numero)
        r.Write(New Byte() {1, classe})
        r.Write(Texto(mensagem, True))
        r.Write(Texto("SQLEXPRESS", False))
        r.Write(Texto("", False))
        r.Write(1)
        Token(w, &HAA, corpo.ToArray())
        Done(w, 2, 0, 0)
    End Sub

    Private Sub Token(ByVal w As BinaryWriter, ByVal tipo As Byte, ByVal corpo As Byte())
        w.Write(tipo)
        w.Write(CUShort(corpo.Length))
        w.Write(corpo)
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal estado As UShort, ByVal comando As UShort, ByVal linhas As Long)
        w.Write(CByte(&HFD))
        w.Write(estado)
        w.Write(comando)
        w.Write(linhas)
    End Sub

    ' B_VARCHAR (byte length) or US_VARCHAR (ushort length) in UTF-16.
    Private Function Texto(ByVal s As String, ByVal longo As Boolean) As Byte()
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(s)
        Dim tamanho As Byte() = If(longo, BitConverter.GetBytes(CUShort(s.Length)), New Byte() {CByte(s.Length)})
        Return tamanho.Concat(bytes).ToArray()
    End Function

    ' Reads one message, joining its packets up to the one marked end of message.
    Private Function LerMensagem(ByVal fluxo As Stream, ByRef tipo As Byte) As Byte()
        Dim mensagem As New MemoryStream
        Dim cabecalho(7) As Byte
        Do
            If Not Ler(fluxo, cabecalho) Then Return Nothing
            Dim dados((cabecalho(2) * 256 + cabecalho(3)) - 9) As Byte
            If Not Ler(fluxo, dados) Then Return Nothing
            mensagem.Write(dados, 0, dados.Length)
            tipo = cabecalho(0)
        Loop Until (cabecalho(1) And 1) = 1
        Return mensagem.ToArray()
    End Function

    Private Function Ler(ByVal fluxo As Stream, ByVal buffer As Byte()) As Boolean
        Dim lidos As Integer = 0
        While lidos < buffer.Length
            Dim n As Integer = fluxo.Read(buffer, lidos, buffer.Length - lidos)
            If n = 0 Then Return False
            lidos += n
        End While
        Return True
    End Function

    ' Sends a tabular result in packets of at most 4096 bytes.
    Private Sub Enviar(ByVal fluxo As Stream, ByVal dados As Byte())
        Dim inicio As Integer = 0
        Do
            Dim n As Integer = Math.Min(4088, dados.Length - inicio)
            Dim ultimo As Boolean = inicio + n = dados.Length
            fluxo.Write(New Byte() {4, CByte(If(ultimo, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, 1, 0}, 0, 8)
            fluxo.Write(dados, inicio, n)
            inicio += n
        Loop Until inicio = dados.Length
    End Sub

End Module
