Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' Starts the SQL Server stand-in with the schema on the port that App.config names.
Public Class Servidor
    Implements IDisposable
    ''' <summary>
    ''' Goes four folders up from the test binary's folder and takes that as the root holding
    ''' stubs/, src/ and tests/, which the relative paths below need.
    ''' </summary>
    Public ReadOnly Raiz As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' The port is the text after the comma in Data Source, so the Conexion string must name its
    ''' server as host,port; without a comma this throws when the class is first used.
    ''' </summary>
    Public Shared ReadOnly Puerto As String = New SqlConnectionStringBuilder(Configuration.ConfigurationManager.ConnectionStrings("Conexion").ConnectionString).DataSource.Split(","c)(1)
    Private ReadOnly proceso As Process

    Public Sub New()
        ' Runs the built ServidorSql with that port and src/schema.sql, so it must be built first
        ' and its database starts from that script.
        Dim inicio As New ProcessStartInfo("dotnet", "stubs/ServidorSql/bin/Debug/net10.0/ServidorSql.dll " & Puerto & " src/schema.sql")
        inicio.WorkingDirectory = Raiz
        inicio.UseShellExecute = False
        inicio.RedirectStandardOutput = True
        proceso = Process.Start(inicio)
        ' Blocks until the first line ServidorSql prints, which comes after its scripts have run
        ' and it listens, so no test connects too early.
        proceso.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill ends the server at once; its database files are deleted when the next run on the
        ' same port starts.
        proceso.Kill()
    End Sub
End Class

