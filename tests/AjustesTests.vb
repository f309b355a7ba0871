<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The public calls of Ajustes, made as its callers make them, through the SQL Server stand-in.
''' Each test starts with empty tables and writes its own rows.
''' </summary>
Public Class AjustesTests
    ''' <summary>
    ''' The schema text is read once and serves twice: the shared constructor runs it to build the
    ''' tables, and each test's constructor takes the table names from its CREATE TABLE statements.
    ''' </summary>
    Shared ReadOnly Esquema As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db", "schema.sql"))
    ReadOnly ajustes As New Ajustes

    ''' <summary>
    ''' A shared constructor runs once, before the first test instance, so the schema is applied
    ''' once per run and not before each test.
    ''' </summary>
    Shared Sub New()
        Sql(Esquema)
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every row of each table that the schema
    ''' creates is deleted before every test; with parallel runs turned off for the assembly, no two
    ''' tests touch the shared database at once.
    ''' </summary>
    Sub New()
        For Each tabla As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(Esquema, "CREATE TABLE (\w+)")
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
        ' The placeholders match the names Sql binds: Insertar("SUCURSAL", 1, "1", "CENTRAL") runs
        ' INSERT INTO SUCURSAL VALUES (@p0, @p1, @p2); with no column list the values follow the
        ' table's column order.
        Sql("INSERT INTO " & tabla & " VALUES (" & String.Join(", ", valores.Select(Function(v, i) "@p" & i)) & ")", valores)
    End Sub

    Shared Function Stock(producto As Long, sucursal As Long) As Decimal
        ' With no stock row ExecuteScalar gives Nothing and CDec turns it into 0, so a missing row
        ' reads the same as zero stock.
        Return CDec(Sql("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @p0 AND CODSUCURSAL = @p1", producto, sucursal))
    End Function

    ''' <summary>
    ''' The columns are untyped text, and each row's values go in the order Codproducto, Cantidad,
    ''' costopromedio, Costo.
    ''' </summary>
    Shared Function Lineas(ParamArray filas As Object()()) As DataTable
        Dim tabla As New DataTable
        For Each nombre In {"Codproducto", "Cantidad", "costopromedio", "Costo"}
            tabla.Columns.Add(nombre)
        Next
        For Each fila In filas
            tabla.Rows.Add(fila)
        Next
        Return tabla
    End Function

    ''' <summary>The values of one column, as text and sorted.</summary>
    Shared Function Columna(tabla As DataTable, nombre As String) As String()
        ' Sorting makes the comparison independent of the order in which the query returns rows.
        Return tabla.Rows.Cast(Of DataRow)().Select(Function(f) CStr(f(nombre))).OrderBy(Function(v) v).ToArray()
    End Function

    ''' <summary>Adjustment 1 of company 1, branch 1, with a line of 4 units of product 1.</summary>
    Shared Sub InsertarAjuste(tipo As Integer)
        ' tipo becomes TIPOAJUSTE; the dates go as dd/mm/yyyy text, the form the descriptions come
        ' back in.
        Insertar("AJUSTE (CODAJUSTE, CODEMPRESA, CODMONEDA, CODSUCURSAL, CODCONCEPTO, CODCOMPROBANTE, NUMAJUSTE, TIPOAJUSTE, FECHAAJUSTE, FECHAVENCIMIENTO)", 1, 1, 1, 1, 1, 1, "0001", tipo, "01/12/2026", "31/01/2027")
        Insertar("AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO, COSTOULTIMO)", 1, 1, 4, 100, 100)
    End Sub

    <Fact>
    Sub Modificar_ReplacesTheLinesAndAddsTypeOneToStock()
        ' Worked numbers: stock 10, less the stored line of 4 under type 1, gives 6, plus the new
        ' "2,5" gives 8.5; product 2 had no stock row, so 1234.5 shows that Modificar creates one
        ' from "1.234,50".
        InsertarAjuste(1)
        Insertar("PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD)", 1, 1, 10)

        Assert.True(ajustes.Modificar(1, 1, 7, 1, 1, 1, "0002", "15/12/2026", "1", "1", 1, 1, "10", Lineas({1, "2,5", "1", "2"}, {2, "1.234,50", "0", "3"}), "15/12/2027"))

        Assert.Equal(8.5D, Stock(1, 1))
        Assert.Equal(1234.5D, Stock(2, 1))
        Assert.Equal(1234.5D, CDec(Sql("SELECT CANTIDADAJUSTE FROM AJUSTEDETALLE WHERE CODAJUSTE = 1 AND CODPRODUCTO = 2")))
        ' The stored line is gone: only the two new lines remain, and the header takes the new
        ' number.
        Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM AJUSTEDETALLE WHERE CODAJUSTE = 1")))
        Assert.Equal("0002", Sql("SELECT NUMAJUSTE FROM AJUSTE WHERE CODAJUSTE = 1"))
    End Sub

    <Fact>
    Sub Modificar_ReversesInTheStoredBranchAndOtherTypesSubtract()
        ' The stored adjustment is of type 2 in branch 1 while the call moves it to branch 2:
        ' reversing its line of 4 adds back in branch 1, 10 + 4 = 14, and the new lines subtract
        ' in branch 2, 10 - 5 = 5, and 0 - 1 = -1 for product 2, which had no row.
        InsertarAjuste(2)
        Insertar("PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD)", 1, 1, 10)
        Insertar("PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD)", 1, 2, 10)

        Assert.True(ajustes.Modificar(1, 1, 7, 1, 2, 1, "0001", "15/12/2026", "1", "1", 1, 2, "10", Lineas({1, "5", "1", "1"}, {2, "1", "1", "1"}), "15/12/2027"))

        Assert.Equal(14D, Stock(1, 1))
        Assert.Equal(5D, Stock(1, 2))
        Assert.Equal(-1D, Stock(2, 2))
        Assert.Equal(2, CInt(Sql("SELECT TIPOAJUSTE FROM AJUSTE WHERE CODAJUSTE = 1")))
    End Sub

    <Fact>
    Sub Modificar_ShowsTheErrorAndRollsBackWithNoLinesOrAnAmountThatIsNoNumber()
        InsertarAjuste(1)
        Insertar("PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD)", 1, 1, 10)
        Dim cajas = 0
        ' Modificar reports a failure in a message box that blocks this thread; the WinForms timer
        ' still ticks inside the box's message loop, closes the first open form and counts it, so
        ' each failing call returns instead of waiting.
        Using reloj As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       If Windows.Forms.Application.OpenForms.Count = 0 Then Return
                                       Windows.Forms.Application.OpenForms(0).Close()
                                       cajas += 1
                                   End Sub
            reloj.Start()
            ' One call has no lines, the other a quantity "uno" that is no number; each must give
            ' False and show exactly one box, hence cajas = 2.
            Assert.False(ajustes.Modificar(1, 1, 7, 1, 1, 1, "0002", "15/12/2026", "1", "1", 1, 2, "10", Lineas(), "15/12/2027"))
            Assert.False(ajustes.Modificar(1, 1, 7, 1, 1, 1, "0002", "15/12/2026", "1", "1", 1, 2, "10", Lineas({1, "uno", "1", "1"}), "15/12/2027"))
        End Using

        Assert.Equal(2, cajas)
        ' Unchanged stock, line and number show that both failures rolled back all their writes.
        Assert.Equal(10D, Stock(1, 1))
        Assert.Equal(4D, CDec(Sql("SELECT CANTIDADAJUSTE FROM AJUSTEDETALLE WHERE CODAJUSTE = 1")))
        Assert.Equal("0001", Sql("SELECT NUMAJUSTE FROM AJUSTE WHERE CODAJUSTE = 1"))
    End Sub

    <Fact>
    Sub DsRecorrerCodigo_GivesTheCodesOfTheCompany()
        Insertar("AJUSTE (CODAJUSTE, CODEMPRESA)", 1, 1)
        Insertar("AJUSTE (CODAJUSTE, CODEMPRESA)", 2, 1)
        Insertar("AJUSTE (CODAJUSTE, CODEMPRESA)", 3, 2)

        Dim codigos = ajustes.DsRecorrerCodigo(1)

        Assert.Equal("CODIGO", codigos.TableName)
        Assert.Equal({"1", "2"}, Columna(codigos, "CODAJUSTE"))
    End Sub

    <Fact>
    Sub DsRecorrerDescripcion_GivesTheHeaderWithItsLookupsAndLeavesOutOneWithoutConcept()
        InsertarAjuste(1)
        ' Adjustment 2 points to concept 9, which has no CONCEPTO row, so it gets no header row at
        ' all.
        Insertar("AJUSTE (CODAJUSTE, CODEMPRESA, CODMONEDA, CODSUCURSAL, CODCONCEPTO, CODCOMPROBANTE)", 2, 1, 1, 1, 9, 1)
        ' The trailing space of "DOLARES " checks that descriptions come back trimmed.
        Insertar("MONEDA", 1, 1, "U$S", "DOLARES ")
        Insertar("SUCURSAL", 1, "1", "CENTRAL")
        Insertar("TIPOCOMPROBANTE", 1, "AJ", "AJUSTE")
        Insertar("CONCEPTO", 1, "1", "ROTURA")

        Dim cabecera = ajustes.DsRecorrerDescripcion(1, 1).Rows(0)
        Assert.Equal("01/12/2026", cabecera("FECHAAJUSTE"))
        Assert.Equal("31/01/2027", cabecera("FECHAVENCIMIENTO"))
        Assert.Equal("DOLARES", cabecera("DESMONEDA"))
        Assert.Equal("CENTRAL", cabecera("DESSUCURSAL"))
        Assert.Equal("AJUSTE", cabecera("DESCOMPROBANTE"))
        Assert.Equal("ROTURA", cabecera("DESCONCEPTO"))

        Assert.Equal(0, ajustes.DsRecorrerDescripcion(2, 1).Rows.Count)
    End Sub

    <Fact>
    Sub drDetalle_ReadsTheLinesWithZeroAndEmptyForMissingCostExpiryAndLot()
        ' The barcode's trailing space checks trimming; the detail row has no average cost, expiry
        ' or lot, which must come back as 0 and empty text.
        Insertar("PRODUCTOS (CODPRODUCTO, DESPRODUCTO, CODIGOBARRA, CODIVA)", 1, "TELEFONO", "7790001 ", 2)
        Insertar("AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOULTIMO)", 5, 1, 3, 20)

        Using detalle = ajustes.drDetalle(5)
            Assert.True(detalle.Read())
            Assert.Equal("7790001", detalle("CODIGOBARRA"))
            Assert.Equal("TELEFONO", detalle("DESPRODUCTO"))
            Assert.Equal(3D, CDec(detalle("CANTIDADAJUSTE")))
            Assert.Equal(2D, CDec(detalle("CODIVA")))
            Assert.Equal(0D, CDec(detalle("COSTOPROMEDIO")))
            Assert.Equal("", detalle("FECHAVCTO"))
            Assert.Equal("", detalle("LOTE"))
            Assert.False(detalle.Read())
        End Using
    End Sub

    <Fact>
    Sub Productos_Datos_GivesTheLookupsAndThePriceOrZero()
        ' The product has no line, so DESLINEA must come back as empty text, and "TELEFONO " comes
        ' back trimmed.
        Insertar("PRODUCTOS (CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODFAMILIA, CODIVA)", 1, 1, "TELEFONO ", 4, 5)
        Insertar("FAMILIA", 4, 1, "F4", "CELULARES")
        Insertar("IVA", 5, 1, "B", "TASA BASICA", 22, 1.22D)
        Insertar("PRECIO", 1, 1, 1, 1, 1, 150)

        Dim producto = ajustes.Productos_Datos(1, 1, 1, 1, 1).Rows(0)
        Assert.Equal("TELEFONO", producto("DESPRODUCTO"))
        Assert.Equal("CELULARES", producto("DESFAMILIA"))
        Assert.Equal("", producto("DESLINEA"))
        Assert.Equal(1.22D, CDec(producto("COHEFICIENTEIVA")))
        Assert.Equal(150D, CDec(producto("PRECIOVENTA")))

        ' With 2 as the fourth argument no PRECIO row matches, and the price comes back as 0.
        Assert.Equal(0D, CDec(ajustes.Productos_Datos(1, 1, 1, 2, 1).Rows(0)("PRECIOVENTA")))
    End Sub

    <Fact>
    Sub Producto_Sucursal_ReadsTheStockOfThatBranchOnly()
        Insertar("PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD)", 1, 1, 7)

        Using stock = ajustes.Producto_Sucursal(1, 1)
            Assert.True(stock.Read())
            Assert.Equal(7D, CDec(stock("CANTIDAD")))
        End Using
        Using stock = ajustes.Producto_Sucursal(1, 2)
            Assert.False(stock.Read())
        End Using
    End Sub

    ''' <summary>
    ''' Items 1 and 2 recorded against adjustment 1, item 3 against adjustment 2: the call gives 1
    ''' and 2 with CANTIDAD 1.
    ''' </summary>
    Shared Sub ComprobarItems(stock As String, prefijo As String, cargar As Func(Of Long, DataTable), nombre As String)
        ' The stock argument may carry a column list, as "TPYSTOCK (CODTPY, NUMPTY)" does; each
        ' item there gets the number prefijo & item, so for "ESN" the expected values are ESN1 and
        ' ESN2, while ESN3 hangs on adjustment 2.
        Insertar("AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO)", 1, 1)
        Insertar("AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO)", 2, 1)
        For Each item In {1, 2, 3}
            Insertar("AJUSTESUBDETALLE", If(item = 3, 2, 1), 1, item, item, item)
            Insertar(stock, item, prefijo & item)
        Next

        Dim items = cargar(1)

        Assert.Equal({prefijo & 1, prefijo & 2}, Columna(items, nombre))
        Assert.Equal({"1", "1"}, Columna(items, "CANTIDAD"))
    End Sub

    <Fact>
    Sub CargarDsn_GivesTheSerialUnitsOfTheAdjustment()
        ComprobarItems("EQUIPOSSTOCK", "ESN", AddressOf ajustes.CargarDsn, "ESN")
    End Sub

    <Fact>
    Sub CargarSimCard_GivesTheSimCardsOfTheAdjustment()
        ComprobarItems("SIMCCARDSTOCK", "SIM", AddressOf ajustes.CargarSimCard, "NUMSIMCARD")
    End Sub

    <Fact>
    Sub CargarTpy_GivesTheCardsOfTheAdjustment()
        ComprobarItems("TPYSTOCK (CODTPY, NUMPTY)", "TPY", AddressOf ajustes.CargarTpy, "NUMTPY")
    End Sub

    <Fact>
    Sub CargarRangosGenerados_GivesTheRangesWithNumberAndBarcode()
        InsertarAjuste(1)
        Insertar("PRODUCTOS (CODPRODUCTO, CODIGOBARRA)", 1, "7790001")
        ' The second range belongs to adjustment 2, so Single also checks that it is left out.
        Insertar("AJUSTEDETALLERANGOS", 1, 1, "1000", "1099", 100)
        Insertar("AJUSTEDETALLERANGOS", 2, 1, "2000", "2099", 100)

        Dim rango = ajustes.CargarRangosGenerados(1).Rows.Cast(Of DataRow)().Single()

        Assert.Equal("0001", rango("NUMAJUSTE"))
        Assert.Equal("7790001", rango("CODIGOBARRA"))
        Assert.Equal("1000", rango("RANGO1"))
        Assert.Equal("1099", rango("RANGO2"))
        Assert.Equal(100D, CDec(rango("CANTIDAD")))
    End Sub

    <Fact>
    Sub CargarTarjetasValidadas_CountsOnlyFreeCardsOfTheProductAndBranchInTheRange()
        ' CODTPY, NUMPTY, CODPRODUCTO, CODSUCURSAL, ESTADO: two count; one is used, one of another
        ' product, one of another branch, one out of the range.
        For Each tarjeta In {New Object() {1, "1001", 1, 1, 0}, New Object() {2, "1002", 1, 1, 0}, New Object() {3, "1003", 1, 1, 1},
                                   New Object() {4, "1004", 2, 1, 0}, New Object() {5, "1005", 1, 2, 0}, New Object() {6, "1010", 1, 1, 0}}
            Insertar("TPYSTOCK", tarjeta)
        Next

        Using cuenta = ajustes.CargarTarjetasValidadas(1, "1001", "1009", 1)
            Assert.True(cuenta.Read())
            Assert.Equal(2, CInt(cuenta("CANTIDAD")))
        End Using
    End Sub
End Class
