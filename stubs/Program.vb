' SQL Server stand-in for SentAjustes: not SQL Server. It listens on 127.0.0.1, speaks the TDS
' protocol that SqlClient speaks (without encryption) and runs each request on PostgreSQL through
' Npgsql, one PostgreSQL connection for each client connection (TSql.vb carries out the T-SQL).
' Arguments: the port, then the Npgsql connection string without the database: the client's
' Initial Catalog names the PostgreSQL database.
Module Program

    Sub Main(args As String())
        Dim escucha As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        escucha.Start()
        Do
            Dim sesion As New Session(escucha.AcceptTcpClient().GetStream(), args(1))
            Dim hilo As New Threading.Thread(AddressOf sesion.Serve) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub

End Module

''' <summary>
''' One client connection: reads its TDS messages and writes the answers.
''' </summary>
Partial Class Session
    Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    ReadOnly red As NetworkStream
    ReadOnly postgres As String
    ReadOnly salida As New MemoryStream
    ReadOnly w As New BinaryWriter(salida)
    Dim pg As NpgsqlConnection
    Dim transaccion As Long

    Sub New(red As NetworkStream, postgres As String)
        Me.red = red
        Me.postgres = postgres
    End Sub

    Sub Serve()
        Try
            Do
                Dim tipo As Byte
                Dim m = Receive(tipo)
                Try
                    Select Case tipo
                        Case &H12 ' PRELOGIN: version 15.0.2000, encryption 2 (not supported)
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10 : Login(m)
                        Case 1 : Run(Encoding.Unicode.GetString(m, BitConverter.ToInt32(m, 0), m.Length - BitConverter.ToInt32(m, 0)), NewVariables())
                        Case 3 : Rpc(m)
                        Case &HE : Transaction(m)
                        Case 6 : Done(&H20, 0)
                    End Select
                Catch ex As Exception
                    Console.Error.WriteLine(ex.Message)
                    ' Every failure goes back as error number 50000, state 1, class 16 with the
                    ' exception's message, unlike SQL Server, which sends each error's own number
                    ' and severity.
                    Token(&HAA, Join(BitConverter.GetBytes(50000), {1, 16}, Us(ex.Message), Bv("STANDIN"), {0}, BitConverter.GetBytes(1)))
                    Done(2, 0)
                End Try
                Send()
            Loop
        Catch ex As Exception
        Finally
            red.Dispose()
            pg?.Dispose()
        End Try
    End Sub

    Function Receive(ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            red.ReadExactly(cabecera)
            tipo = cabecera(0)
            Dim datos(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            red.ReadExactly(datos)
            mensaje.Write(datos)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Sub Send()
        Dim datos = salida.ToArray()
        salida.SetLength(0)
        Dim desde = 0
        Do
            Dim n = Math.Min(4088, datos.Length - desde)
            red.Write(New Byte() {4, If(desde + n = datos.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0})
            red.Write(datos, desde, n)
            desde += n
        Loop Until desde = datos.Length
    End Sub

    ''' <summary>
    ''' Only the database name is read from the login; user name and password are never checked,
    ''' unlike SQL Server, which refuses a login it cannot authenticate.
    ''' </summary>
    Sub Login(m As Byte())
        Dim baseDatos = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        pg = New NpgsqlConnection(postgres & ";Database=" & baseDatos)
        pg.Open()
        Call New NpgsqlCommand("SET DateStyle = 'ISO, DMY'", pg).ExecuteNonQuery()
        EnvChange(1, Bv(baseDatos), Bv(baseDatos))
        EnvChange(7, Join({5}, Collation), {0})
        Token(&HAD, Join({1, &H74, 0, 0, 4}, Bv("SQL Server"), {15, 0, 7, &HD0}))
        Done(0, 0)
    End Sub

    ''' <summary>
    ''' sp_executesql: the statement, the declaration of the parameters, then their values.
    ''' </summary>
    Sub Rpc(m As Byte())
        Dim p = BitConverter.ToInt32(m, 0)
        Dim nombre = BitConverter.ToUInt16(m, p)
        p += If(nombre = &HFFFF, 4, 2 + nombre * 2) + 2
        Dim variables = NewVariables()
        Dim valores As New List(Of Object)
        Do While p < m.Length
            nombre = m(p)
            Dim clave = Encoding.Unicode.GetString(m, p + 1, nombre * 2)
            p += nombre * 2 + 2
            valores.Add(Value(m, p))
            If valores.Count > 2 Then variables(clave) = valores.Last()
        Loop
        Run(valores(0), variables)
    End Sub

    Function Value(m As Byte(), ByRef p As Integer) As Object
        Dim tipo = m(p)
        Dim n As Integer
        Select Case tipo
            Case &H26 ' INTN
                n = m(p + 2)
                p += 3 + n
                If n = 0 Then Return DBNull.Value
                Return If(n = 8, BitConverter.ToInt64(m, p - 8), If(n = 4, BitConverter.ToInt32(m, p - 4), If(n = 2, BitConverter.ToInt16(m, p - 2), m(p - 1))))
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                Dim escala = m(p + 3)
                n = m(p + 4)
                p += 5 + n
                If n = 0 Then Return DBNull.Value
                Dim d = Join(m.Skip(p - n + 1).Take(n - 1).ToArray(), New Byte(11) {})
                Return New Decimal(BitConverter.ToInt32(d, 0), BitConverter.ToInt32(d, 4), BitConverter.ToInt32(d, 8), m(p - n) = 0, escala)
            Case &HE7, &H63 ' NVARCHAR, and NTEXT, SqlClient's form past 4000 characters
                Dim corto = tipo = &HE7
                n = If(corto, BitConverter.ToInt16(m, p + 8), BitConverter.ToInt32(m, p + 10))
                p += If(corto, 10, 14) + Math.Max(n, 0)
                If n < 0 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(m, p - n, n)
        End Select
        Throw New NotSupportedException("Parameter type " & tipo)
    End Function

    Sub Transaction(m As Byte())
        Dim p = BitConverter.ToInt32(m, 0)
        Dim descriptor = Join({8}, BitConverter.GetBytes(transaccion))
        Select Case BitConverter.ToUInt16(m, p)
            Case 5
                ' READ UNCOMMITTED runs as READ COMMITTED, since PostgreSQL allows no dirty reads,
                ' unlike SQL Server; level 0 starts READ COMMITTED and snapshot runs as
                ' PostgreSQL's REPEATABLE READ.
                Execute("BEGIN ISOLATION LEVEL " & {"READ COMMITTED", "READ UNCOMMITTED", "READ COMMITTED", "REPEATABLE READ", "SERIALIZABLE", "REPEATABLE READ"}(m(p + 2)))
                transaccion += 1
                EnvChange(8, Join({8}, BitConverter.GetBytes(transaccion)), {0})
            Case 7
                Execute("COMMIT")
                EnvChange(9, {0}, descriptor)
            Case 8
                Execute("ROLLBACK")
                EnvChange(10, {0}, descriptor)
        End Select
        Done(0, 0)
    End Sub

    Sub Execute(sql As String)
        Using c As New NpgsqlCommand(sql, pg)
            c.ExecuteNonQuery()
        End Using
    End Sub

    Sub EnvChange(tipo As Byte, nuevo As Byte(), viejo As Byte())
        Token(&HE3, Join({tipo}, nuevo, viejo))
    End Sub

    Sub Token(tipo As Byte, cuerpo As Byte())
        w.Write(tipo)
        w.Write(CUShort(cuerpo.Length))
        w.Write(cuerpo)
    End Sub

    Sub Done(estado As UShort, filas As Long)
        w.Write(CByte(&HFD))
        w.Write(estado)
        w.Write(CUShort(0))
        w.Write(filas)
    End Sub

    Shared Function Bv(s As String) As Byte()
        Return Join({CByte(s.Length)}, Encoding.Unicode.GetBytes(s))
    End Function

    Shared Function Us(s As String) As Byte()
        Return Join(BitConverter.GetBytes(CUShort(s.Length)), Encoding.Unicode.GetBytes(s))
    End Function

    Shared Function Join(ParamArray partes As Byte()()) As Byte()
        Return partes.SelectMany(Function(p) p).ToArray()
    End Function

End Class
