' Stand-in for SQL Server, used to run and test the library here: it listens on 127.0.0.1, speaks
' enough of the TDS protocol for System.Data.SqlClient and runs the T-SQL it receives on SQLite.
' Use: ServidorSql PORT [script.sql ...]   (the scripts run at start: the schema, sample data)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Programa
    Public Archivo As String

    Function Main(args As String()) As Integer
        Archivo = Path.Combine(Path.GetTempPath(), "servidorsql-" & args(0) & ".db")
        Borrar()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Borrar()
        Using inicio As New Sesion()
            For Each script In args.Skip(1)
                Dim r = inicio.Ejecutar(File.ReadAllText(script))
                If r.Error IsNot Nothing Then Console.Error.WriteLine(script & ": " & r.Error) : Return 1
            Next
        End Using
        Dim escucha As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        escucha.Start()
        Console.WriteLine("Escuchando en 127.0.0.1:" & args(0))
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Dim hilo As New Threading.Thread(Sub() Atender(cliente))
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Function

    Sub Borrar()
        For Each f In {"", "-wal", "-shm"}
            File.Delete(Archivo & f)
        Next
    End Sub

    Sub Atender(cliente As TcpClient)
        Try
            Using sesion As New Sesion(), s = cliente.GetStream()
                Dim tipo, estado As Byte
                Dim m = LeerMensaje(s, tipo, estado)
                While m IsNot Nothing
                    If (estado And &H8) <> 0 Then sesion.Reiniciar()
                    ' Any other packet type, such as an attention (0x06) sent to cancel a request,
                    ' gets no reply here, whereas SQL Server answers an attention with a DONE
                    ' token that acknowledges it.
                    Select Case tipo
                        Case &H12 : Enviar(s, Prelogin())
                        ' Any login is accepted and the login packet is never read, so no user or
                        ' password is checked, unlike SQL Server, which authenticates it.
                        Case &H10 : Enviar(s, Login())
                        Case &H1 : Enviar(s, sesion.Ejecutar(Encoding.Unicode.GetString(m, Cabeceras(m), m.Length - Cabeceras(m))).Bytes)
                        Case &HE : Enviar(s, sesion.Transaccion(m, Cabeceras(m)).Bytes)
                    End Select
                    m = LeerMensaje(s, tipo, estado)
                End While
            End Using
        Catch ex As IOException
        Finally
            cliente.Close()
        End Try
    End Sub

    ' Length of ALL_HEADERS, which opens every SQL batch and transaction request.
    Function Cabeceras(m As Byte()) As Integer
        Return BitConverter.ToInt32(m, 0)
    End Function

    ' A request may span several packets; the status bit 0x01 ends it.
    Function LeerMensaje(s As Stream, ByRef tipo As Byte, ByRef estado As Byte) As Byte()
        Dim datos As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            If s.ReadAtLeast(cabecera, 8, False) < 8 Then Return Nothing
            Dim cuerpo(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            s.ReadExactly(cuerpo)
            datos.Write(cuerpo)
            If datos.Length = cuerpo.Length Then tipo = cabecera(0) : estado = cabecera(1)
        Loop Until (cabecera(1) And 1) <> 0
        Return datos.ToArray()
    End Function

    Sub Enviar(s As Stream, datos As Byte())
        Dim numero As Byte = 1
        For i = 0 To Math.Max(datos.Length - 1, 0) Step 4088
            Dim largo = Math.Min(4088, datos.Length - i)
            Dim ultimo = i + largo >= datos.Length
            ' The SPID bytes of every packet header stay 0 here, while SQL Server puts the
            ' session's process id there.
            s.Write(New Byte() {&H4, If(ultimo, 1, 0), CByte((largo + 8) >> 8), CByte((largo + 8) And 255), 0, 0, numero, 0})
            s.Write(datos, i, largo)
            numero = CByte((numero + 1) And 255)
        Next
    End Sub

    ' Options VERSION, ENCRYPTION (0x02: not supported), INSTOPT, THREADID, MARS.
    Function Prelogin() As Byte()
        Return {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                16, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    Function Login() As Byte()
        Dim r As New Respuesta
        Dim programa = Encoding.Unicode.GetBytes("ServidorSql")
        r.W.Write(CByte(&HAD))
        r.W.Write(CUShort(10 + programa.Length))
        r.W.Write(New Byte() {1, &H74, 0, 0, 4, CByte(programa.Length \ 2)})
        r.W.Write(programa)
        r.W.Write(New Byte() {16, 0, 0, 0})
        r.Done(0, 0, 0)
        Return r.Bytes
    End Function
End Module

' The tokens of one reply: result sets, row counts, transaction changes and errors.
Public Class Respuesta
    Private ReadOnly datos As New MemoryStream
    Public ReadOnly W As New BinaryWriter(datos, Encoding.Unicode)
    Public [Error] As String

    Public ReadOnly Property Bytes As Byte()
        Get
            Return datos.ToArray()
        End Get
    End Property

    Public Sub Done(estado As Integer, comando As Integer, filas As Long)
        W.Write(CByte(&HFD))
        W.Write(CUShort(estado))
        W.Write(CUShort(comando))
        W.Write(filas)
    End Sub

    Public Sub Fallo(numero As Integer, mensaje As String)
        [Error] = mensaje
        W.Write(CByte(&HAA))
        W.Write(CUShort(14 + 2 * mensaje.Length))
        W.Write(numero)
        W.Write(New Byte() {1, 16})
        W.Write(CUShort(mensaje.Length))
        W.Write(Encoding.Unicode.GetBytes(mensaje))
        W.Write(New Byte() {0, 0})
        W.Write(0)
        Done(2, 0, 0)
    End Sub

    ' ENVCHANGE of the transaction: 8 begin, 9 commit, 10 rollback.
    Public Sub Cambio(tipo As Byte, nuevo As Byte(), viejo As Byte())
        W.Write(CByte(&HE3))
        W.Write(CUShort(3 + nuevo.Length + viejo.Length))
        W.Write(New Byte() {tipo, CByte(nuevo.Length)})
        W.Write(nuevo)
        W.Write(CByte(viejo.Length))
        W.Write(viejo)
    End Sub

    ' One result set; a column holds dates, numbers or text as its values do.
    Public Sub Tabla(nombres As String(), fechas As Boolean(), filas As List(Of Object()))
        Dim tipos(nombres.Length - 1) As Byte
        W.Write(CByte(&H81))
        W.Write(CUShort(nombres.Length))
        For k = 0 To nombres.Length - 1
            ' Every integer column goes out as an 8-byte intn and text as nvarchar(4000), whatever
            ' the column was declared as, unlike SQL Server, which describes each column by its
            ' declared type.
            tipos(k) = If(fechas(k), &H6F, &H26)
            For Each fila In filas
                If TypeOf fila(k) Is String AndAlso Not fechas(k) Then tipos(k) = &HE7
                If TypeOf fila(k) Is Double AndAlso tipos(k) = &H26 Then tipos(k) = &H6D
            Next
            W.Write(0)
            W.Write(CUShort(1))
            W.Write(tipos(k))
            If tipos(k) = &HE7 Then W.Write(CUShort(8000)) : W.Write(New Byte() {9, 4, &HD0, 0, &H34}) Else W.Write(CByte(8))
            W.Write(CByte(nombres(k).Length))
            W.Write(Encoding.Unicode.GetBytes(nombres(k)))
        Next
        For Each fila In filas
            W.Write(CByte(&HD1))
            For k = 0 To nombres.Length - 1
                Dim v = fila(k)
                If tipos(k) = &HE7 Then
                    If v Is Nothing Then W.Write(UShort.MaxValue) : Continue For
                    Dim texto = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                    W.Write(CUShort(texto.Length))
                    W.Write(texto)
                ElseIf v Is Nothing Then
                    W.Write(CByte(0))
                Else
                    W.Write(CByte(8))
                    If tipos(k) = &H26 Then W.Write(CLng(v))
                    If tipos(k) = &H6D Then W.Write(CDbl(v))
                    If tipos(k) = &H6F Then
                        Dim d = Sesion.LeerFecha(v)
                        W.Write((d.Date - New Date(1900, 1, 1)).Days)
                        W.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                    End If
                End If
            Next
        Next
        Done(&H11, &HC1, filas.Count)
    End Sub
End Class
