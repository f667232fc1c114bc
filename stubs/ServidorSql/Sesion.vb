' Part of the SQL Server stand-in: one client connection. It reads each T-SQL batch with ScriptDom,
' runs the control flow, variables and cursors itself and hands every query to SQLite, with the
' variables bound as parameters and the T-SQL functions that SQLite lacks rewritten to its own.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Public Class Sesion
    Implements IDisposable

    Private Class Variable
        Public Tipo As DataTypeReference
        Public Valor As Object
    End Class

    Private Class Cursor
        Public Consulta As SelectStatement
        Public Filas As List(Of Object())
        Public Posicion As Integer
    End Class

    Private Class ErrorSql
        Inherits Exception
        Public ReadOnly Numero As Integer
        Public Sub New(numero As Integer, mensaje As String)
            MyBase.New(mensaje)
            Me.Numero = numero
        End Sub
    End Class

    ' The nodes that SQLite cannot read as they are, by their first token.
    Private Class Recolector
        Inherits TSqlFragmentVisitor
        Public ReadOnly Nodos As New Dictionary(Of Integer, TSqlFragment)
        Private Sub Agregar(n As TSqlFragment)
            Nodos.TryAdd(n.FirstTokenIndex, n)
        End Sub
        Public Overrides Sub Visit(n As VariableReference)
            Agregar(n)
        End Sub
        Public Overrides Sub Visit(n As GlobalVariableExpression)
            Agregar(n)
        End Sub
        Public Overrides Sub Visit(n As ConvertCall)
            Agregar(n)
        End Sub
        Public Overrides Sub Visit(n As CastCall)
            If Sesion.EsFecha(n.DataType) Then Agregar(n)
        End Sub
        Public Overrides Sub Visit(n As FunctionCall)
            If n.FunctionName.Value.Equals("ISNULL", StringComparison.OrdinalIgnoreCase) Then Agregar(n)
        End Sub
    End Class

    Private Shared ReadOnly Formatos As String() = {"yyyy-MM-dd'T'HH:mm:ss.FFF", "d/M/yyyy"}
    Private Shared siguiente As Long
    Private ReadOnly descriptor As Byte() = BitConverter.GetBytes(Threading.Interlocked.Increment(siguiente))
    Private ReadOnly cn As New SqliteConnection("Data Source=" & Programa.Archivo & ";Pooling=False")
    Private ReadOnly cursores As New Dictionary(Of String, Cursor)(StringComparer.OrdinalIgnoreCase)
    Private estadoFetch As Long = -1
    Private variables As Dictionary(Of String, Variable)
    Private tokens As IList(Of TSqlParserToken)
    Private nodos As Dictionary(Of Integer, TSqlFragment)

    Public Sub New()
        cn.Open()
        Sql("PRAGMA journal_mode=WAL")
        cn.CreateFunction(Of Object)("getdate", Function() Iso(Now))
        cn.CreateFunction(Of Object, Object)("fecha", Function(x) If(Nulo(x), Nothing, Iso(LeerFecha(x))))
        cn.CreateFunction(Of Object, Object, Object, Object)("convierte", AddressOf Convierte)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cn.Dispose()
    End Sub

    ' A pooled connection handed out again starts without the transaction and cursors it left.
    Public Sub Reiniciar()
        If SQLitePCL.raw.sqlite3_get_autocommit(cn.Handle) = 0 Then Sql("ROLLBACK")
        cursores.Clear()
    End Sub

    Public Function Ejecutar(texto As String) As Respuesta
        Dim r As New Respuesta
        Try
            Dim errores As IList(Of ParseError) = Nothing
            Dim script = DirectCast(New TSql160Parser(True).Parse(New StringReader(texto), errores), TSqlScript)
            ' Every parse error is reported as number 102 with the parser's message, whereas SQL
            ' Server numbers it by the kind of error.
            If errores.Count > 0 Then Throw New ErrorSql(102, errores(0).Message)
            tokens = script.ScriptTokenStream
            Dim recolector As New Recolector
            script.Accept(recolector)
            nodos = recolector.Nodos
            For Each lote In script.Batches
                variables = New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
                For Each sentencia In lote.Statements
                    Ejecuta(sentencia, r)
                Next
            Next
            r.Done(0, 0, 0)
        Catch ex As Exception
            r.Fallo(If(TypeOf ex Is ErrorSql, DirectCast(ex, ErrorSql).Numero, 50000), ex.Message)
        End Try
        Return r
    End Function

    ' A transaction-manager request: 5 begin, 7 commit, 8 rollback.
    Public Function Transaccion(m As Byte(), i As Integer) As Respuesta
        Dim r As New Respuesta
        Try
            Select Case BitConverter.ToUInt16(m, i)
                Case 5 : Sql("BEGIN") : r.Cambio(8, descriptor, {})
                Case 7 : Sql("COMMIT") : r.Cambio(9, {}, descriptor)
                Case 8 : Sql("ROLLBACK") : r.Cambio(10, {}, descriptor)
            End Select
            r.Done(0, 0, 0)
        Catch ex As SqliteException
            r.Fallo(3903, ex.Message)
        End Try
        Return r
    End Function

    Private Sub Ejecuta(sentencia As TSqlStatement, r As Respuesta)
        Select Case True
            Case TypeOf sentencia Is DeclareVariableStatement
                For Each d In DirectCast(sentencia, DeclareVariableStatement).Declarations
                    ' An initial value given in DECLARE is ignored, so the variable starts as
                    ' null, and a repeated name is silently kept; SQL Server assigns that value
                    ' and rejects the repeated name.
                    variables.TryAdd(d.VariableName.Value, New Variable With {.Tipo = d.DataType})
                Next
            Case TypeOf sentencia Is DeclareCursorStatement
                Dim d = DirectCast(sentencia, DeclareCursorStatement)
                If Not cursores.TryAdd(d.Name.Value, New Cursor With {.Consulta = d.CursorDefinition.Select}) Then
                    Throw New ErrorSql(16915, "A cursor with the name '" & d.Name.Value & "' already exists.")
                End If
            Case TypeOf sentencia Is OpenCursorStatement
                Dim c = Buscar(DirectCast(sentencia, OpenCursorStatement).Cursor)
                Dim cmd = Comando()
                cmd.CommandText = Texto(c.Consulta, cmd)
                c.Filas = Leer(cmd, Nothing, Nothing)
                c.Posicion = 0
            Case TypeOf sentencia Is FetchCursorStatement
                Dim f = DirectCast(sentencia, FetchCursorStatement)
                Dim c = Buscar(f.Cursor)
                If c.Filas Is Nothing Then Throw New ErrorSql(16917, "Cursor is not open.")
                ' The direction named in FETCH is ignored and each FETCH takes the next row,
                ' unlike SQL Server, which honours PRIOR, FIRST and the other directions of a
                ' scroll cursor.
                estadoFetch = If(c.Posicion < c.Filas.Count, 0, -1)
                If estadoFetch = 0 Then
                    For k = 0 To f.IntoVariables.Count - 1
                        Asignar(f.IntoVariables(k).Name, c.Filas(c.Posicion)(k))
                    Next
                    c.Posicion += 1
                End If
            Case TypeOf sentencia Is CloseCursorStatement
                Buscar(DirectCast(sentencia, CloseCursorStatement).Cursor).Filas = Nothing
            Case TypeOf sentencia Is DeallocateCursorStatement
                Dim c = DirectCast(sentencia, DeallocateCursorStatement).Cursor
                Buscar(c)
                cursores.Remove(c.Name.Value)
            Case TypeOf sentencia Is WhileStatement
                Dim w = DirectCast(sentencia, WhileStatement)
                Do
                    Dim cmd = Comando()
                    If CLng(Evalua("CASE WHEN " & Texto(w.Predicate, cmd) & " THEN 1 ELSE 0 END", cmd)) = 0 Then Exit Do
                    Ejecuta(w.Statement, r)
                Loop
            Case TypeOf sentencia Is BeginEndBlockStatement
                For Each s In DirectCast(sentencia, BeginEndBlockStatement).StatementList.Statements
                    Ejecuta(s, r)
                Next
            Case TypeOf sentencia Is SetVariableStatement
                Dim s = DirectCast(sentencia, SetVariableStatement)
                Dim cmd = Comando()
                Asignar(s.Variable.Name, Evalua(Texto(s.Expression, cmd), cmd))
            Case TypeOf sentencia Is BeginTransactionStatement
                Sql("BEGIN")
            Case TypeOf sentencia Is SelectStatement
                Dim cmd = Comando()
                cmd.CommandText = Texto(sentencia, cmd)
                Dim nombres As String() = Nothing, fechas As Boolean() = Nothing
                Dim filas = Leer(cmd, nombres, fechas)
                r.Tabla(nombres, fechas, filas)
            Case Else
                Dim cmd = Comando()
                Dim u = TryCast(sentencia, UpdateStatement)
                cmd.CommandText = If(u IsNot Nothing AndAlso u.UpdateSpecification.FromClause IsNot Nothing,
                                     Actualizacion(u.UpdateSpecification, cmd), Texto(sentencia, cmd))
                r.Done(&H11, &HC3, cmd.ExecuteNonQuery())
        End Select
    End Sub

    ' UPDATE T SET ... FROM A, B, T X WHERE ...: SQL Server binds T to its alias X in FROM; SQLite
    ' reads it as UPDATE T AS X SET ... FROM A, B WHERE ...
    Private Function Actualizacion(u As UpdateSpecification, cmd As SqliteCommand) As String
        Dim destino = DirectCast(u.Target, NamedTableReference).SchemaObject.BaseIdentifier.Value
        Dim propia = u.FromClause.TableReferences.OfType(Of NamedTableReference)().First(
            Function(t) t.SchemaObject.BaseIdentifier.Value.Equals(destino, StringComparison.OrdinalIgnoreCase))
        Dim otras = u.FromClause.TableReferences.Where(Function(t) t IsNot propia).Select(Function(t) Texto(t, cmd))
        Return "UPDATE " & destino & " AS " & propia.Alias.Value &
               " SET " & Texto(u.SetClauses.First().FirstTokenIndex, u.SetClauses.Last().LastTokenIndex, cmd) &
               " FROM " & String.Join(", ", otras) & If(u.WhereClause Is Nothing, "", " " & Texto(u.WhereClause, cmd))
    End Function

    Private Function Buscar(c As CursorId) As Cursor
        Dim cursor As Cursor = Nothing
        If Not cursores.TryGetValue(c.Name.Value, cursor) Then
            Throw New ErrorSql(16916, "A cursor with the name '" & c.Name.Value & "' does not exist.")
        End If
        Return cursor
    End Function

    Private Function Comando() As SqliteCommand
        Return cn.CreateCommand()
    End Function

    Private Sub Sql(texto As String)
        Dim cmd = Comando()
        cmd.CommandText = texto
        cmd.ExecuteNonQuery()
    End Sub

    Private Function Evalua(expresion As String, cmd As SqliteCommand) As Object
        cmd.CommandText = "SELECT " & expresion
        Dim v = cmd.ExecuteScalar()
        Return If(Nulo(v), Nothing, v)
    End Function

    Private Function Leer(cmd As SqliteCommand, ByRef nombres As String(), ByRef fechas As Boolean()) As List(Of Object())
        Dim filas As New List(Of Object())
        Using lector = cmd.ExecuteReader()
            nombres = Enumerable.Range(0, lector.FieldCount).Select(Function(k) lector.GetName(k)).ToArray()
            fechas = Enumerable.Range(0, lector.FieldCount).Select(Function(k) lector.GetDataTypeName(k).ToUpperInvariant().Contains("DATE")).ToArray()
            While lector.Read()
                filas.Add(Enumerable.Range(0, lector.FieldCount).Select(Function(k) If(lector.IsDBNull(k), Nothing, lector.GetValue(k))).ToArray())
            End While
        End Using
        Return filas
    End Function

    ' The variable takes the value as its declared type holds it.
    Private Sub Asignar(nombre As String, valor As Object)
        Dim v As Variable = Nothing
        If Not variables.TryGetValue(nombre, v) Then Throw New ErrorSql(137, "Must declare the scalar variable """ & nombre & """.")
        Dim tipo = TryCast(v.Tipo, SqlDataTypeReference)
        If valor IsNot Nothing AndAlso tipo IsNot Nothing Then
            If EsFecha(tipo) Then
                valor = Iso(LeerFecha(valor))
            ElseIf tipo.SqlDataTypeOption.ToString().EndsWith("Char") AndAlso tipo.Parameters.Count > 0 Then
                ' Text is cut to the declared length but a CHAR value is not padded with spaces to
                ' that length, as SQL Server pads it.
                Dim texto = Convert.ToString(valor, CultureInfo.InvariantCulture)
                valor = texto.Substring(0, Math.Min(texto.Length, CInt(tipo.Parameters(0).Value)))
            End If
        End If
        v.Valor = valor
    End Sub

    Private Function Texto(f As TSqlFragment, cmd As SqliteCommand) As String
        Return Texto(f.FirstTokenIndex, f.LastTokenIndex, cmd)
    End Function

    Private Function Texto(desde As Integer, hasta As Integer, cmd As SqliteCommand) As String
        Dim sb As New StringBuilder
        Dim i = desde
        While i <= hasta
            Dim n As TSqlFragment = Nothing
            If nodos.TryGetValue(i, n) AndAlso n.LastTokenIndex <= hasta Then
                sb.Append(Reescribe(n, cmd))
                i = n.LastTokenIndex + 1
            Else
                sb.Append(tokens(i).Text)
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Function Reescribe(n As TSqlFragment, cmd As SqliteCommand) As String
        Select Case True
            Case TypeOf n Is VariableReference
                Return Parametro(DirectCast(n, VariableReference).Name, cmd)
            Case TypeOf n Is GlobalVariableExpression
                Return Parametro(DirectCast(n, GlobalVariableExpression).Name, cmd)
            Case TypeOf n Is ConvertCall
                Dim c = DirectCast(n, ConvertCall)
                Dim largo = DirectCast(c.DataType, SqlDataTypeReference).Parameters.FirstOrDefault()
                Return "convierte(" & Texto(c.Parameter, cmd) & ", " & If(largo Is Nothing, "NULL", largo.Value) & ", " &
                       If(c.Style Is Nothing, "NULL", Texto(c.Style, cmd)) & ")"
            Case TypeOf n Is CastCall
                Return "fecha(" & Texto(DirectCast(n, CastCall).Parameter, cmd) & ")"
            Case Else
                Return "ifnull(" & String.Join(", ", DirectCast(n, FunctionCall).Parameters.Select(Function(p) Texto(p, cmd))) & ")"
        End Select
    End Function

    ' A variable reaches SQLite as a parameter bound by value.
    Private Function Parametro(nombre As String, cmd As SqliteCommand) As String
        Dim clave = "@" & nombre.Replace("@", "_").ToLowerInvariant()
        If cmd.Parameters.Contains(clave) Then Return clave
        Dim valor As Object
        ' @@FETCH_STATUS is the only global variable given a value; any other, such as @@ROWCOUNT,
        ' fails here as undeclared, unlike SQL Server.
        If nombre.Equals("@@FETCH_STATUS", StringComparison.OrdinalIgnoreCase) Then
            valor = estadoFetch
        ElseIf variables.ContainsKey(nombre) Then
            valor = variables(nombre).Valor
        Else
            Throw New ErrorSql(137, "Must declare the scalar variable """ & nombre & """.")
        End If
        cmd.Parameters.AddWithValue(clave, If(valor, DBNull.Value))
        Return clave
    End Function

    Friend Shared Function EsFecha(tipo As DataTypeReference) As Boolean
        ' Only DATETIME counts as a date here; variables and casts of DATE, SMALLDATETIME or
        ' DATETIME2 are not converted, unlike SQL Server, which converts to each of them.
        Return TypeOf tipo Is SqlDataTypeReference AndAlso DirectCast(tipo, SqlDataTypeReference).SqlDataTypeOption = SqlDataTypeOption.DateTime
    End Function

    Private Shared Function Nulo(x As Object) As Boolean
        Return x Is Nothing OrElse TypeOf x Is DBNull
    End Function

    ' Dates are held as ISO text; text in dd/mm/yyyy is read day first, as for a Spanish-language login.
    Friend Shared Function LeerFecha(x As Object) As Date
        Dim d As Date
        ' Only the ISO form with a T and d/M/yyyy are accepted; SQL Server also reads other forms,
        ' such as unseparated digits or a space before the time.
        If Date.TryParseExact(Convert.ToString(x, CultureInfo.InvariantCulture).Trim(), Formatos, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Throw New ErrorSql(241, "Conversion failed when converting date and/or time from character string.")
    End Function

    Private Shared Function Iso(d As Date) As String
        Return d.ToString(Formatos(0), CultureInfo.InvariantCulture)
    End Function

    ' CONVERT(CHAR(n), x, style): a date with style 103 becomes dd/mm/yyyy; the text is cut or padded to n.
    Private Shared Function Convierte(x As Object, largo As Object, estilo As Object) As Object
        If Nulo(x) Then Return Nothing
        Dim texto = Convert.ToString(x, CultureInfo.InvariantCulture)
        Dim d As Date
        ' Only style 103 changes the text; with any other style a date stays in the ISO form it is
        ' stored in, while SQL Server gives each style its own layout.
        If Date.TryParseExact(texto, Formatos(0), CultureInfo.InvariantCulture, DateTimeStyles.None, d) AndAlso Not Nulo(estilo) AndAlso Convert.ToInt32(estilo) = 103 Then
            texto = d.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        End If
        If Nulo(largo) Then Return texto
        Return texto.PadRight(CInt(largo)).Substring(0, CInt(largo))
    End Function
End Class