''' <summary>
''' xUnit builds one Servidor for the whole class but a new instance of this class for each test, so
''' the constructor reloads tests/datos.sql before every test.
''' </summary>
Public Class VerificacionPruebas
    Implements IClassFixture(Of Servidor)

    Public Sub New(servidor As Servidor)
        Consulta(File.ReadAllText(Path.Combine(servidor.Raiz, "tests/datos.sql")))
    End Sub

    Private Shared Function Consulta(sql As String) As String
        Dim cnn As New SqlConnection
        Dim abd As New BD.ABD
        ' Opening through BD.ABD makes these helpers read the same Conexion string as the code
        ' under test.
        abd.Abrir(cnn)
        Try
            Return Filas(New SqlCommand(sql, cnn).ExecuteReader())
        Finally
            abd.Cerrar(cnn)
        End Try
    End Function

    ' Each result set as "[col=value col=value;...]".
    Private Shared Function Filas(dr As SqlDataReader, ParamArray columnas As String()) As String
        Dim texto = ""
        Do
            ' Statements with no result set, such as the inserts of datos.sql, give FieldCount 0
            ' and add nothing; Continue Do still checks NextResult.
            If dr.FieldCount = 0 Then Continue Do
            texto &= "["
            While dr.Read()
                ' With no column names given, every column of the set is listed in reader order.
                texto &= Fila(dr, If(columnas.Length = 0, Enumerable.Range(0, dr.FieldCount).Select(Function(k) dr.GetName(k)).ToArray(), columnas)) & ";"
            End While
            texto &= "]"
        Loop While dr.NextResult()
        dr.Close()
        Return texto
    End Function

    Private Shared Function Fila(dr As SqlDataReader, columnas As String()) As String
        Return String.Join(" ", columnas.Select(Function(c) c & "=" & dr(c).ToString()))
    End Function

    ' Connections to the stand-in that are still open once the idle pooled ones are closed.
    Private Shared Function ConexionesAbiertas() As Integer
        ' Clearing the pools closes idle pooled connections, so an established connection left to
        ' the port belongs to a reader or connection still open.
        SqlConnection.ClearAllPools()
        ' Only client ends match, since the server's own ends have the port as local, not remote.
        Return Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(Function(c) c.RemoteEndPoint.Port = CInt(Servidor.Puerto) AndAlso c.State = Net.NetworkInformation.TcpState.Established)
    End Function

    Private Shared Function Cantidades() As String
        Return Consulta("SELECT CODSUCURSAL, CODPRODUCTO, CANTIDAD FROM PRODUCTOSUCURSAL ORDER BY CODSUCURSAL, CODPRODUCTO")
    End Function

    Private Const Iniciales = "[CODSUCURSAL=1 CODPRODUCTO=10 CANTIDAD=0;CODSUCURSAL=1 CODPRODUCTO=11 CANTIDAD=60;CODSUCURSAL=1 CODPRODUCTO=12 CANTIDAD=70;CODSUCURSAL=1 CODPRODUCTO=13 CANTIDAD=20;CODSUCURSAL=2 CODPRODUCTO=10 CANTIDAD=5;]"

    <Fact>
    Public Sub LeerMovimientosListaPorSucursalLosProductosConStockDistinto()
        Dim dr = New Verificacion().LeerMovimientos("", 1)
        ' Filas closes the reader, so the next assertion checks that closing it also freed the
        ' connection LeerMovimientos opened.
        Assert.Equal("[NUMSUCURSAL=001 DESPRODUCTO=Arroz CANTIDAD=0 TOTALSALDO=5043;NUMSUCURSAL=001 DESPRODUCTO=Azucar CANTIDAD=60 TOTALSALDO=50;]" &
                     "[NUMSUCURSAL=002 DESPRODUCTO=Arroz CANTIDAD=5 TOTALSALDO=136;]",
                     Filas(dr, "NUMSUCURSAL", "DESPRODUCTO", "CANTIDAD", "TOTALSALDO"))
        Assert.Equal(0, ConexionesAbiertas())
    End Sub

    <Fact>
    Public Sub LeerMovimientosCuentaCadaMovimientoSoloDesdeElUltimoInventario()
        Dim dr = New Verificacion().LeerMovimientos("WHERE NUMSUCURSAL = '001'", 1)
        dr.Read()
        Assert.Equal("cantidadcom=1 cantidadven=2 cantidadmas=4 cantidadmenos=8 cantidaddev=16 cantidaddevcompra=32 CANTIDADTRANORIGEN=64 CANTIDADTRANDESTINO=128 CANTIDADORDENPROD=256 DETALLE=512 ADICONAL=1024",
                     Fila(dr, {"cantidadcom", "cantidadven", "cantidadmas", "cantidadmenos", "cantidaddev", "cantidaddevcompra", "CANTIDADTRANORIGEN", "CANTIDADTRANDESTINO", "CANTIDADORDENPROD", "DETALLE", "ADICONAL"}))
        dr.Close()
    End Sub

    <Fact>
    Public Sub LeerMovimientosSoloDaLasSucursalesDeLaCondicion()
        Dim dr = New Verificacion().LeerMovimientos("WHERE NUMSUCURSAL = '002'", 1)
        Assert.Equal("[NUMSUCURSAL=002 CODPRODUCTO=10;]", Filas(dr, "NUMSUCURSAL", "CODPRODUCTO"))
    End Sub

    <Fact>
    Public Sub LeerMovimientosConCondicionInvalidaLanzaElMensajeDelServidor()
        Dim ex = Assert.Throws(Of Exception)(Function() New Verificacion().LeerMovimientos("WHERE NOEXISTE = 1", 1))
        Assert.Contains("NOEXISTE", ex.Message)
        Assert.Equal(0, ConexionesAbiertas())
    End Sub

    <Fact>
    Public Sub VerificacionGeneralCorrigeElStockDeLosProductosQueSeActualizan()
        Assert.Equal(0L, New Verificacion().VerificacionGeneral(1, ""))
        ' Three quantities change: product 10 of branch 1 from 0 to 3507, product 12 of branch 1
        ' from 70 to 50 and product 10 of branch 2 from 5 to 136.
        Assert.Equal(Iniciales.Replace("CODPRODUCTO=10 CANTIDAD=0", "CODPRODUCTO=10 CANTIDAD=3507").Replace("CANTIDAD=70", "CANTIDAD=50").Replace("CANTIDAD=5;", "CANTIDAD=136;"), Cantidades())
    End Sub

    <Fact>
    Public Sub VerificacionGeneralNoTocaOtrasSucursales()
        Assert.Equal(0L, New Verificacion().VerificacionGeneral(1, "WHERE NUMSUCURSAL = '002'"))
        Assert.Equal(Iniciales.Replace("CANTIDAD=5;", "CANTIDAD=136;"), Cantidades())
    End Sub

    <Fact>
    Public Sub VerificacionGeneralConCondicionInvalidaAvisaDevuelveUnoYNoCambiaNada()
        Dim aviso As Form = Nothing
        ' This background thread waits for the first open form and closes it through Invoke, on
        ' the thread that owns it, so the call under test can go on.
        Dim cerrar As New Thread(Sub()
                                     While Application.OpenForms.Count = 0
                                         Thread.Sleep(50)
                                     End While
                                     aviso = Application.OpenForms(0)
                                     aviso.Invoke(New MethodInvoker(AddressOf aviso.Close))
                                 End Sub)
        cerrar.IsBackground = True
        cerrar.Start()
        Assert.Equal(1L, New Verificacion().VerificacionGeneral(1, "WHERE NOEXISTE = 1"))
        Assert.NotNull(aviso)
        Assert.Equal(Iniciales, Cantidades())
    End Sub
End Class
