' Stand-in for Microsoft SQL Server, for the tests and the example: it serves one in-memory
' SQLite database (Mono.Data.Sqlite) over the part of the TDS protocol that Mono's
' System.Data.SqlClient uses. Usage: mono ServidorSql.exe PORT FILE.sql...
Module ServidorSql
    ''' <summary>
    ''' Loads each SQL file named after the port into one shared in-memory SQLite database, then
    ''' accepts loopback connections forever, each on a background thread that joins packets into
    ''' whole messages and answers prelogin, login, SQL batches and RPC calls. Statements run as
    ''' SQLite SQL after the regex rewrites in Traducir, so, unlike SQL Server, other T-SQL is not
    ''' understood. Each column's type comes from the values returned rather than from its declared
    ''' type in the schema, and a column with only NULLs is sent as nvarchar.
    ''' </summary>
    Dim bd As New SqliteConnection("Data Source=:memory:")
    Dim ucs2 As Encoding = Encoding.Unicode
    ' TYPE_INFO by value class: 0 NULL and 4 text as nvarchar, 1 bigint, 2 float, 3 datetime.
    Dim nvarchar As Byte() = {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}
    Dim infoTipos As Byte()() = {nvarchar, New Byte() {&H26, 8}, New Byte() {&H6D, 8}, New Byte() {&H6F, 8}, nvarchar}

    Sub Main(ByVal args As String())
        bd.Open()
        For Each archivo In args.Skip(1)
            Using cmd As New SqliteCommand(File.ReadAllText(archivo), bd)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim oyente As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        oyente.Start()
        Console.WriteLine("ServidorSql on 127.0.0.1:" & args(0))
        Do
            Dim hilo As New Thread(AddressOf Atender)
            hilo.IsBackground = True
            hilo.Start(oyente.AcceptTcpClient())
        Loop
    End Sub

    ' One connection on its own thread: reads each message whole and answers it.
    Sub Atender(ByVal cliente As Object)
        Using cliente
            Dim red As Stream = cliente.GetStream()
            Dim lector As New BinaryReader(red)
            Try
                Do
                    Dim mensaje As New MemoryStream, cabecera As Byte()
                    Do
                        cabecera = lector.ReadBytes(8)
                        If cabecera.Length < 8 Then Return
                        Dim cuerpo = lector.ReadBytes(cabecera(2) * 256 + cabecera(3) - 8)
                        mensaje.Write(cuerpo, 0, cuerpo.Length)
                    Loop Until (cabecera(1) And 1) = 1
                    Select Case cabecera(0)
                        Case &H12 ' PRELOGIN: version, encryption not supported
                            Enviar(red, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: every login is accepted
                            Dim salida As New MemoryStream, w As New BinaryWriter(salida)
                            Dim nombre = ucs2.GetBytes("ServidorSql")
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD})
                            w.Write(CShort(10 + nombre.Length))
                            w.Write(New Byte() {1, &H74, 0, 0, 4, nombre.Length \ 2})
                            w.Write(nombre)
                            w.Write(New Byte() {16, 0, 16, 0})
                            Fin(w, 0, 0)
                            Enviar(red, salida.ToArray())
                        Case 1, 3 ' SQL batch, RPC
                            Enviar(red, Ejecutar(mensaje.ToArray(), cabecera(0) = 3))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Runs one statement and returns its rows, or its error, as TDS tokens.
    Function Ejecutar(ByVal m As Byte(), ByVal rpc As Boolean) As Byte()
        Dim salida As New MemoryStream, w As New BinaryWriter(salida)
        Try
            Dim filas As New List(Of Object()), columnas As String()
            Dim cmd = bd.CreateCommand()
            Dim p = BitConverter.ToInt32(m, 0)
            cmd.CommandText = Traducir(If(rpc, LeerRpc(m, cmd.Parameters), ucs2.GetString(m, p, m.Length - p)))
            SyncLock bd
                Using r = cmd.ExecuteReader()
                    columnas = Enumerable.Range(0, r.FieldCount).Select(AddressOf r.GetName).ToArray()
                    Do While r.Read()
                        Dim fila(r.FieldCount - 1) As Object
                        r.GetValues(fila)
                        filas.Add(fila)
                    Loop
                End Using
            End SyncLock
            If columnas.Length > 0 Then
                ' Each column takes the widest class among its values.
                Dim tipos(columnas.Length - 1) As Integer
                For Each fila In filas
                    For i = 0 To fila.Length - 1
                        tipos(i) = Math.Max(tipos(i), Clase(fila(i)))
                    Next
                Next
                w.Write(CByte(&H81))
                w.Write(CShort(columnas.Length))
                For i = 0 To columnas.Length - 1
                    w.Write(0)
                    w.Write(CShort(1))
                    w.Write(infoTipos(tipos(i)))
                    w.Write(CByte(columnas(i).Length))
                    w.Write(ucs2.GetBytes(columnas(i)))
                Next
                For Each fila In filas
                    w.Write(CByte(&HD1))
                    For i = 0 To fila.Length - 1
                        Dim v = fila(i)
                        If tipos(i) Mod 4 = 0 Then
                            Dim texto = If(IsDBNull(v), Nothing, ucs2.GetBytes(CStr(v)))
                            w.Write(CShort(If(texto Is Nothing, -1, texto.Length)))
                            If texto IsNot Nothing Then w.Write(texto)
                        ElseIf IsDBNull(v) Then
                            w.Write(CByte(0))
                        Else
                            w.Write(CByte(8))
                            Select Case tipos(i)
                                Case 1 : w.Write(CLng(v))
                                Case 2 : w.Write(CDbl(v))
                                Case 3 ' days since 1900, then 1/300 s since midnight
                                    Dim fecha = CDate(v)
                                    w.Write(CInt((fecha.Date - #1/1/1900#).TotalDays))
                                    w.Write(CInt(fecha.TimeOfDay.TotalMilliseconds * 0.3))
                            End Select
                        End If
                    Next
                Next
            End If
            Fin(w, &H10, filas.Count)
        Catch ex As Exception
            salida.SetLength(0)
            Dim texto = ucs2.GetBytes(ex.Message)
            w.Write(CByte(&HAA))
            w.Write(CShort(14 + texto.Length))
            ' Every failure is reported with error number 50000. SQL Server instead reports the
            ' engine's own number for the error.
            w.Write(50000)
            w.Write(New Byte() {1, 16})
            w.Write(CShort(ex.Message.Length))
            w.Write(texto)
            w.Write(New Byte() {0, 0, 0, 0, 0, 0})
            Fin(w, 2, 0)
        End Try
        Return salida.ToArray()
    End Function

    ' sp_executesql: ALL_HEADERS, proc id and flags, then the statement, the declarations and
    ' the named parameters (nvarchar and integers, as AddWithValue sends them).
    Function LeerRpc(ByVal m As Byte(), ByVal parametros As SqliteParameterCollection) As String
        Dim p = BitConverter.ToInt32(m, 0) + 6, sql As String = Nothing
        Do While p < m.Length
            Dim nombre = ucs2.GetString(m, p + 1, m(p) * 2)
            p += m(p) * 2 + 2
            Dim valor As Object = DBNull.Value, n As Integer
            Select Case m(p)
                Case &HE7
                    n = BitConverter.ToUInt16(m, p + 8)
                    p += 10
                    If n = &HFFFF Then n = 0 Else valor = ucs2.GetString(m, p, n)
                Case &H26
                    n = m(p + 2)
                    p += 3
                    If n = 8 Then valor = BitConverter.ToInt64(m, p) Else If n = 4 Then valor = BitConverter.ToInt32(m, p)
                Case Else
                    Throw New NotSupportedException("ServidorSql: TDS type " & m(p) & " not supported")
            End Select
            p += n
            If sql Is Nothing Then
                sql = valor
            ElseIf nombre <> "" Then
                parametros.AddWithValue(nombre, valor)
            End If
        Loop
        Return sql
    End Function

    ' What T-SQL has and SQLite lacks, as the class uses it: ISNULL, CONVERT(VARCHAR(n), date,
    ' 103) and + beside a string literal.
    Function Traducir(ByVal sql As String) As String
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "CONVERT\s*\(\s*VARCHAR\s*\(\d+\)\s*,\s*([\w.]+(?:\([\w.]+\))?)\s*,\s*103\s*\)", "strftime('%d/%m/%Y',$1)", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\+\s*('[^']*')\s*\+", "|| $1 ||")
    End Function

    ' 0 NULL, 1 whole number, 2 fractional number, 3 date (SQLite keeps dates as ISO text), 4 text.
    Function Clase(ByVal v As Object) As Integer
        If IsDBNull(v) Then Return 0
        Select Case Type.GetTypeCode(v.GetType())
            Case TypeCode.Boolean To TypeCode.UInt64 : Return 1
            Case TypeCode.Single To TypeCode.Decimal : Return 2
            Case TypeCode.DateTime : Return 3
        End Select
        Dim fecha As Date
        Return If(Date.TryParseExact(v, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, Nothing, 0, fecha), 3, 4)
    End Function

    Sub Fin(ByVal w As BinaryWriter, ByVal estado As Short, ByVal filas As Long)
        w.Write(CByte(&HFD))
        w.Write(estado)
        w.Write(CShort(&HC1))
        w.Write(filas)
    End Sub

    ' Sends a reply in packets of at most 4096 bytes.
    Sub Enviar(ByVal red As Stream, ByVal datos As Byte())
        Dim p = 0, id = 1
        Do
            Dim n = Math.Min(4088, datos.Length - p)
            red.Write(New Byte() {4, If(p + n = datos.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
            red.Write(datos, p, n)
            p += n
            id += 1
        Loop While p < datos.Length
    End Sub
End Module
