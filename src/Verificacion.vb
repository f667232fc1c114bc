Option Explicit On 
Imports System.Data.SqlClient
Imports System.Data
''' <summary>
''' Recalculates product stock per branch from the movement tables. LeerMovimientos returns the rows
''' whose stored quantity disagrees with the recalculated balance, and VerificacionGeneral
''' overwrites the stored quantity inside a transaction. Each method sends one T-SQL batch that
''' loops over the selected branches with a cursor, so all the arithmetic runs on the server in a
''' single round trip. Both use the same per-movement subqueries, correlated on product and branch.
''' </summary>
Public Class Verificacion
    ''' <summary>
    ''' Holds the batch text. Both methods share it and rebuild it from scratch on each call, so
    ''' nothing from an earlier call remains in the text that is sent.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' Command reused by every VerificacionGeneral call. Its connection, transaction, text and
    ''' timeout are all assigned again on each call before it executes.
    ''' </summary>
    Dim cmd As SqlCommand
    ''' <summary>
    ''' Receives the reader built by LeerMovimientos, and the method returns this same reference. A
    ''' later call replaces what the field holds but leaves a reader already given to a caller
    ''' untouched.
    ''' </summary>
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim cnn2 As SqlConnection
    ''' <summary>
    ''' Used here only to open connections (Abrir) and close them (Cerrar). The constructor replaces
    ''' this initial instance with a new one.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim max As New Funcion.Funcion
    Dim sentFuncion As New Funcion.Funcion
    Dim sentFuncion2 As New Funcion.Cadenas
    Dim codA As Long
    Dim costo_promedio As Decimal
    Dim ds As DataSet
    ''' <summary>
    ''' Transaction of the latest VerificacionGeneral call. It is kept in a field so the Catch block
    ''' rolls back the same object the command was enlisted in.
    ''' </summary>
    Private myTrans As SqlTransaction
    ''' <summary>
    ''' Connection owned by the instance and reused by every VerificacionGeneral call. It is opened
    ''' at the start of each call and closed in that call's Finally block.
    ''' </summary>
    Private sqlc As SqlConnection

    ''' <summary>
    ''' Prepares the helper, command and connection that VerificacionGeneral uses. LeerMovimientos
    ''' builds its own command and connection and does not touch these.
    ''' </summary>
    Public Sub New()
        ser = New BD.ABD
        cmd = New SqlCommand
        ' Created with no settings here; it becomes usable only after ser.Abrir is called on it.
        sqlc = New SqlConnection
    End Sub
    ''' <summary>
    ''' Returns a reader with one result set per branch selected by condicion. Each set lists the
    ''' products with CONTROLASTOCK = 1 whose stored CANTIDAD differs from the recalculated balance.
    ''' condicion is appended directly after "FROM SUCURSAL", so it must be empty (every branch) or
    ''' a complete clause such as a WHERE filter. The caller owns the reader: it must call
    ''' NextResult to move from one branch to the next and close the reader to release the
    ''' connection.
    ''' </summary>
    Public Function LeerMovimientos(ByVal condicion As String, ByVal CodEmpresa As Long) As SqlDataReader
        ' Local command and connection, so each returned reader runs on its own connection and
        ' does not depend on the instance's sqlc or cmd.
        Dim tempcmd As New SqlCommand
        Dim tempcnn As New SqlConnection
        ' Runs outside the Try block, so a failure to open reaches the caller as the original
        ' exception rather than the rewrapped one below.
        ser.Abrir(tempcnn)
        ' Every subquery counts movements from the day of the row's ULTIMOINVENTARIO (or a fixed
        ' fallback date when it is null) up to GETDATE(). Converting with style 103 to CHAR(10)
        ' and back drops the time part, so a movement on the inventory day counts whatever its
        ' hour. Transfers are counted twice with opposite signs: outgoing through T.CODSUCURSAL
        ' and incoming through T.SUCURSALDESTINO. Moving 5 units from branch A to branch B
        ' therefore lowers A's balance by 5 and raises B's by 5.
        Try
            ' TOTALSALDO is computed as follows. Start from STOCKINICIAL (0 when null). Add
            ' purchases with null estado and subtract sales with estado 0 or 9. Add type-1
            ' adjustments and subtract type-0 adjustments. Add customer returns and subtract
            ' purchase returns. Subtract outgoing transfers and add incoming transfers. Example:
            ' 10 + 5 − 3 + 1 − 2 + 1 − 0 − 2 + 4 = 14. Each sum is wrapped in ISNULL(...,0), so a
            ' movement kind with no rows adds 0 instead of making the balance null.
            sql = ""
            ' Declares a STATIC cursor over the branch numbers. STATIC copies the list when the
            ' cursor opens, so the loop walks a fixed set. Each pass sets @DESSUCURSAL and
            ' @HASSUCURSAL to the current branch number, so the BETWEEN on NUMSUCURSAL keeps only
            ' that branch. The blank and all-Z barcode bounds leave the product range open. Each
            ' pass runs its own SELECT, ordered by branch and barcode. Two selected branches
            ' therefore yield two result sets, and a branch with no mismatches still yields one,
            ' empty.
            sql = "DECLARE " & _
                " @NUMSUCURSAL VARCHAR(10), " & _
                " @DESVENDEDOR VARCHAR(60), " & _
                " @FECHA DATETIME, " & _
                " @CODUSUARIO NUMERIC(18), " & _
                " @USUARIO NUMERIC(18), " & _
                " @CODEMPRESA NUMERIC(18), " & _
                " @CODSUCURSAL NUMERIC(18), " & _
                " @CODVENDEDOR NUMERIC(18) " & _
                " BEGIN TRAN " & _
                " BEGIN " & _
                "   DECLARE CURSOR_LOCO CURSOR STATIC FOR " & _
                "   SELECT NUMSUCURSAL FROM SUCURSAL " & condicion & " " & _
                " OPEN CURSOR_LOCO " & _
                " FETCH NEXT FROM CURSOR_LOCO INTO @NUMSUCURSAL " & _
                " WHILE @@FETCH_STATUS " & _
                " = 0 " & _
                "  BEGIN " & _
                "     DECLARE @HASTA DATETIME, @DESPRODUCTO VARCHAR(25), @HASPRODUCTO VARCHAR(25)," & _
                "      @DESSUCURSAL VARCHAR(5), @HASSUCURSAL VARCHAR(5), @empre numeric(9)" & _
                "      SET @EMPRE  = 1 " & _
                " SET @HASTA  = GETDATE() " & _
                " SET @DESPRODUCTO = '               ' " & _
                " SET @HASPRODUCTO = 'ZZZZZZZZZZZZZZZ' " & _
                " SET @DESSUCURSAL = @NUMSUCURSAL " & _
                " SET @HASSUCURSAL = @NUMSUCURSAL " & _
                " SELECT PS.CODSUCURSAL, PS.CODPRODUCTO, P.CODIGOBARRA, PS.STOCKINICIAL, PS.ULTIMOINVENTARIO, PS.CANTIDAD, " & _
                " ISNULL(PS.STOCKINICIAL,0)+(isnull((select sum(CD.CANTIDADCOMPRA) from COMPRASDETALLE cd, COMPRAS C where C.estado IS NULL AND C.codempresa = @empre and C.codcompra = cd.codcompra AND p.codproducto = cd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = C.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME)  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                " -isnull((select sum(VD.CANTIDADVENTA) from VENTASDETALLE Vd, VENTAS V where (v.estado = 0 or v.estado = 9) and V.codempresa = @empre and V.codventa = Vd.codventa AND p.codproducto = vd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = vd.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), v.FECHAVENTA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'),103) AS DATETIME) AND CAST(CONVERT(CHAR(10), v.fechaventa,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                " +isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTEDETALLE Ad, AJUSTE A where A.TIPOAJUSTE = 1 and A.codempresa = @empre and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                " -isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTEDETALLE Ad, AJUSTE A where A.TIPOAJUSTE = 0 and A.codempresa = @empre and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                " +isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCIONDETALLE Dd, DEVOLUCION D where D.codempresa = @empre and D.coddevolucion = dd.coddevolucion AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = D.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0)  " & _
                " -isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCIONCOMPRADETALLE Dd, DEVOLUCIONCOMPRA D where D.codempresa = @empre and D.coddevolucion = dd.coddevolucion AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = D.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0)  " & _
                " -isnull((SELECT SUM(TD.CANTIDADTRANFERENCIA) FROM TRANSFERENCIASDETALLE TD, TRANFERENCIA T where T.codempresa = @empre and T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA AND p.codproducto = Td.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = T.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                " +isnull((SELECT SUM(TD.CANTIDADTRANFERENCIA) FROM TRANSFERENCIASDETALLE TD, TRANFERENCIA T where T.codempresa = @empre and T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA AND p.codproducto = Td.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = T.SUCURSALDESTINO  AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0)) AS TOTALSALDO, " & _
                " RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
                " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & _
                " isnull((select sum(CD.CANTIDADCOMPRA) from COMPRASDETALLE cd, COMPRAS C where C.estado IS NULL AND C.codempresa = @empre and C.codcompra = cd.codcompra AND p.codproducto = cd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = C.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME)  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadcom,  " & _
                " isnull((select sum(VD.CANTIDADVENTA) from VENTASDETALLE Vd, VENTAS V where (v.estado = 0 or v.estado = 9) and V.codempresa = @empre and V.codventa = Vd.codventa AND p.codproducto = vd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = vD.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), v.FECHAVENTA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'),103) AS DATETIME) AND CAST(CONVERT(CHAR(10), v.fechaventa,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadven, " & _
                " isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTEDETALLE Ad, AJUSTE A where A.TIPOAJUSTE = 1 and A.codempresa = @empre and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadmas, " & _
                " isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTEDETALLE Ad, AJUSTE A where A.TIPOAJUSTE = 0 and A.codempresa = @empre and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadmenos, " & _
                " isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCIONDETALLE Dd, DEVOLUCION D where D.estado = 0 AND D.codempresa = @empre and D.coddevolucion = dd.coddevolucion AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = D.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidaddev, " & _
                " isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCIONCOMPRADETALLE Dd, DEVOLUCIONCOMPRA D where D.codempresa = @empre and D.coddevolucion = dd.coddevolucion AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = D.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidaddevcompra, " & _
                " isnull((SELECT SUM(TD.CANTIDADTRANFERENCIA) FROM TRANSFERENCIASDETALLE TD, TRANFERENCIA T where T.estado = 0 AND T.codempresa = @empre and T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA AND p.codproducto = Td.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = T.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) AS CANTIDADTRANORIGEN, " & _
                " isnull((SELECT SUM(TD.CANTIDADTRANFERENCIA) FROM TRANSFERENCIASDETALLE TD, TRANFERENCIA T where T.estado = 0 AND T.codempresa = @empre and T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA AND p.codproducto = Td.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = T.SUCURSALDESTINO  AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) AS CANTIDADTRANDESTINO, " & _
                "    isnull((select sum(VD.CANTIDAD) from ORDENPRODUCCIONDETMPRIMA Vd, ORDENPRODUCCIONCABECERA V where V.codempresa = @empre and V.CODORDENPRODUCCION = Vd.CODORDENPRODUCCION AND p.codproducto = vd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = v.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), v.FECHAOP,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'),103) AS DATETIME) AND CAST(CONVERT(CHAR(10), v.FECHAOP,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as CANTIDADORDENPROD, " & _
                " isnull((select sum(DS.CANTIDAD) from DETALLESERVICIO DS, SERVICIOANTELL SA where SA.codempresa = @empre and SA.codSERVICIO = DS.codSERVICIO AND p.codproducto = DS.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = SA.CODSUCURSAL AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME)AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) AS DETALLE, " & _
                " isnull((select sum(MA.CANTIDAD) from MATERIALADICIONAL MA, SERVICIOANTELL SA where SA.codempresa = @empre and SA.codSERVICIO = MA.codSERVICIO AND p.codproducto = MA.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = SA.CODSUCURSAL AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME)AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) AS ADICONAL " & _
                " FROM PRODUCTOSUCURSAL PS, SUCURSAL S, PRODUCTOS P  " & _
                " WHERE PS.CODSUCURSAL = S.CODSUCURSAL AND " & _
                " P.CODPRODUCTO = PS.CODPRODUCTO AND  " & _
                " S.NUMSUCURSAL BETWEEN @DESSUCURSAL AND @HASSUCURSAL AND P.CODIGOBARRA BETWEEN @DESPRODUCTO AND @HASPRODUCTO" & _
                "    AND P.CONTROLASTOCK = 1 AND PS.CANTIDAD<>  " & _
                " ISNULL(PS.STOCKINICIAL,0)+isnull((select sum(CD.CANTIDADCOMPRA) from COMPRASDETALLE cd, COMPRAS C where C.estado IS NULL AND C.codempresa = @empre and C.codcompra = cd.codcompra AND p.codproducto = cd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = C.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME)  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                "    -isnull((select sum(VD.CANTIDADVENTA) from VENTASDETALLE Vd, VENTAS V where (v.estado = 0 or v.estado = 9) and V.codempresa = @empre and V.codventa = Vd.codventa AND p.codproducto = vd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = vd.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), v.FECHAVENTA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'),103) AS DATETIME) AND CAST(CONVERT(CHAR(10), v.fechaventa,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                "    +isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTEDETALLE Ad, AJUSTE A where A.TIPOAJUSTE = 1 and A.codempresa = @empre and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                "    -isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTEDETALLE Ad, AJUSTE A where A.TIPOAJUSTE = 0 and A.codempresa = @empre and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                "    +isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCIONDETALLE Dd, DEVOLUCION D where D.estado = 0 AND D.codempresa = @empre and D.coddevolucion = dd.coddevolucion AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = D.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0)  " & _
                " -isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCIONCOMPRADETALLE Dd, DEVOLUCIONCOMPRA D where D.codempresa = @empre and D.coddevolucion = dd.coddevolucion AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = D.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                " -isnull((SELECT SUM(TD.CANTIDADTRANFERENCIA) FROM TRANSFERENCIASDETALLE TD, TRANFERENCIA T where T.estado = 0 AND T.codempresa = @empre and T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA AND p.codproducto = Td.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = T.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0)  " & _
                " +isnull((SELECT SUM(TD.CANTIDADTRANFERENCIA) FROM TRANSFERENCIASDETALLE TD, TRANFERENCIA T where T.estado = 0 AND T.codempresa = @empre and T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA AND p.codproducto = Td.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = T.SUCURSALDESTINO  AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0)  " & _
                " -isnull((select sum(VD.CANTIDAD) from ORDENPRODUCCIONDETMPRIMA Vd, ORDENPRODUCCIONCABECERA V where V.codempresa = @empre and V.CODORDENPRODUCCION = Vd.CODORDENPRODUCCION AND p.codproducto = vd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = v.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), v.FECHAOP,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'),103) AS DATETIME) AND CAST(CONVERT(CHAR(10), v.FECHAOP,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0)  " & _
                " -isnull((select sum(DS.CANTIDAD) from DETALLESERVICIO DS, SERVICIOANTELL SA where SA.codempresa = @empre and SA.codSERVICIO = DS.codSERVICIO AND p.codproducto = DS.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = SA.CODSUCURSAL AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME)AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                " -isnull((select sum(MA.CANTIDAD) from MATERIALADICIONAL MA, SERVICIOANTELL SA where SA.codempresa = @empre and SA.codSERVICIO = MA.codSERVICIO AND p.codproducto = MA.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = SA.CODSUCURSAL AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME)AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & _
                " order by s.numsucursal, p.codigobarra  " & _
                " FETCH NEXT FROM CURSOR_LOCO INTO @NUMSUCURSAL " & _
                "    END " & _
                "      CLOSE CURSOR_LOCO " & _
                "       DEALLOCATE CURSOR_LOCO " & _
                " END "
            ' CommandTimeout is measured in seconds. 300000 seconds is about 83 hours, so the
            ' client does not cancel this cursor batch for running long.
            tempcmd.CommandTimeout = 300000
            ' The batch runs on the local connection opened above, not on the instance's sqlc.
            tempcmd.Connection = tempcnn
            ' Besides TOTALSALDO, the SELECT returns one column per movement kind, from
            ' cantidadcom through ADICONAL, repeating each sum on its own so the caller can see
            ' where a difference comes from. The WHERE clause compares CANTIDAD against a figure
            ' that also subtracts production-order raw material, service items and additional
            ' material. A row can therefore be listed even when CANTIDAD equals TOTALSALDO.
            tempcmd.CommandText = sql
            ' CloseConnection ties tempcnn to the reader: closing the reader closes the
            ' connection, which this method never does itself. Later branches' result sets are
            ' read as the caller advances with NextResult.
            dr = tempcmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            ' Rewraps any failure as a plain Exception whose message is the full text of the
            ' original, stack trace included. Callers therefore cannot catch a SqlException from
            ' here by its type.
            Throw New Exception(ex.ToString)
        End Try
        ' Hands back the reader stored in the shared field dr.
        Return dr
    End Function
    ''' <summary>
    ''' Rewrites PRODUCTOSUCURSAL.CANTIDAD for the branches selected by Condicion and the products
    ''' with ACTUALIZARSTOCK = 1 whose stored quantity differs from the recalculated one. It returns
    ''' 0 after a commit and 1 after any failure, which it also shows in a message box. Condicion
    ''' follows the same rule as in LeerMovimientos: empty, or a full clause placed after "FROM
    ''' SUCURSAL". codigo_empresa is written into the batch as a literal and decides whose movements
    ''' are summed.
    ''' </summary>
    Public Function VerificacionGeneral(ByVal codigo_empresa As Long, ByVal Condicion As String) As Long
        ' Must come before BeginTransaction, which needs an open connection. Because it sits
        ' outside the Try block, a failure here propagates to the caller and skips the Finally
        ' that closes sqlc.
        ser.Abrir(sqlc)
        ' Read Committed isolation, under a name that Rollback below repeats. All of the cursor
        ' batch's per-branch UPDATEs commit or roll back together as one unit.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarVerificacion")
        cmd.Connection = sqlc
        ' Required because ADO.NET refuses to run a command on a connection that has a pending
        ' local transaction unless the command's Transaction property points to it.
        cmd.Transaction = myTrans

        ' Each subquery uses the same day-truncated window as the read batch: from the product's
        ' last inventory day (or the fallback) up to GETDATE() at the moment the batch runs.
        ' Purchases here are matched to the branch through the detail line's CODSUCURSAL, and
        ' sales likewise through VENTASDETALLE. Service items and additional material are matched
        ' through the SERVICIOANTELL header's branch and date.
        Try
            ' The SET value starts from STOCKINICIAL (0 when null). One parenthesised group then
            ' adds verified purchases (estado null and verificado = 1), subtracts sales with
            ' estado 0 or 9, adds type-1 and subtracts type-0 adjustments, adds customer returns
            ' with estado 0, subtracts purchase returns, and subtracts outgoing while adding
            ' incoming transfers with estado 0. After the group, service items and additional
            ' material are subtracted. Example: 20 + (10 − 8 + 0 − 1 + 2 − 0 − 3 + 0) − 1 − 0 =
            ' 19.
            sql = ""
            sql = " DECLARE " & vbCrLf & _
                        " @NUMSUCURSAL VARCHAR(10), " & vbCrLf & _
                        " @DESVENDEDOR VARCHAR(60), " & vbCrLf & _
                        " @FECHA DATETIME, " & vbCrLf & _
                        " @CODUSUARIO NUMERIC(18), " & vbCrLf & _
                        " @USUARIO NUMERIC(18), " & vbCrLf & _
                        " @CODEMPRESA NUMERIC(18), " & vbCrLf & _
                        " @CODSUCURSAL NUMERIC(18), " & vbCrLf & _
                        " @CODVENDEDOR NUMERIC(18) " & vbCrLf & _
                        " DECLARE CURSOR_LOCO CURSOR STATIC FOR " & vbCrLf & _
                        "   select NUMSUCURSAL from SUCURSAL " & Condicion & " " & vbCrLf & _
                        " OPEN CURSOR_LOCO " & vbCrLf & _
                        " FETCH NEXT FROM CURSOR_LOCO INTO @NUMSUCURSAL " & vbCrLf & _
                        " WHILE @@FETCH_STATUS  = 0 " & vbCrLf & _
                        " BEGIN " & vbCrLf & _
                        "       DECLARE @HASTA DATETIME, @DESPRODUCTO VARCHAR(25), @HASPRODUCTO VARCHAR(25), " & vbCrLf & _
                        "       @DESSUCURSAL VARCHAR(5), @HASSUCURSAL VARCHAR(5), @empre numeric(9) " & vbCrLf & _
                        "       SET @EMPRE  = " & codigo_empresa & " " & vbCrLf & _
                        "       SET @HASTA  = GETDATE() " & vbCrLf & _
                        "       SET @DESPRODUCTO = '                   '  " & vbCrLf & _
                        "       SET @HASPRODUCTO = 'ZZZZZZZZZZZZZZZZZZZ'  " & vbCrLf & _
                        "       SET @DESSUCURSAL = @NUMSUCURSAL " & vbCrLf & _
                        "       SET @HASSUCURSAL = @NUMSUCURSAL " & vbCrLf & _
                        "       " & vbCrLf & _
                        " " & vbTab & vbTab & "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = " & vbCrLf & _
                        "       ISNULL(PS.STOCKINICIAL,0) " & vbCrLf & _
                        "       + (isnull((select sum(CD.CANTIDADCOMPRA) from  COMPRAS C, COMPRASDETALLE cd " & vbCrLf & _
                        "           where C.estado IS NULL AND C.verificado = 1 " & vbCrLf & _
                        "           AND C.codempresa = @empre and C.codcompra = cd.codcompra " & vbCrLf & _
                        "           AND p.codproducto = cd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = CD.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       /*+(isnull((select sum(CD.CANTIDADCOMPRA) from COMPRASDETALLE cd, COMPRAS C where C.estado IS NULL AND P.CODLINEANEGOCIO = 1 AND C.codempresa = @empre and C.codcompra = cd.codcompra AND p.codproducto = cd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = CD.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME)  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) */" & vbCrLf & _
                        " " & vbTab & "    - isnull((select sum(VD.CANTIDADVENTA) from VENTAS V, VENTASDETALLE Vd " & vbCrLf & _
                        "           where (v.estado = 0 or v.estado = 9) and V.codempresa = @empre " & vbCrLf & _
                        "           and V.codventa = Vd.codventa AND p.codproducto = vd.codproducto " & vbCrLf & _
                        "           AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = vd.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), v.FECHAVENTA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'),103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), v.fechaventa,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       + isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTE A, AJUSTEDETALLE Ad " & vbCrLf & _
                        "           where A.TIPOAJUSTE = 1 and A.codempresa = @empre " & vbCrLf & _
                        "           and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto " & vbCrLf & _
                        "           AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       - isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTE A, AJUSTEDETALLE Ad " & vbCrLf & _
                        "           where A.TIPOAJUSTE = 0 and A.codempresa = @empre " & vbCrLf & _
                        "           and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto " & vbCrLf & _
                        "           AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       + isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCION D, DEVOLUCIONDETALLE Dd " & vbCrLf & _
                        "           where D.estado = 0 AND D.codempresa = @empre and D.coddevolucion = dd.coddevolucion " & vbCrLf & _
                        "           AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = D.CODSUCURSAL  " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       - isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCIONCOMPRA D, DEVOLUCIONCOMPRADETALLE Dd " & vbCrLf & _
                        "           where D.codempresa = @empre and D.coddevolucion = dd.coddevolucion " & vbCrLf & _
                        "           AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = D.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        " " & vbTab & "    - isnull((SELECT SUM(TD.CANTIDADTRANFERENCIA) FROM TRANFERENCIA T, TRANSFERENCIASDETALLE TD " & vbCrLf & _
                        "           where T.estado = 0 AND T.codempresa = @empre and T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA " & vbCrLf & _
                        "           AND p.codproducto = Td.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = T.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       + isnull((SELECT SUM(TD.CANTIDADTRANFERENCIA) FROM TRANFERENCIA T, TRANSFERENCIASDETALLE TD " & vbCrLf & _
                        "           where T.estado = 0  AND T.codempresa = @empre and T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA " & vbCrLf & _
                        "           AND p.codproducto = Td.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = T.SUCURSALDESTINO " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0)) " & vbCrLf & _
                        "       - isnull((select sum(DS.CANTIDAD) from SERVICIOANTELL SA, DETALLESERVICIO DS " & vbCrLf & _
                        "           where SA.codempresa = @empre and SA.codSERVICIO = DS.codSERVICIO " & vbCrLf & _
                        "           AND p.codproducto = DS.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = SA.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       - isnull((select sum(MA.CANTIDAD) from SERVICIOANTELL SA, MATERIALADICIONAL MA " & vbCrLf & _
                        "           where SA.codempresa = @empre and SA.codSERVICIO = MA.codSERVICIO " & vbCrLf & _
                        "           AND p.codproducto = MA.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = SA.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       FROM SUCURSAL S, PRODUCTOS P, PRODUCTOSUCURSAL PS  " & vbCrLf & _
                        "       WHERE S.CODSUCURSAL = PS.CODSUCURSAL AND  P.CODPRODUCTO = PS.CODPRODUCTO AND  " & vbCrLf & _
                        "       S.NUMSUCURSAL BETWEEN @DESSUCURSAL AND @HASSUCURSAL " & vbCrLf & _
                        "       AND P.CODIGOBARRA BETWEEN @DESPRODUCTO AND @HASPRODUCTO " & vbCrLf & _
                        " " & vbTab & "    AND P.ACTUALIZARSTOCK = 1 " & vbCrLf & _
                        "       AND PS.CANTIDAD <> " & vbCrLf & _
                        "       ISNULL(PS.STOCKINICIAL,0) " & vbCrLf & _
                        "       + isnull((select sum(CD.CANTIDADCOMPRA) from COMPRAS C, COMPRASDETALLE cd " & vbCrLf & _
                        "           where C.estado IS NULL AND C.verificado = 1 AND C.codempresa = @empre " & vbCrLf & _
                        "           and C.codcompra = cd.codcompra AND p.codproducto = cd.codproducto " & vbCrLf & _
                        "           AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = CD.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        " " & vbTab & "    - isnull((select sum(VD.CANTIDADVENTA) from VENTAS V, VENTASDETALLE Vd " & vbCrLf & _
                        "           where (v.estado = 0 or v.estado = 9) and V.codempresa = @empre " & vbCrLf & _
                        "           and V.codventa = Vd.codventa AND p.codproducto = vd.codproducto " & vbCrLf & _
                        "           AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = vd.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), v.FECHAVENTA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'),103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), v.fechaventa,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       + isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTE A, AJUSTEDETALLE Ad " & vbCrLf & _
                        "           where A.TIPOAJUSTE = 1 and A.codempresa = @empre and A.codajuste = Ad.codajuste " & vbCrLf & _
                        "           AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = a.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       - isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTE A, AJUSTEDETALLE Ad " & vbCrLf & _
                        "           where A.TIPOAJUSTE = 0 and A.codempresa = @empre and A.codajuste = Ad.codajuste " & vbCrLf & _
                        "           AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = a.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       + isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCION D, DEVOLUCIONDETALLE Dd " & vbCrLf & _
                        "           where D.estado = 0 AND D.codempresa = @empre and D.coddevolucion = dd.coddevolucion " & vbCrLf & _
                        "           AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = D.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        " " & vbTab & "    - isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCIONCOMPRA D, DEVOLUCIONCOMPRADETALLE Dd " & vbCrLf & _
                        "           where D.codempresa = @empre and D.coddevolucion = dd.coddevolucion " & vbCrLf & _
                        "           AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = D.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        " " & vbTab & "    - isnull((SELECT SUM(TD.CANTIDADTRANFERENCIA) FROM TRANFERENCIA T, TRANSFERENCIASDETALLE TD " & vbCrLf & _
                        "           where T.estado = 0 AND T.codempresa = @empre " & vbCrLf & _
                        "           and T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA AND p.codproducto = Td.codproducto " & vbCrLf & _
                        "           AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = T.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        " " & vbTab & "    + isnull((SELECT SUM(TD.CANTIDADTRANFERENCIA) FROM TRANFERENCIA T, TRANSFERENCIASDETALLE TD " & vbCrLf & _
                        "           where T.estado = 0 AND T.codempresa = @empre and T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA " & vbCrLf & _
                        "           AND p.codproducto = Td.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = T.SUCURSALDESTINO " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), T.FECHATRANSFERENCIA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        " " & vbTab & "    - isnull((select sum(VD.CANTIDAD) from ORDENPRODUCCIONCABECERA V, ORDENPRODUCCIONDETMPRIMA Vd " & vbCrLf & _
                        "           where V.codempresa = @empre and V.CODORDENPRODUCCION = Vd.CODORDENPRODUCCION " & vbCrLf & _
                        "           AND p.codproducto = vd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = v.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), v.FECHAOP,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'),103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), v.FECHAOP,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       - isnull((select sum(DS.CANTIDAD) from SERVICIOANTELL SA, DETALLESERVICIO DS " & vbCrLf & _
                        "           where SA.codempresa = @empre and SA.codSERVICIO = DS.codSERVICIO " & vbCrLf & _
                        "           AND p.codproducto = DS.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = SA.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       - isnull((select sum(MA.CANTIDAD) from SERVICIOANTELL SA, MATERIALADICIONAL MA " & vbCrLf & _
                        "           where SA.codempresa = @empre and SA.codSERVICIO = MA.codSERVICIO " & vbCrLf & _
                        "           AND p.codproducto = MA.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = SA.CODSUCURSAL " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), SA.FECHASERVICIO,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       - isnull((select sum(OTP.TOTAL) from ORDENTALLERPRODUCTO OTP, ORDENTRABAJOTALLER OTT " & vbCrLf & _
                        "           where OTT.codempresa = @empre and OTT.CODORDENTALLER = OTP.CODORDENTALLER " & vbCrLf & _
                        "           AND p.codproducto = OTP.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO " & vbCrLf & _
                        "           AND PS.CODSUCURSAL = OTT.CODSUCURSALORIGEN " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), OTT.FECHAENTRADA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),ISNULL(PS.ULTIMOINVENTARIO,'01/01/2010'), 103) AS DATETIME) " & vbCrLf & _
                        "           AND CAST(CONVERT(CHAR(10), OTT.FECHAENTRADA,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) " & vbCrLf & _
                        "       " & vbCrLf & _
                        "       FETCH NEXT FROM CURSOR_LOCO INTO @NUMSUCURSAL " & vbCrLf & _
                        " END " & vbCrLf & _
                        " " & vbCrLf & _
                        " CLOSE CURSOR_LOCO " & vbCrLf & _
                        " DEALLOCATE CURSOR_LOCO "
            ' Replaces the text on the shared command. Connection and transaction were set just
            ' above.
            cmd.CommandText = sql
            ' The same 300000-second limit as the read batch, about 83 hours.
            cmd.CommandTimeout = 300000
            ' Returns no rows, and the affected-row count is discarded. A run that changes nothing
            ' still reaches the commit and returns 0.
            cmd.ExecuteNonQuery()
            ' Reached only when the whole batch ran without raising an error. An error thrown by
            ' ExecuteNonQuery jumps straight to Catch with the transaction still open.
            myTrans.Commit()
            ' 0 signals success. Finally still runs after this Return and closes sqlc.
            Return 0
        Catch ex As Exception
            ' The message box blocks until the user dismisses it, and only then does the rollback
            ' run. Locks taken by the UPDATEs stay held while the box is open.
            MsgBox(ex.ToString)
            Try
                ' Rolls back using the name given to BeginTransaction. If the rollback raises a
                ' SqlException, it is caught below. Any other exception type thrown here leaves
                ' the method through Finally.
                myTrans.Rollback("InsertarVerificacion")
            Catch exSqlRoll As SqlException
                'Si es diferente de nula que da error y sigue la insercion indefinidamente
                If myTrans.Connection IsNot Nothing Then
                    ' Failure code returned when the rollback itself failed while the transaction
                    ' still had a connection.
                    Return 1
                End If
            End Try
            ' Failure code for every other Catch path. A failed rollback and a clean one both end
            ' in 1, so callers cannot tell them apart.
            Return 1
        Finally
            ' Runs after any of the Returns above, so sqlc is closed whether the batch committed
            ' or failed. The next call opens it again through ser.Abrir.
            ser.Cerrar(sqlc)
        End Try
    End Function
End Class
