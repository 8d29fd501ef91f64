' Stand-in for SQL Server, which can't be had here; it is not SQL Server. It speaks the part of
' SQL Server's protocol (TDS 7.4) that System.Data.SqlClient uses for sentUsuarios, turns the T-SQL
' that sentUsuarios and src/schema.sql send into SQLite's and hands it on to one SQLite database
' (Mono.Data.Sqlite) that lives as long as the process.
' Use: mono SqlServer.exe <schema file> [port]   (listens on 127.0.0.1, port 1433 by default)
Public Module Servidor
    ' Text between balanced parentheses, and one argument of a function call.
    Const Dentro As String = "(?>[^()]+|\((?<d>)|\)(?<-d>))*(?(d)(?!))"
    Const Argumento As String = "(?:[^(),]+|\(" & Dentro & "\))+"
    Const Opciones As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private db As SqliteConnection
    Private funciones As New Dictionary(Of String, Match)(StringComparer.OrdinalIgnoreCase)
    Private transaccion As Long

    Sub Main(ByVal args As String())
        Iniciar(args(0), If(args.Length > 1, CInt(args(1)), 1433))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ' Builds the database from the schema's batches (GO between them), then listens on 127.0.0.1.
    Public Sub Iniciar(ByVal esquema As String, ByVal puerto As Integer)
        db = New SqliteConnection("Data Source=:memory:")
        db.Open()
        For Each lote In Regex.Split(File.ReadAllText(esquema), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim funcion = Regex.Match(lote, "CREATE\s+FUNCTION\s+dbo\.(\w+)\s*\((.*?)\)\s*RETURNS.*?\bRETURN\s+(.*?)\s+END", Opciones)
            If funcion.Success Then
                funciones(funcion.Groups(1).Value) = funcion
            ElseIf lote.Trim <> "" Then
                Call New SqliteCommand(Traducir(lote), db).ExecuteNonQuery()
            End If
        Next
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Hilo(Sub()
                 Do
                     Dim cliente = oyente.AcceptTcpClient()
                     Hilo(Sub() Atender(cliente))
                 Loop
             End Sub)
    End Sub

    Private Sub Hilo(ByVal trabajo As Threading.ThreadStart)
        Dim t As New Threading.Thread(trabajo) With {.IsBackground = True}
        t.Start()
    End Sub

    ' T-SQL to SQLite: only what sentUsuarios and the schema use.
    Function Traducir(ByVal sql As String) As String
        sql = Regex.Replace(sql, "\bdbo\.(\w+)\s*\((" & Dentro & ")\)",
            Function(m)
                Dim funcion = funciones(m.Groups(1).Value)
                Dim cuerpo = funcion.Groups(3).Value
                Dim valores = Regex.Matches(m.Groups(2).Value, Argumento)
                Dim parametros = Regex.Matches(funcion.Groups(2).Value, "@\w+")
                For i = 0 To parametros.Count - 1
                    cuerpo = cuerpo.Replace(parametros(i).Value, "(" & valores(i).Value & ")")
                Next
                Return "(" & cuerpo & ")"
            End Function, Opciones)
        sql = Regex.Replace(sql, "DECLARE\s+(@\w+)\s+AS\s+\w+(?:\(\d+\))?\s+SET\s+\1\s*=\s*(\(" & Dentro & "\))(.*)",
            Function(m) m.Groups(3).Value.Replace(m.Groups(1).Value, m.Groups(2).Value), Opciones)
        sql = Regex.Replace(sql, "IF\s+NOT\s+EXISTS\s*(\(" & Dentro & "\))\s*BEGIN\s+(INSERT\s+INTO\s+\w+\s*\([^)]*\))\s*VALUES\s*\((" & Dentro & ")\)\s*END",
            "$2 SELECT $3 WHERE NOT EXISTS $1", Opciones)
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", Opciones)
        sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", Opciones)
        sql = Regex.Replace(sql, "\bdateadd\s*\(\s*day\s*,(" & Argumento & "),(" & Argumento & ")\)", "datetime($2,($1)||' days')", Opciones)
        Return Regex.Replace(sql, "\bconvert\s*\(\s*varchar\s*\(\d+\)\s*,(" & Argumento & "),\s*103\s*\)", "strftime('%d/%m/%Y',$1)", Opciones)
    End Function

    ' One client: reads each message of packets, answers it with packets of type 4.
    Private Sub Atender(ByVal cliente As TcpClient)
        Dim red = cliente.GetStream()
        Dim lector As New BinaryReader(red)
        Try
            Do
                Dim tipo As Byte, mensaje As New List(Of Byte), cabecera As Byte()
                Do
                    cabecera = lector.ReadBytes(8)
                    If cabecera.Length < 8 Then Exit Try
                    tipo = cabecera(0)
                    mensaje.AddRange(lector.ReadBytes(cabecera(2) * 256 + cabecera(3) - 8))
                Loop Until (cabecera(1) And 1) = 1
                Dim r As New BinaryReader(New MemoryStream(mensaje.ToArray()))
                Dim salida As New MemoryStream, w As New BinaryWriter(salida)
                ' Every client's request runs under one lock on one shared SQLite connection, so a
                ' BEGIN from one client also covers the other clients' statements; SQL Server
                ' keeps each transaction to its own connection.
                SyncLock db
                    Responder(tipo, r, w)
                End SyncLock
                Dim datos = salida.ToArray(), enviado = 0
                Do
                    Dim n = Math.Min(7992, datos.Length - enviado)
                    red.Write(New Byte() {4, If(enviado + n = datos.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}, 0, 8)
                    red.Write(datos, enviado, n)
                    enviado += n
                Loop While enviado < datos.Length
            Loop
        Catch ex As IOException
        Finally
            cliente.Close()
        End Try
    End Sub

    Private Sub Responder(ByVal tipo As Byte, ByVal r As BinaryReader, ByVal w As BinaryWriter)
        Select Case tipo
            Case &H12 ' PRELOGIN: VERSION, ENCRYPTION not supported
                w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 14, 0, 0, 0, 0, 0, 2})
            Case &H10 ' LOGIN7: any user
                CambioDeEntorno(w, 7, {9, 4, &HD0, 0, &H34}, {})
                Dim programa = Encoding.Unicode.GetBytes("SqlServer")
                w.Write(CByte(&HAD))
                w.Write(CShort(10 + programa.Length))
                w.Write(New Byte() {1, &H74, 0, 0, 4, programa.Length \ 2})
                w.Write(programa)
                w.Write(New Byte() {14, 0, 0, 0})
                Fin(w, 0, 0)
            Case Else
                r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
                If tipo = 1 Then ' SQL batch
                    Ejecutar(w, Encoding.Unicode.GetString(r.ReadBytes(CInt(r.BaseStream.Length))), {})
                ElseIf tipo = 3 Then ' RPC: sp_executesql, its statement, its declarations, then the parameters
                    r.ReadBytes(6)
                    Dim parametros As New List(Of String())
                    While r.BaseStream.Position < r.BaseStream.Length
                        Dim nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                        ' Every RPC parameter is read as NVARCHAR with a two-byte length, whatever
                        ' type the client declared; SQL Server accepts parameters of any declared
                        ' type.
                        r.ReadBytes(9) ' status, NVARCHAR, max length, collation
                        Dim largo = r.ReadUInt16()
                        parametros.Add({nombre, If(largo = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(largo)))})
                    End While
                    Ejecutar(w, parametros(0)(1), parametros.Skip(2))
                Else ' transaction manager: 5 begin, 7 commit, 8 rollback
                    Dim pedido = r.ReadUInt16()
                    Try
                        Call New SqliteCommand(If(pedido = 5, "BEGIN", If(pedido = 7, "COMMIT", "ROLLBACK")), db).ExecuteNonQuery()
                        If pedido = 5 Then
                            transaccion += 1
                            CambioDeEntorno(w, 8, BitConverter.GetBytes(transaccion), {})
                        Else
                            CambioDeEntorno(w, pedido + 2, {}, BitConverter.GetBytes(transaccion))
                        End If
                        Fin(w, 0, 0)
                    Catch ex As Exception
                        Fallo(w, ex)
                    End Try
                End If
        End Select
    End Sub

    ' Runs the statement on SQLite and writes its result set, or its row count, or its error.
    Private Sub Ejecutar(ByVal w As BinaryWriter, ByVal sql As String, ByVal parametros As IEnumerable(Of String()))
        Try
            Dim comando As New SqliteCommand(Traducir(sql), db)
            For Each p In parametros
                comando.Parameters.AddWithValue(p(0), p(1))
            Next
            Using lector = comando.ExecuteReader()
                Dim n = lector.FieldCount
                If n = 0 Then
                    Fin(w, &H10, Math.Max(lector.RecordsAffected, 0))
                    Return
                End If
                Dim filas As New List(Of Object()), entero = Enumerable.Repeat(True, n).ToArray()
                While lector.Read()
                    Dim fila(n - 1) As Object
                    For i = 0 To n - 1
                        ' Dates come back as text here; SQL Server sends them as datetime values.
                        fila(i) = If(TypeOf lector(i) Is DateTime, lector.GetString(i), lector(i))
                        If Not IsDBNull(fila(i)) AndAlso (TypeOf fila(i) Is String OrElse fila(i) <> Fix(fila(i))) Then entero(i) = False
                    Next
                    filas.Add(fila)
                End While
                w.Write(CByte(&H81))
                w.Write(CShort(n))
                For i = 0 To n - 1
                    w.Write(0)
                    w.Write(CShort(1))
                    ' Columns go out only as bigint or as nvarchar, chosen from the values read. A
                    ' column whose values are all whole numbers or NULL becomes bigint, and so
                    ' does every column of an empty result; SQL Server reports each column's
                    ' declared type.
                    w.Write(If(entero(i), New Byte() {&H26, 8}, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}))
                    w.Write(CByte(lector.GetName(i).Length))
                    w.Write(Encoding.Unicode.GetBytes(lector.GetName(i)))
                Next
                For Each fila In filas
                    w.Write(CByte(&HD1))
                    For i = 0 To n - 1
                        If IsDBNull(fila(i)) Then
                            w.Write(If(entero(i), New Byte() {0}, New Byte() {&HFF, &HFF}))
                        ElseIf entero(i) Then
                            w.Write(CByte(8))
                            w.Write(CLng(fila(i)))
                        Else
                            Dim texto = Encoding.Unicode.GetBytes(CStr(fila(i)))
                            w.Write(CUShort(texto.Length))
                            w.Write(texto)
                        End If
                    Next
                Next
                Fin(w, &H10, filas.Count)
            End Using
        Catch ex As Exception
            Fallo(w, ex)
        End Try
    End Sub

    Private Sub CambioDeEntorno(ByVal w As BinaryWriter, ByVal tipo As Byte, ByVal nuevo As Byte(), ByVal viejo As Byte())
        w.Write(CByte(&HE3))
        w.Write(CShort(3 + nuevo.Length + viejo.Length))
        w.Write(tipo)
        w.Write(CByte(nuevo.Length))
        w.Write(nuevo)
        w.Write(CByte(viejo.Length))
        w.Write(viejo)
    End Sub

    Private Sub Fin(ByVal w As BinaryWriter, ByVal estado As Short, ByVal filas As Long)
        w.Write(CByte(&HFD))
        w.Write(estado)
        w.Write(CShort(0))
        w.Write(filas)
    End Sub

    ' A SQLite error goes back as a SQL Server error, which SqlClient throws as SqlException.
    Private Sub Fallo(ByVal w As BinaryWriter, ByVal ex As Exception)
        Dim mensaje = Encoding.Unicode.GetBytes(ex.Message)
        w.Write(CByte(&HAA))
        w.Write(CShort(14 + mensaje.Length))
        ' Every error carries number 50000, state 1 and class 16 with SQLite's message; SQL Server
        ' sends each error's own number.
        w.Write(50000)
        w.Write(New Byte() {1, 16})
        w.Write(CShort(ex.Message.Length))
        w.Write(mensaje)
        w.Write(CShort(0))
        w.Write(0)
        Fin(w, 2, 0)
    End Sub
End Module
