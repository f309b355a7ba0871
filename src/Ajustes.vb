' Reads and edits stock adjustments in a SQL Server database: an adjustment header in AJUSTE, its
' product lines in AJUSTEDETALLE, and the stock each line moves in PRODUCTOSUCURSAL. Modificar
' rewrites an adjustment inside one transaction. It first undoes the stored lines' stock effect,
' then replaces the header and lines and applies the new quantities per product and branch. The
' other methods are lookups that fill DataTables or return open readers for the header, lines,
' product data, branch stock, and the serial items and ranges attached to an adjustment. Every
' method except CargarTarjetasValidadas works through the one connection and command held by the
' instance, and all of them write the shared sql field, so calls must not overlap. A reader
' returned on the shared connection keeps it busy until its caller closes it.
Imports Funcion
Imports BD
Imports System.Data.SqlClient
Imports System.Management
Imports System.Globalization

Public Class Ajustes

    Dim objFuncion As New Funcion.Funcion
    Dim objAuditoria As New SentAuditoria.Auditoria
    Dim ser As New BD.ABD
    ''' <summary>
    ''' Connection and command reused by every method but CargarTarjetasValidadas. Each method
    ''' re-points cmd at this connection and overwrites its text, so parameters left by one call
    ''' must be cleared before the next adds its own.
    ''' </summary>
    Dim sqlc As New SqlClient.SqlConnection
    Dim cmd As New SqlClient.SqlCommand
    Dim myTrans As SqlClient.SqlTransaction
    Dim sql As String
    ''' <summary>
    ''' Result tables kept on the instance: DsRecorrerCodigo and DsRecorrerDescripcion clear and
    ''' refill the same object on each call, so a table returned earlier changes under its holder
    ''' when the method runs again.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dtDepartamento As New DataTable("DEPARTAMENTO")
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Scratch strings Modificar reuses for each detail row while converting quantities and costs
    ''' to number text with a point as decimal separator.
    ''' </summary>
    Dim cantidad As String
    Dim costopromedio As String
    Dim costo As String

    Private Shared Function GetMacAddress() As String
        Dim sQuery As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"
        Dim oManagementObjectSearcher As System.Management.ManagementObjectSearcher = New ManagementObjectSearcher(sQuery)
        Dim oCollection As System.Management.ManagementObjectCollection = oManagementObjectSearcher.Get
        Dim oEnum As System.Management.ManagementObjectCollection.ManagementObjectEnumerator = oCollection.GetEnumerator()
        Dim oManagementObject As System.Management.ManagementObject
        Dim sMacAddress As String
        While oEnum.MoveNext
            oManagementObject = CType(oEnum.Current, ManagementObject)
            sMacAddress = oManagementObject("MacAddress")
            If Not sMacAddress Is Nothing Then
                Return sMacAddress
            End If
        End While
        Return ""
    End Function
    ''' <summary>
    ''' Parses text already rewritten to use a point as decimal separator; NumberStyles.Number under
    ''' the invariant culture also accepts a sign, surrounding blanks and commas as group
    ''' separators. Empty or non-numeric text throws FormatException, which inside Modificar rolls
    ''' the whole edit back.
    ''' </summary>
    Private Shared Function ValorDecimal(ByVal valor As String) As Decimal
        Return Decimal.Parse(valor, NumberStyles.Number, CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Rewrites adjustment cod_Ajuste with a new header and the lines in detalles, whose rows need
    ''' Cantidad, costopromedio, Costo and Codproducto values, the numeric ones written with a point
    ''' for thousands and a comma for decimals. Returns True after commit; on any error it shows the
    ''' message, rolls back everything done so far and returns False.
    ''' </summary>
    Public Function Modificar(ByVal cod_Ajuste As Int64, ByVal codigo_moneda As Int64, ByVal codigo_usuario As Int64, ByVal codigo_empresa As Int64, ByVal codigo_sucursal As Int64, ByVal codigo_comprobante As Int64, ByVal numero_AJUSTE As String, ByVal fecha_AJUSTE As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal codconcepto As Int64, ByVal tipoAJUSTE As Integer, ByVal totalcosto As String, ByVal detalles As DataTable, ByVal fecha_Vencimiento As String) As Boolean
        ser.Abrir(sqlc)
        ' The name given here is the one passed to Rollback in the Catch block, so both refer to
        ' this transaction.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarAjuste")
        cmd.Connection = sqlc
        ' SqlClient rejects a command on a connection with a pending local transaction unless the
        ' command carries that transaction, so every statement below runs through this same cmd.
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' Reverses the stock effect of the detail lines still stored, before they are deleted.
            ' Type 1 is subtracted here because the apply loop below adds type 1, so the old
            ' effect cancels. The cursor reads TIPOAJUSTE from the header before the UPDATE below
            ' changes it, so this step must stay first. The cursor also reads the branch stored on
            ' the header, so an edit that moves the adjustment reverses it where it was applied.
            sql = "DECLARE @CODAJUSTE NUMERIC(18) DECLARE @CODPRODUCTO NUMERIC(18) DECLARE @CODSUCURSAL NUMERIC(18) DECLARE @CANTIDAD NUMERIC(18,5) DECLARE @TIPOAJUSTE INTEGER " & _
                    "SET @CODAJUSTE = " & cod_Ajuste & " " & _
                    "DECLARE CURSOR_DETALLE CURSOR FOR SELECT AD.CODPRODUCTO,AD.CANTIDADAJUSTE,A.TIPOAJUSTE,A.CODSUCURSAL FROM AJUSTEDETALLE AD, AJUSTE A WHERE AD.CODAJUSTE = @CODAJUSTE AND AD.CODAJUSTE = A.CODAJUSTE " & _
                    "OPEN CURSOR_DETALLE FETCH NEXT FROM CURSOR_DETALLE INTO @CODPRODUCTO,@CANTIDAD,@TIPOAJUSTE,@CODSUCURSAL " & _
                    "WHILE @@FETCH_STATUS = 0 BEGIN " & _
                    "        IF @TIPOAJUSTE = 1 " & vbTab & vbTab & "BEGIN " & vbTab & vbTab & vbTab & "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD " & vbTab & vbTab & vbTab & "WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL        END " & vbTab & "ELSE " & _
                    vbTab & vbTab & "BEGIN " & vbTab & vbTab & vbTab & "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD " & vbTab & vbTab & vbTab & "WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL" & vbTab & vbTab & _
                    "        END " & vbTab & "FETCH NEXT FROM CURSOR_DETALLE INTO @CODPRODUCTO,@CANTIDAD,@TIPOAJUSTE,@CODSUCURSAL " & _
                    "END " & _
                    "DEALLOCATE CURSOR_DETALLE "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' Runs only after the reversal, which reads these rows; removing them first would
            ' leave the old stock effect in place.
            sql = "DELETE FROM AJUSTEDETALLE WHERE CODAJUSTE = " & cod_Ajuste & ""

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' Numeric codes go into the text directly, while the free-text values go in as
            ' parameters. FECGRA is reset to the server's current time on every edit.
            sql = "UPDATE AJUSTE" & _
            " SET CODMONEDA = " & codigo_moneda & _
            ", CODUSUARIO = " & codigo_usuario & _
            ", CODSUCURSAL = " & codigo_sucursal & _
            ", CODCONCEPTO = " & codconcepto & _
            ", CODCOMPROBANTE = " & codigo_comprobante & _
            ", NUMAJUSTE = @NUMAJUSTE" & _
            ", FECHAAJUSTE = @FECHAAJUSTE" & _
            ", TIPOAJUSTE = " & tipoAJUSTE & _
            ", COTIZACION1 = @COTIZACION1" & _
            ", COTIZACION2 = @COTIZACION2" & _
            ", TOTALCOSTOAJUSTE = @TOTALCOSTOAJUSTE" & _
            ", FECGRA = GETDATE(), FECHAVENCIMIENTO = @FECHAVENCIMIENTO " & _
            "WHERE CODAJUSTE = " & cod_Ajuste & ""

            ' The shared command may still hold parameters from an earlier call; clearing keeps
            ' them from clashing with the names added here.
            cmd.Parameters.Clear()
            ' If(x, "") swaps Nothing for an empty string, because a parameter whose value is
            ' Nothing is not sent and the statement would then fail for a missing parameter.
            cmd.Parameters.AddWithValue("@NUMAJUSTE", If(numero_AJUSTE, ""))
            cmd.Parameters.AddWithValue("@FECHAAJUSTE", If(fecha_AJUSTE, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            cmd.Parameters.AddWithValue("@TOTALCOSTOAJUSTE", If(totalcosto, ""))
            cmd.Parameters.AddWithValue("@FECHAVENCIMIENTO", If(fecha_Vencimiento, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' Cleared again so the insert loop, which adds parameters across all rows, starts from
            ' an empty collection.
            cmd.Parameters.Clear()

            sql = ""
            ' Builds one batch of INSERTs, one per row, run by a single call. Each row's
            ' parameters carry the row index as a suffix, so row 0 binds @CODPRODUCTO0 and
            ' @CANTIDADAJUSTE0 and row 1 binds @CODPRODUCTO1, keeping every name in the batch
            ' distinct.
            For i As Integer = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(i).Item("Cantidad")
                ' Removes the thousands points, then turns the decimal comma into a point:
                ' "1.234,50" becomes "1234,50" and then "1234.50", which ValorDecimal reads as
                ' 1234.5. The order matters; swapping the two calls would delete the decimal point
                ' just created.
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                costopromedio = detalles.Rows(i).Item("costopromedio")
                costopromedio = costopromedio.Replace(".", "")
                costopromedio = costopromedio.Replace(",", ".")

                costo = detalles.Rows(i).Item("Costo")
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")

                sql = sql & "INSERT INTO AJUSTEDETALLE(CODPRODUCTO, CODAJUSTE, CANTIDADAJUSTE, " & _
                "COSTOPROMEDIO, COSTOULTIMO) " & _
                "VALUES (@CODPRODUCTO" & i & ", " & cod_Ajuste & ", @CANTIDADAJUSTE" & i & ", @COSTOPROMEDIO" & i & ", " & _
                "@COSTOULTIMO" & i & ") " & vbNewLine
                cmd.Parameters.AddWithValue("@CODPRODUCTO" & i, detalles.Rows(i).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@CANTIDADAJUSTE" & i, ValorDecimal(cantidad))
                cmd.Parameters.AddWithValue("@COSTOPROMEDIO" & i, ValorDecimal(costopromedio))
                cmd.Parameters.AddWithValue("@COSTOULTIMO" & i, ValorDecimal(costo))
            Next i

            ' With no detail rows the text stays empty, and SqlCommand refuses an empty
            ' CommandText, so the edit then rolls back and returns False.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' Applies each new line to the stock of codigo_sucursal, the branch now stored on the
            ' header, one statement per row.
            For i As Int64 = 0 To detalles.Rows.Count - 1

                cantidad = detalles.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                sql = ""
                ' Creates the branch stock row when it is missing, starting at the signed
                ' quantity, or else adds to or subtracts from it. Type 1 adds and any other type
                ' subtracts: with 10 in stock and a quantity of 4, type 1 leaves 14 and type 2
                ' leaves 6; with no row, type 1 inserts 4 and type 2 inserts -4. This mirrors the
                ' reversal at the top, so saving an unchanged adjustment leaves stock as it was
                ' (14 - 4 + 4 = 14).
                sql = "DECLARE @CODPRODUCTO NUMERIC(18) DECLARE @CODSUCURSAL NUMERIC(18) DECLARE @TIPOAJUSTE INTEGER SET @TIPOAJUSTE = " & tipoAJUSTE & " " & _
                        "SET @CODPRODUCTO = @PRODUCTO " & _
                        "SET @CODSUCURSAL = " & codigo_sucursal & " " & _
                        "IF NOT EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL " & _
                        "WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL ) " & _
                        "BEGIN " & _
                        "     IF @TIPOAJUSTE = 1 " & _
                        "         BEGIN " & _
                        "             INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, ULTIMOINVENTARIO,FECGRA )" & _
                        "             VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDAD,0,'01/01/1900',GETDATE() ) " & _
                        "         END " & _
                        "     ELSE " & _
                        "         BEGIN " & _
                        "             INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, ULTIMOINVENTARIO,FECGRA )" & _
                        "             VALUES(@CODPRODUCTO,@CODSUCURSAL,-@CANTIDAD,0,'01/01/1900',GETDATE() ) " & _
                        "         END " & _
                        "END " & _
                        "ELSE " & _
                        "BEGIN " & _
                        "     IF @TIPOAJUSTE = 1 " & _
                        "         BEGIN " & _
                        "             UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD " & _
                        "             WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & _
                        "         END " & _
                        "     ELSE " & _
                        "         BEGIN " & _
                        "              UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD " & _
                        "              WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & _
                        "         END " & _
                        "END "

                ' Cleared before and after each row, because every row reuses the names @PRODUCTO
                ' and @CANTIDAD, and adding them again without clearing would leave duplicate
                ' names in the collection.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@PRODUCTO", detalles.Rows(i).Item("CODPRODUCTO"))
                cmd.Parameters.AddWithValue("@CANTIDAD", ValorDecimal(cantidad))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next i

            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' Shows the full exception text to the user before rolling back.
            MsgBox(ex.ToString)
            Try
                ' The rollback sits in its own Try, so a failure there is also shown and the
                ' method still returns False.
                myTrans.Rollback("ModificarAjuste")
            Catch ex2 As Exception
                MsgBox(ex2.ToString)
            End Try
            Return False
        Finally
            ' Runs on success and failure alike, so the connection is released whichever path
            ' returned.
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Lists the codes of every adjustment of the company. On an error the message is shown and the
    ''' cleared table comes back with no rows.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Int64) As DataTable
        ser.Abrir(sqlc)

        dtCodigo.Rows.Clear()

        sql = ""
        sql = "SELECT CODAJUSTE FROM AJUSTE WHERE CODEMPRESA = " & codigo_empresa & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            ' Fill keeps the columns created by earlier calls and only adds the fetched rows,
            ' since the old rows were cleared above.
            da.Fill(dtCodigo)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function
    ''' <summary>
    ''' Returns the header of one adjustment with the codes and trimmed descriptions of its
    ''' currency, branch, voucher type and concept. The joins are inner, so the result is empty when
    ''' the adjustment belongs to another company or any of those references has no matching row.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Int64, ByVal codigo_empresa As Int64) As DataTable

        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)

        sql = ""
        ' Style 103 turns FECHAAJUSTE, FECHAVENCIMIENTO and FECGRA into dd/mm/yyyy text, so
        ' callers receive strings rather than dates.
        sql = "SELECT V.CODAJUSTE, V.CODMONEDA, V.CODCOMPROBANTE, V.CODSUCURSAL, CONVERT(VARCHAR(10), V.FECHAAJUSTE, 103) " & _
               "AS FECHAAJUSTE, CONVERT(VARCHAR(10), V.FECHAVENCIMIENTO, 103) AS FECHAVENCIMIENTO, V.COTIZACION1, V.COTIZACION2, V.NUMAJUSTE, " & _
               "CONVERT(VARCHAR(10), V.FECGRA, 103) AS FECGRA, V.TIPOAJUSTE, V.CODCONCEPTO, RTRIM(C.NUMCONCEPTO) AS NUMCONCEPTO, RTRIM(C.DESCONCEPTO) AS DESCONCEPTO, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
               "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, V.TOTALCOSTOAJUSTE FROM AJUSTE V, MONEDA M, SUCURSAL S, TIPOCOMPROBANTE TC, CONCEPTO C WHERE(V.CODAJUSTE = " & codigo_de_busqueda & " AND V.CODEMPRESA = " & _
               codigo_empresa & ") AND V.CODMONEDA = M.CODMONEDA AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE AND V.CODSUCURSAL = S.CODSUCURSAL AND V.CODCONCEPTO = C.CODCONCEPTO "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function
    ''' <summary>
    ''' Returns an open reader over the lines of one adjustment joined to their products. A null
    ''' average cost comes back as 0, a null lot or description as empty text, and the expiry date
    ''' as dd/mm/yyyy text or empty. The reader holds the shared connection, is also kept in the dr
    ''' field, and must be closed by the caller; lines whose product is absent from PRODUCTOS are
    ''' dropped by the join.
    ''' </summary>
    Public Function drDetalle(ByVal codigo_AJUSTE As Int64) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)

        sql = ""
        sql = "SELECT V.CODAJUSTE, V.CODPRODUCTO, V.CANTIDADAJUSTE, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, V.COSTOULTIMO, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " & _
              "ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, P.CODIVA,P.CODLINEA AS CODLINEA, ISNULL(CONVERT(VARCHAR(10),V.FECHAVCTO,103),'') AS FECHAVCTO, ISNULL(V.LOTE,'') AS LOTE " & _
              "FROM AJUSTEDETALLE V, PRODUCTOS P WHERE V.CODAJUSTE = " & codigo_AJUSTE & " AND V.CODPRODUCTO = P.CODPRODUCTO"
        cmd.Connection = sqlc
        cmd.CommandText = sql
        dr = cmd.ExecuteReader
        Return dr
    End Function
    ''' <summary>
    ''' Returns one row, or none, with a product's own columns plus codes and descriptions from its
    ''' lookup tables for the company, and its sale price for the branch, client type and currency.
    ''' A new table is built on each call, so earlier results are untouched; on an error the message
    ''' is shown and the empty table is returned.
    ''' </summary>
    Public Function Productos_Datos(ByVal codigo_de_producto As Int64, ByVal codigo_empresa As Int64, ByVal codigo_sucursal As Int64, ByVal codigo_tipocli As Int64, ByVal codigo_moneda As Int64) As DataTable
        ser.Abrir(sqlc)
        Dim tabla As New DataTable

        sql = ""
        ' Each lookup is a scalar subquery filtered by company and wrapped in ISNULL, so a missing
        ' lookup row yields empty text or 0 instead of null. A subquery that finds more than one
        ' row makes the whole query fail. The price is 0 when no PRECIO row matches all four keys.
        sql = "DECLARE @EMPRE NUMERIC(9), @SUCU NUMERIC(9), @TIPOCLI NUMERIC(9), @MONEDAVENTA NUMERIC(9) " & vbNewLine &
        "SET @EMPRE = " & codigo_empresa & " SET @SUCU = " & codigo_sucursal & " " & vbNewLine &
        "SET @TIPOCLI = " & codigo_tipocli & " SET @MONEDAVENTA = " & codigo_moneda & " " & vbNewLine &
        "SELECT P.CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, P.CODFAMILIA, P.CODLINEA, P.CODRUBRO, " & vbNewLine &
        "P.CODIVA, P.CODMEDIDA, P.CODMONEDA, P.CODESTADOPRODUCTO, ISNULL(P.CUENTAMERCADERIA,0)AS CODCUENTAMERCADERIA , " & vbNewLine &
        "ISNULL(P.CUENTAVENTA,0) AS CODCUENTAVENTA, ISNULL(P.CUENTACOSTO,0) AS CODCUENTACOSTO, " & vbNewLine &
        "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, P.COSTOANTERIOR, ISNULL(P.STOCKMINIMO,0) AS STOCKMINIMO, " & vbNewLine &
        "ISNULL(P.STOCKMAXIMO,0) AS STOCKMAXIMO , P.FECHAINGRESO, ISNULL(RTRIM(P.CODIGOORIGINAL),'') AS CODIGOORIGINAL, " & vbNewLine &
        "ISNULL(P.PORCENCOMI,0) AS PORCENCOMI,P.ULTIMOCOSTO, ISNULL(P.COSTOPP,0) AS COSTOPP,  " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(F.NUMFAMILIA) AS NUMFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFAMILIA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(F.DESFAMILIA) AS DESFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFAMILIA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(L.NUMLINEA) AS NUMLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMLINEA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(L.DESLINEA) AS DESLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESLINEA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(R.NUMRUBRO) AS NUMRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMRUBRO, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(R.DESRUBRO) AS DESRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESRUBRO, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(I.NUMIVA) AS NUMIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMIVA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(I.DESIVA) AS DESIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESIVA, " & vbNewLine &
        "ISNULL((SELECT ISNULL(I.PORCENTAJEIVA,0) AS PORCENTAJEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS PORCENTAJEIVA, " & vbNewLine &
        "ISNULL((SELECT ISNULL(I.COHEFICIENTE,0) AS COHEFICIENTEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS COHEFICIENTEIVA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(U.NUMMEDIDA) AS NUMMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMEDIDA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(U.DESMEDIDA) AS DESMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMEDIDA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMESTADOPRODUCTO, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(E.DESESTADOPRODUCTO) AS DESESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESESTADOPRODUCTO, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMDESCUENTO, " & vbNewLine &
        "ISNULL((SELECT ISNULL(D.PORCENTAJEDESCUENTO,0) AS PORCENTAJEDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE),0) AS PORCENTAJEDESCUENTO, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAMER, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAMER, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAVTA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAVTA, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTACOSTO, " & vbNewLine &
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTACOSTO, " & vbNewLine &
        "ISNULL((SELECT ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA FROM PRECIO PR WHERE P.CODPRODUCTO = PR.CODPRODUCTO AND PR.CODEMPRESA = @EMPRE " & vbNewLine &
        "AND PR.CODSUCURSAL = @SUCU AND PR.CODTIPOCLIENTE = @TIPOCLI AND PR.CODMONEDA = @MONEDAVENTA),0) AS PRECIOVENTA " & vbNewLine &
        "FROM PRODUCTOS AS P WHERE P.CODPRODUCTO = " & codigo_de_producto & " AND P.CODEMPRESA = " & codigo_empresa & ""


        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
        Return tabla
    End Function
    ''' <summary>
    ''' Returns an open reader over the branch stock row. No row means the product has no stock
    ''' record in that branch yet. The caller closes the reader and connection. On an error it is
    ''' shown and Nothing is returned.
    ''' </summary>
    Public Function Producto_Sucursal(ByVal codigo_de_producto As Int64, ByVal codigo_sucursal As Int64) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)

        sql = ""
        sql = "SELECT PS.CANTIDAD FROM PRODUCTOSUCURSAL PS WHERE PS.CODPRODUCTO = " & codigo_de_producto & " AND PS.CODSUCURSAL = " & codigo_sucursal & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Lists the equipment identifiers attached to the adjustment's lines, each with a quantity of
    ''' 1, matching sub-detail rows to lines by both adjustment and product. On an error the message
    ''' is shown and an empty table is returned.
    ''' </summary>
    Public Function CargarDsn(ByVal codajuste As Int64) As DataTable
        Dim tabla As New DataTable("detEsn")
        tabla.Rows.Clear()

        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try

            sql = ""
            sql = "SELECT E.ESN AS ESN, 1 AS CANTIDAD " & _
            "FROM AJUSTEDETALLE TD,AJUSTESUBDETALLE TDD ,EQUIPOSSTOCK E " & _
            "WHERE TD.CODAJUSTE = TDD.CODAJUSTE AND " & _
            "TD.CODPRODUCTO = TDD.CODPRODUCTO AND " & _
            "TDD.CODEQUIPO = E.CODEQUIPO AND " & _
            "TD.CODAJUSTE = " & codajuste & " "

            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return tabla
    End Function
    ''' <summary>
    ''' Same shape as CargarDsn for SIM cards: one row per attached card with a fixed quantity of 1.
    ''' </summary>
    Public Function CargarSimCard(ByVal codajuste As Int64) As DataTable
        Dim tabla As New DataTable("SimCard")
        tabla.Rows.Clear()

        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            sql = "SELECT S.NUMSINCARD AS NUMSIMCARD, 1 AS CANTIDAD " & _
            "FROM AJUSTEDETALLE TD,AJUSTESUBDETALLE TDD ,SIMCCARDSTOCK S " & _
            "WHERE TD.CODAJUSTE = TDD.CODAJUSTE AND " & _
            "TD.CODPRODUCTO = TDD.CODPRODUCTO AND " & _
            "TDD.CODSIMCARD = S.CODSIMCARD AND " & _
            "TD.CODAJUSTE = " & codajuste & " "

            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return tabla
    End Function


    ''' <summary>
    ''' Same shape again for TPY stock items, returned in a column aliased NUMTPY from the NUMPTY
    ''' field.
    ''' </summary>
    Public Function CargarTpy(ByVal codajuste As Int64) As DataTable
        Dim tabla As New DataTable("Tarjetas")
        tabla.Rows.Clear()

        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            sql = "SELECT T.NUMPTY AS NUMTPY, 1 AS CANTIDAD " & _
            "FROM AJUSTEDETALLE TD,AJUSTESUBDETALLE TDD ,TPYSTOCK T " & _
            "WHERE TD.CODAJUSTE = TDD.CODAJUSTE AND " & _
            "TD.CODPRODUCTO = TDD.CODPRODUCTO AND " & _
            "TDD.CODTPY = T.CODTPY AND " & _
            "TD.CODAJUSTE = " & codajuste & " "

            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return tabla
    End Function
    ''' <summary>
    ''' Returns the ranges recorded per product line, with the adjustment number and product barcode
    ''' repeated on each row; a line with no range rows contributes nothing.
    ''' </summary>
    Public Function CargarRangosGenerados(ByVal codigo As Int64) As DataTable

        Dim Tabla As New DataTable("Rangos")
        Tabla.Rows.Clear()

        ser.Abrir(sqlc)
        cmd.Connection = sqlc

        Try
            sql = ""
            sql = "SELECT C.NUMAJUSTE AS NUMAJUSTE, P.CODIGOBARRA AS CODIGOBARRA, CDD.RANGO1 AS RANGO1, CDD.RANGO2 AS RANGO2, CDD.CANTIDAD AS CANTIDAD " & _
                  "FROM AJUSTE C, AJUSTEDETALLE CD,PRODUCTOS P, AJUSTEDETALLERANGOS CDD " & _
                  "WHERE C.CODAJUSTE = CD.CODAJUSTE And CD.CODPRODUCTO = P.CODPRODUCTO AND CD.CODPRODUCTO = CDD.CODPRODUCTO  " & _
                  "AND CD.CODAJUSTE = CDD.CODAJUSTE AND C.CODAJUSTE = " & codigo & " "

            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(Tabla)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return Tabla
    End Function

    Public Function CargarTarjetasValidadas(ByVal codproducto As Int64, ByVal NumTpyDesde As String, ByVal NumTpyHasta As String, ByVal sucursal As Int64) As SqlClient.SqlDataReader
        ' Uses its own connection and command, so the shared fields stay free while this reader is
        ' open. The connection is left open for the caller to close with the reader; on an error it
        ' is closed and Nothing is returned.
        Dim cone As New SqlClient.SqlConnection
        ser.Abrir(cone)
        Dim com As New SqlClient.SqlCommand
        com.Connection = cone
        Try
            sql = ""
            ' COUNT always yields exactly one row, so the reader holds a single CANTIDAD value,
            ' which is 0 when nothing matches. Only items of the given product and branch with
            ' ESTADO 0 are counted, and BETWEEN includes both bounds.
            sql = "SELECT COUNT(CODTPY) AS CANTIDAD " & _
            "FROM TPYSTOCK " & _
            "WHERE NUMPTY BETWEEN @NUMTPYDESDE AND @NUMTPYHASTA AND CODPRODUCTO =" & codproducto & " AND CODSUCURSAL = " & sucursal & " AND " & _
            "ESTADO = 0 "
            com.Parameters.AddWithValue("@NUMTPYDESDE", If(NumTpyDesde, ""))
            com.Parameters.AddWithValue("@NUMTPYHASTA", If(NumTpyHasta, ""))
            com.CommandText = sql
            ' The reader is also stored in the shared dr field, replacing any reader another
            ' method left there.
            dr = com.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Closing here releases the private connection, since no reader will be handed back
            ' for the caller to close it with.
            cone.Close()
            Return Nothing
        End Try
        Return dr
    End Function

End Class
