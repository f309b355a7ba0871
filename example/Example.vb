''' <summary>
''' Loads the schema and the sample rows of db/, rewrites adjustment 1 with two lines and prints
''' what the library reads back.
''' </summary>
Module Example

    Sub Main()
        Using conexion As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("Conexion").ConnectionString)
            conexion.Open()
            For Each archivo In {"schema.sql", "sample.sql"}
                ' Each script file runs whole as one command, read from the db folder beside the
                ' running program, schema.sql before sample.sql.
                Call New SqlCommand(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db", archivo)), conexion).ExecuteNonQuery()
            Next
        End Using

        Dim lineas As New DataTable
        For Each columna In {"Codproducto", "Cantidad", "costopromedio", "Costo"}
            lineas.Columns.Add(columna)
        Next
        ' Amounts go as text in the comma-decimal form that Modificar reads: "2,5" is two and a
        ' half and "1.000" is one thousand, as the tests show with "1.234,50" read back as 1234.5.
        lineas.Rows.Add(1, "2,5", "100", "110,75")
        lineas.Rows.Add(2, "1.000", "3", "3,5")
        Dim ajustes As New SentAjustes.Ajustes
        Console.WriteLine("Modificar: " & ajustes.Modificar(1, 1, 7, 1, 1, 1, "0001", "15/12/2026", "1", "1", 1, 1, "364.25", lineas, "15/12/2027"))

        For Each cabecera As DataRow In ajustes.DsRecorrerDescripcion(1, 1).Rows
            Console.WriteLine("Ajuste {0} del {1}: {2}, {3}, tipo {4}", cabecera("NUMAJUSTE"), cabecera("FECHAAJUSTE"), cabecera("DESCONCEPTO"), cabecera("DESSUCURSAL"), cabecera("TIPOAJUSTE"))
        Next
        ' drDetalle gives an open reader, and Using disposes it once its rows are read.
        Using detalle = ajustes.drDetalle(1)
            Do While detalle.Read()
                Console.WriteLine("  {0} {1}: {2} a {3}", detalle("CODIGOBARRA"), detalle("DESPRODUCTO"), detalle("CANTIDADAJUSTE"), detalle("COSTOULTIMO"))
            Loop
        End Using
        For Each producto In {1, 2}
            Using stock = ajustes.Producto_Sucursal(producto, 1)
                ' The result of Read is not looked at, so this needs a stock row for each product
                ' in branch 1.
                stock.Read()
                Console.WriteLine("Stock del producto {0} en la sucursal 1: {1}", producto, stock("CANTIDAD"))
            End Using
        Next
    End Sub

End Module
