<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The jobs of Ajustes, called as its callers call them, through the SQL Server stand-in. Each
''' test starts with empty tables and writes its own rows.
''' </summary>
Public Class AjustesTests
    Shared esquemaCargado As Boolean
    ReadOnly ajustes As New Ajustes

    Sub New()
        Dim esquema = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db", "schema.sql"))
        If Not esquemaCargado Then Sql(esquema)
        esquemaCargado = True
        For Each tabla As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(esquema, "CREATE TABLE (\w+)")
            Sql("DELETE FROM " & tabla.Groups(1).Value)
        Next
    End Sub

    Shared Function Sql(texto As String, ParamArray valores As Object()) As Object
        Using conexion As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("Conexion").ConnectionString), comando As New SqlCommand(texto, conexion)
            For i = 0 To valores.Length - 1
                comando.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            conexion.Open()
            Return comando.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Inserts one row; tabla names the table and its columns, the values go as parameters.</summary>
    Shared Sub Insertar(tabla As String, ParamArray valores As Object())
        Sql("INSERT INTO " & tabla & " VALUES (" & String.Join(", ", valores.Select(Function(v, i) "@p" & i)) & ")", valores)
    End Sub

    Shared Function Stock(producto As Long, sucursal As Long) As Decimal
        Return CDec(Sql("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @p0 AND CODSUCURSAL = @p1", producto, sucursal))
    End Function

    Shared Function Lineas(ParamArray filas As Object()()) As DataTable
        Dim tabla As New DataTable
        For Each columna In {"Codproducto", "Cantidad", "costopromedio", "Costo"}
            tabla.Columns.Add(columna)
        Next
        For Each fila In filas
            tabla.Rows.Add(fila)
        Next
        Return tabla
    End Function

    ''' <summary>Adjustment 1 of company 1, branch 1, with a line of 4 units of product 1.</summary>
    Shared Sub InsertarAjuste(tipo As Integer)
        Insertar("AJUSTE (CODAJUSTE, CODEMPRESA, CODMONEDA, CODSUCURSAL, CODCONCEPTO, CODCOMPROBANTE, NUMAJUSTE, TIPOAJUSTE, FECHAAJUSTE, FECHAVENCIMIENTO)", 1, 1, 1, 1, 1, 1, "0001", tipo, "01/12/2026", "31/01/2027")
        Insertar("AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO, COSTOULTIMO)", 1, 1, 4, 100, 100)
    End Sub

    <Fact>
    Sub Modificar_ReplacesTheLinesAndAddsTypeOneToStock()
        InsertarAjuste(1)
        Insertar("PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD)", 1, 1, 10)

        Assert.True(ajustes.Modificar(1, 1, 7, 1, 1, 1, "0002", "15/12/2026", "1", "1", 1, 1, "10", Lineas({1, "2,5", "1", "2"}, {2, "1.234,50", "0", "3"}), "15/12/2027"))

        Assert.Equal(8.5D, Stock(1, 1))
        Assert.Equal(1234.5D, Stock(2, 1))
        Assert.Equal(1234.5D, CDec(Sql("SELECT CANTIDADAJUSTE FROM AJUSTEDETALLE WHERE CODAJUSTE = 1 AND CODPRODUCTO = 2")))
        Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM AJUSTEDETALLE WHERE CODAJUSTE = 1")))
        Assert.Equal("0002", Sql("SELECT NUMAJUSTE FROM AJUSTE WHERE CODAJUSTE = 1"))
    End Sub

    <Fact>
    Sub Modificar_ReversesInTheBranchPassedAndOtherTypesSubtract()
        InsertarAjuste(2)
        Insertar("PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD)", 1, 1, 10)
        Insertar("PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD)", 1, 2, 10)

        Assert.True(ajustes.Modificar(1, 1, 7, 1, 2, 1, "0001", "15/12/2026", "1", "1", 1, 2, "10", Lineas({1, "5", "1", "1"}, {2, "1", "1", "1"}), "15/12/2027"))

        Assert.Equal(10D, Stock(1, 1))
        Assert.Equal(9D, Stock(1, 2))
        Assert.Equal(-1D, Stock(2, 2))
        Assert.Equal(2, CInt(Sql("SELECT TIPOAJUSTE FROM AJUSTE WHERE CODAJUSTE = 1")))
    End Sub

    <Fact>
    Sub Modificar_ShowsTheErrorAndRollsBackWithNoLinesOrAnAmountThatIsNoNumber()
        InsertarAjuste(1)
        Insertar("PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD)", 1, 1, 10)
        Dim cajas = 0
        Using reloj As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       If Windows.Forms.Application.OpenForms.Count = 0 Then Return
                                       Windows.Forms.Application.OpenForms(0).Close()
                                       cajas += 1
                                   End Sub
            reloj.Start()
            Assert.False(ajustes.Modificar(1, 1, 7, 1, 1, 1, "0002", "15/12/2026", "1", "1", 1, 2, "10", Lineas(), "15/12/2027"))
            Assert.False(ajustes.Modificar(1, 1, 7, 1, 1, 1, "0002", "15/12/2026", "1", "1", 1, 2, "10", Lineas({1, "uno", "1", "1"}), "15/12/2027"))
        End Using

        Assert.Equal(2, cajas)
        Assert.Equal(10D, Stock(1, 1))
        Assert.Equal(4D, CDec(Sql("SELECT CANTIDADAJUSTE FROM AJUSTEDETALLE WHERE CODAJUSTE = 1")))
        Assert.Equal("0001", Sql("SELECT NUMAJUSTE FROM AJUSTE WHERE CODAJUSTE = 1"))
    End Sub
End Class
