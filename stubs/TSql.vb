''' <summary>
''' Carries out a T-SQL batch: DECLARE, SET, IF, WHILE, BEGIN ... END and cursors are run here,
''' each SELECT, INSERT, UPDATE, DELETE and CREATE goes to PostgreSQL with the variables and
''' parameters as its parameters. Statements need no semicolons.
''' </summary>
Partial Class Session
    Shared ReadOnly Palabras As New Regex("'(?:[^']|'')*'|@*\w+(?:\.\w+)*|<>|[<>!]=|\S")
    Shared ReadOnly Inicios As New HashSet(Of String) From {"DECLARE", "SET", "IF", "WHILE", "BEGIN", "END", "ELSE", "OPEN", "FETCH", "CLOSE", "DEALLOCATE", "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE"}
    Dim variables As Dictionary(Of String, Object)
    Dim tipos As Dictionary(Of String, String)
    Dim cursores As Dictionary(Of String, List(Of String))
    Dim abiertos As Dictionary(Of String, Queue(Of Object()))

    Class Sentencia
        Public Clave As String
        Public Partes As List(Of String)
        Public Cuerpo As New List(Of Sentencia)
    End Class

    Shared Function NewVariables() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"@@FETCH_STATUS", -1}}
    End Function

    Sub Run(texto As String, parametros As Dictionary(Of String, Object))
        variables = parametros
        tipos = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        cursores = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        abiertos = New Dictionary(Of String, Queue(Of Object()))(StringComparer.OrdinalIgnoreCase)
        Dim t = Palabras.Matches(texto).Select(Function(x) x.Value).ToList()
        Dim i = 0
        Do While i < t.Count
            Select Case t(i).ToUpper
                Case "ISNULL" : t(i) = "COALESCE"
                ' GETDATE() becomes LOCALTIMESTAMP, which in PostgreSQL keeps the time the
                ' transaction started, unlike GETDATE, which reads the clock at each call.
                Case "GETDATE" : t(i) = "LOCALTIMESTAMP" : t.RemoveRange(i + 1, 2)
                Case "DATETIME" : t(i) = "TIMESTAMP"
                Case "CONVERT" ' CONVERT(VARCHAR(10), fecha, 103): the date as dd/mm/yyyy
                    Dim coma = i + 2
                    Do Until t(coma) = ","
                        If t(coma) = "(" Then coma = Cierre(t, coma)
                        coma += 1
                    Loop
                    ' Every CONVERT becomes dd/mm/yyyy text: the target type and the style number
                    ' are dropped, unlike SQL Server, which honours both.
                    t(Cierre(t, i + 1) - 1) = "'DD/MM/YYYY'"
                    t(i) = "TO_CHAR"
                    t.RemoveRange(i + 2, coma - i - 1)
            End Select
            i += 1
        Loop
        i = 0
        Do While i < t.Count
            Ejecutar(Leer(t, i))
        Loop
        ' Only this DONE ends the batch, and it carries no row count, so an INSERT, UPDATE or
        ' DELETE reports no affected rows, unlike SQL Server, which counts them unless NOCOUNT is
        ' on.
        Done(0, 0)
    End Sub

    Shared Function Cierre(t As List(Of String), i As Integer) As Integer
        Dim nivel = 0
        Do
            nivel += If(t(i) = "(", 1, If(t(i) = ")", -1, 0))
            i += 1
        Loop Until nivel = 0
        Return i - 1
    End Function

    Function Leer(t As List(Of String), ByRef i As Integer) As Sentencia
        Dim s As New Sentencia With {.Clave = t(i).ToUpper}
        i += 1
        If s.Clave = "BEGIN" Then
            Do Until t(i).ToUpper = "END"
                s.Cuerpo.Add(Leer(t, i))
            Loop
            i += 1
            Return s
        End If
        s.Partes = New List(Of String)
        Dim nivel = 0
        ' A statement ends at the next statement's first word, but for the SET of an UPDATE and
        ' the SELECT of DECLARE ... CURSOR FOR.
        Do While i < t.Count
            Dim k = t(i).ToUpper
            If nivel = 0 AndAlso Inicios.Contains(k) AndAlso Not (k = "SET" AndAlso s.Clave = "UPDATE" AndAlso s.Partes.Count = 1) AndAlso Not (s.Partes.Count > 0 AndAlso s.Partes.Last().ToUpper = "FOR") Then Exit Do
            nivel += If(k = "(", 1, If(k = ")", -1, 0))
            s.Partes.Add(t(i))
            i += 1
        Loop
        If s.Clave = "IF" OrElse s.Clave = "WHILE" Then
            s.Cuerpo.Add(Leer(t, i))
            If s.Clave = "IF" AndAlso i < t.Count AndAlso t(i).ToUpper = "ELSE" Then
                i += 1
                s.Cuerpo.Add(Leer(t, i))
            End If
        End If
        Return s
    End Function

    Sub Ejecutar(s As Sentencia)
        Select Case s.Clave
            Case "BEGIN"
                s.Cuerpo.ForEach(AddressOf Ejecutar)
            Case "IF"
                If Consulta(Con("SELECT (", s.Partes, ")"))(0)(0) Then
                    Ejecutar(s.Cuerpo(0))
                ElseIf s.Cuerpo.Count > 1 Then
                    Ejecutar(s.Cuerpo(1))
                End If
            Case "WHILE"
                Do While Consulta(Con("SELECT (", s.Partes, ")"))(0)(0)
                    Ejecutar(s.Cuerpo(0))
                Loop
            Case "DECLARE"
                If s.Partes(1).ToUpper = "CURSOR" Then
                    cursores(s.Partes(0)) = s.Partes.Skip(3).ToList()
                    Return
                End If
                Dim nivel = 0, nombre = ""
                For Each p In s.Partes
                    nivel += If(p = "(", 1, If(p = ")", -1, 0))
                    If p.StartsWith("@") Then
                        nombre = p
                        variables(nombre) = DBNull.Value
                        tipos(nombre) = ""
                    ElseIf p <> "," OrElse nivel > 0 Then
                        tipos(nombre) &= p
                    End If
                Next
            Case "SET" ' converted to the variable's declared type
                variables(s.Partes(0)) = Consulta(Con("SELECT CAST((", s.Partes.Skip(2), ") AS", tipos(s.Partes(0)), ")"))(0)(0)
            Case "OPEN"
                abiertos(s.Partes(0)) = New Queue(Of Object())(Consulta(cursores(s.Partes(0))))
            Case "FETCH" ' NEXT FROM cursor INTO @a, @b
                Dim cola = abiertos(s.Partes(2))
                variables("@@FETCH_STATUS") = If(cola.Count > 0, 0, -1)
                If cola.Count = 0 Then Return
                Dim fila = cola.Dequeue()
                Dim destinos = s.Partes.Skip(4).Where(Function(p) p <> ",").ToList()
                For k = 0 To destinos.Count - 1
                    variables(destinos(k)) = fila(k)
                Next
            Case "CLOSE", "DEALLOCATE"
                abiertos.Remove(s.Partes(0))
            Case "SELECT"
                Resultado(Con(s.Clave, s.Partes))
            Case Else ' INSERT, UPDATE, DELETE, CREATE
                Using c = Comando(Con(s.Clave, s.Partes))
                    c.ExecuteNonQuery()
                End Using
        End Select
    End Sub

    Shared Function Con(ParamArray partes As Object()) As List(Of String)
        Dim lista As New List(Of String)
        For Each p In partes
            If TypeOf p Is String Then lista.Add(p) Else lista.AddRange(p)
        Next
        Return lista
    End Function

    ''' <summary>
    ''' The statement for PostgreSQL: each @name becomes a positional parameter with its value;
    ''' strings go untyped, so PostgreSQL reads them as the type that the place wants.
    ''' </summary>
    Function Comando(partes As List(Of String)) As NpgsqlCommand
        Dim c As New NpgsqlCommand("", pg)
        Dim numeros As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim texto As New StringBuilder
        For Each p In partes
            If p.StartsWith("@") Then
                If Not numeros.ContainsKey(p) Then
                    numeros(p) = "$" & numeros.Count + 1
                    Dim parametro As New NpgsqlParameter With {.Value = variables(p)}
                    If TypeOf parametro.Value Is String Then parametro.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown
                    c.Parameters.Add(parametro)
                End If
                p = numeros(p)
            End If
            texto.Append(p).Append(" ")
        Next
        c.CommandText = texto.ToString()
        Return c
    End Function

    ''' <summary>
    ''' The rows of a query; columnas, when given, gets the name and type of each column.
    ''' </summary>
    Function Consulta(partes As List(Of String), Optional columnas As List(Of (Nombre As String, Codigo As TypeCode)) = Nothing) As List(Of Object())
        Dim filas As New List(Of Object())
        Using r = Comando(partes).ExecuteReader()
            For k = 0 To r.FieldCount - 1
                columnas?.Add((r.GetName(k).ToUpper(), Type.GetTypeCode(r.GetFieldType(k))))
            Next
            Do While r.Read()
                Dim fila(r.FieldCount - 1) As Object
                r.GetValues(fila)
                filas.Add(fila)
            Loop
        End Using
        Return filas
    End Function

    ''' <summary>
    ''' Sends a result set: column names in upper case, numeric with the scale of its values,
    ''' text as nvarchar, timestamp as datetime.
    ''' </summary>
    Sub Resultado(partes As List(Of String))
        Dim columnas As New List(Of (Nombre As String, Codigo As TypeCode))
        Dim filas = Consulta(partes, columnas)
        Dim escalas(columnas.Count - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(columnas.Count))
        For k = 0 To columnas.Count - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case columnas(k).Codigo
                Case TypeCode.Int16 : w.Write(New Byte() {&H26, 2})
                Case TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64 : w.Write(New Byte() {&H26, 8})
                Case TypeCode.Decimal
                    For Each f In filas
                        If Not IsDBNull(f(k)) Then escalas(k) = Math.Max(escalas(k), f(k).Scale)
                    Next
                    ' The scale sent is the largest among the values, 0 when all are null, not the
                    ' declared scale of the column that SQL Server sends; the precision is always
                    ' 38.
                    w.Write(New Byte() {&H6C, 17, 38, escalas(k)})
                Case TypeCode.DateTime : w.Write(New Byte() {&H6F, 8})
                Case Else ' as nvarchar, with the NULL of nvarchar
                    columnas(k) = (columnas(k).Nombre, TypeCode.String)
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write(Collation)
            End Select
            w.Write(Bv(columnas(k).Nombre))
        Next
        For Each f In filas
            w.Write(CByte(&HD1))
            For k = 0 To f.Length - 1
                Dim v = f(k)
                If IsDBNull(v) Then
                    If columnas(k).Codigo = TypeCode.String Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case columnas(k).Codigo
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
                        Dim b As Byte() = BitConverter.GetBytes(v)
                        w.Write(CByte(b.Length))
                        w.Write(b)
                    Case TypeCode.Decimal
                        Dim b = Decimal.GetBits(v + New Decimal(0, 0, 0, False, escalas(k)))
                        w.Write(New Byte() {17, If(v < 0, 0, 1)})
                        w.Write(b(0))
                        w.Write(b(1))
                        w.Write(b(2))
                        w.Write(0)
                    Case TypeCode.DateTime
                        w.Write(CByte(8))
                        w.Write((CDate(v).Date - #1/1/1900#).Days)
                        w.Write(CInt(v.TimeOfDay.TotalMilliseconds * 0.3))
                    Case Else
                        Dim b = Encoding.Unicode.GetBytes(v.ToString())
                        w.Write(CUShort(b.Length))
                        w.Write(b)
                End Select
            Next
        Next
        Done(&H11, filas.Count)
    End Sub

End Class
