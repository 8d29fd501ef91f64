Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
''' <summary>
''' Reads and writes user accounts, systems, modules and per-user module permissions in a SQL Server
''' database through one connection, command and transaction held in fields. Each write method opens
''' the connection with ser.Abrir, starts a named ReadCommitted transaction, binds the shared
''' command to it, runs one SQL batch, commits and returns True. On an exception it rolls back by
''' name and returns False, and ser.Cerrar runs in Finally. Because connection, command,
''' transaction, reader and adapter are fields, calls on one instance must not overlap. The two
''' lookup methods refill and return the same DataTable objects, so a result held from an earlier
''' call changes on the next one.
''' </summary>
Public Class sentUsuarios
    Private funcion As New Funcion.Funcion
    Private ser As New BD.ABD
    Private sqlc As New SqlConnection
    ''' <summary>
    ''' Every method reuses this command and sets Connection and CommandText before running it. The
    ''' write methods also attach the current transaction to it.
    ''' </summary>
    Private cmd As New SqlCommand
    ''' <summary>
    ''' Replaced by each write method. The rollback handlers read its Connection to decide their
    ''' early return.
    ''' </summary>
    Private myTrans As SqlTransaction
    Private sql As String
    ''' <summary>
    ''' DsRecorrerCodigo returns this same instance on each call, after emptying its rows.
    ''' </summary>
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Private dr As SqlDataReader
    Private da As SqlDataAdapter

    ''' <summary>
    ''' Adds a user whose code is one above the highest CODUSUARIO in the table. ISNULL turns the
    ''' null MAX of an empty table into 0, so the first user gets 1; with codes 1, 2 and 7 present,
    ''' the new code is 8. Nivel and CodEmpresa are written into the text as numbers, and the text
    ''' values go as parameters with Nothing replaced by "".
    ''' </summary>
    Public Function Insertar(ByVal DescripcionUsuario As String, ByVal Contraseña As String, ByVal Nivel As Integer, ByVal UsuarioGra As String, ByVal CodEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The code and the insert are computed in one batch inside the transaction. FECGRA
            ' comes from the server clock, not the client.
            sql = "DECLARE @CODIGO AS NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODUSUARIO), 0) + 1 FROM USUARIO) INSERT INTO USUARIO(CODUSUARIO, DESUSUARIO, PASSUSUARIO, NIVELCUENTA, USUGRA,  CODEMPRESA, FECGRA)  VALUES (@CODIGO, @DESUSUARIO, @PASSUSUARIO, " & Nivel & ", @USUGRA, " & CodEmpresa & ", GETDATE())"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESUSUARIO", If(DescripcionUsuario, ""))
            ' The stored password is the result of funcion.ColocaClave, not the text the caller
            ' passed.
            cmd.Parameters.AddWithValue("@PASSUSUARIO", funcion.ColocaClave(If(Contraseña, "")))
            cmd.Parameters.AddWithValue("@USUGRA", If(UsuarioGra, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                ' Rolls back by the name given to BeginTransaction. Only a SqlException from
                ' Rollback is caught here; any other exception type thrown by it leaves the method
                ' after Finally runs.
                myTrans.Rollback("InsertarUsuario")
            Catch sqlex As SqlException
                ' Both branches end in False, so the check changes only which Return is reached.
                If Not (myTrans.Connection Is Nothing) Then
                    Return False
                End If
            End Try
            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the description, encoded password, level, recorder and timestamp of the row matched
    ''' by company and user code. If no row matches, it still commits and returns True. Unlike
    ''' Insertar, UsuarioGra is numeric here, and a failure shows ex.ToString in a message box
    ''' before returning False.
    ''' </summary>
    Public Function Modificar(ByVal CodigoUsuario As Long, ByVal DescripcionUsuario As String, ByVal Contrasena As String, ByVal Nivel As Integer, ByVal UsuarioGra As Long, ByVal CodEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "UPDATE USUARIO SET DESUSUARIO = @DESUSUARIO,  PASSUSUARIO = @PASSUSUARIO, NIVELCUENTA = " & Nivel & ",  USUGRA = " & UsuarioGra & ", FECGRA = GETDATE()  WHERE CODEMPRESA  = " & CodEmpresa & " AND CODUSUARIO = " & CodigoUsuario & " "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESUSUARIO", If(DescripcionUsuario, ""))
            cmd.Parameters.AddWithValue("@PASSUSUARIO", funcion.ColocaClave(If(Contrasena, "")))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarUsuario")
            Catch
                If Not (myTrans.Connection Is Nothing) Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the user row matched by both company and user code. It returns True even when
    ''' nothing matched.
    ''' </summary>
    Public Function Eliminar(ByVal codigoUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "DELETE FROM USUARIO WHERE CODEMPRESA = " & codEmpresa & " AND CODUSUARIO = " & codigoUsuario & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarUsuario")
            Catch
                If Not (myTrans.Connection Is Nothing) Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function
    ''' <summary>
    ''' Lists the user codes of the company whose code is passed. On a failure the message box is
    ''' shown, and the table is still returned, empty or with whatever rows Fill had added.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable
        ' Only rows are removed, so the columns from an earlier fill stay and Fill adds rows to
        ' them by column name.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODUSUARIO FROM USUARIO WHERE CODEMPRESA = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function
    ''' <summary>
    ''' Fetches description, stored password and level for one user code, matched across all
    ''' companies. RTRIM strips trailing blanks; applied to NIVELCUENTA, it makes that column come
    ''' back as text.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigoUsuario As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT RTRIM(U.DESUSUARIO) AS DESUSUARIO, RTRIM(U.PASSUSUARIO) AS PASSUSUARIO, RTRIM(U.NIVELCUENTA)AS NIVELCUENTA FROM USUARIO U WHERE U.CODUSUARIO = " & codigoUsuario & " ORDER BY DESUSUARIO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function
    ''' <summary>
    ''' Adds a module only if no module with the same description exists for that system and
    ''' company. When one exists, the batch inserts nothing, yet it commits and returns True, so
    ''' True does not prove a row was added.
    ''' </summary>
    Public Function InsertarModulos(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal sistema As Long, ByVal modulo As String) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarModulo")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' @CODIGO is taken from the highest CODMODULO over the whole MODULOS table, whatever
            ' the company. With modules 1 to 4 in any company, the next one gets 5.
            sql = "DECLARE @CODIGO AS NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODMODULO), 0) + 1 FROM MODULOS) IF NOT EXISTS(SELECT DESMODULO FROM MODULOS WHERE CODSISTEMAS = " & sistema & " AND DESMODULO = @DESMODULO AND CODEMPRESA = " & codEmpresa & ") " & vbCrLf & "BEGIN " & vbCrLf & "   INSERT INTO MODULOS(CODMODULO, CODSISTEMAS, CODEMPRESA, DESMODULO, USUARIO, FECGRA)    VALUES (@CODIGO, " & sistema & ", " & codEmpresa & ", @DESMODULO,    " & codUsuario & ", GETDATE()) END"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESMODULO", If(modulo, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarModulo")
            Catch sqlex As SqlException
                If Not (myTrans.Connection Is Nothing) Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as InsertarModulos, keyed on NUMSISTEMAS and company. A duplicate number leaves
    ''' the table unchanged but still returns True.
    ''' </summary>
    Public Function InsertarSistemas(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal numSistema As String, ByVal desSistema As String) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarSistema")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "DECLARE @CODIGO AS NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODSISTEMAS), 0) + 1 FROM SISTEMAS) IF NOT EXISTS(SELECT DESSISTEMAS FROM SISTEMAS WHERE NUMSISTEMAS = @NUMSISTEMAS AND CODEMPRESA = " & codEmpresa & ") " & vbCrLf & "BEGIN " & vbCrLf & "   INSERT INTO SISTEMAS(CODSISTEMAS, NUMSISTEMAS, CODEMPRESA, DESSISTEMAS, CODUSUARIO, FECGRA)    VALUES (@CODIGO, @NUMSISTEMAS, " & codEmpresa & ", @DESSISTEMAS,    " & codUsuario & ", GETDATE()) END"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMSISTEMAS", If(numSistema, ""))
            cmd.Parameters.AddWithValue("@DESSISTEMAS", If(desSistema, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarSistema")
            Catch sqlex As SqlException
                If Not (myTrans.Connection Is Nothing) Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Returns CodModulo when a MODULOUSUARIO row exists for that module, user and company, and 0
    ''' otherwise. CodSistema does not appear in the query. There is no outer Catch, so an error
    ''' from ExecuteReader propagates to the caller after the connection is closed.
    ''' </summary>
    Public Function ExisteModuloUsuario(ByVal CodSistema As Long, ByVal CodUsuario As Long, ByVal CodModulo As Long, ByVal CodEmpresa As Long) As Long
        Dim Codigo As Long
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT MAX(CODMODULO) as CODIGO FROM MODULOUSUARIO WHERE CODMODULO = " & CodModulo & " AND CODUSUARIO = " & CodUsuario & " AND CODEMPRESA = " & CodEmpresa & " "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            dr = cmd.ExecuteReader
            Try
                ' MAX without GROUP BY always yields one row, so Read succeeds. When nothing
                ' matched, that row holds NULL.
                dr.Read()
                ' Assigning a DBNull to a Long throws, and the Catch below turns that into 0. For
                ' example, module 3 with no row gives 0, and module 3 with a row gives 3.
                Codigo = dr.Item("CODIGO")
            Catch
                Codigo = 0
            Finally
                ' The reader is closed before Finally closes the connection.
                dr.Close()
            End Try

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return Codigo
    End Function
    ''' <summary>
    ''' Overwrites all nine permission flags of the row matched by module and user code. Each flag
    ''' is written into the SQL as the integer passed.
    ''' </summary>
    Public Function ModificarModuloUsuario(ByVal CodModulo As Long, ByVal CodUsuario As Long, ByVal ModSelect As Integer, ByVal ModInsert As Integer, ByVal ModUpdate As Integer, ByVal ModDelete As Integer, ByVal ModPrint As Integer, ByVal ModVencidas As Integer, ByVal ModLimiteCredito As Integer, ByVal ModDescuentos As Integer, ByVal ModAnular As Integer, ByVal CodEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarModuloUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' SELECT, INSERT, UPDATE, DELETE, PRINT and DESC are reserved words in T-SQL, so those
            ' column names need brackets.
            sql = "UPDATE MODULOUSUARIO SET [SELECT] = " & ModSelect & ",  [INSERT] = " & ModInsert & ", [UPDATE] = " & ModUpdate & ",  [DELETE] = " & ModDelete & ", [PRINT] = " & ModPrint & ",  VENCIDAS = " & ModVencidas & ", LIMITECREDITO = " & ModLimiteCredito & ",   [DESC] = " & ModDescuentos & ", ANULAR = " & ModAnular & " WHERE CODMODULO = " & CodModulo & " AND CODUSUARIO = " & CodUsuario & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarModuloUsuario")
            Catch
                If Not (myTrans.Connection Is Nothing) Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Inserts one permission row with all flags and the server timestamp, with no check for an
    ''' existing row. ExisteModuloUsuario reports whether a row for that module, user and company is
    ''' already there.
    ''' </summary>
    Public Function InsertarModuloUsuario(ByVal CodModulo As Long, ByVal CodUsuario As Long, ByVal ModSelect As Integer, ByVal ModInsert As Integer, ByVal ModUpdate As Integer, ByVal ModDelete As Integer, ByVal ModPrint As Integer, ByVal ModVencidas As Integer, ByVal ModLimiteCredito As Integer, ByVal ModDescuentos As Integer, ByVal ModAnular As Integer, ByVal CodEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarModuloUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "INSERT INTO MODULOUSUARIO(CODUSUARIO, CODEMPRESA, CODMODULO, [SELECT], [INSERT], [UPDATE], [DELETE], [PRINT], VENCIDAS, LIMITECREDITO, [DESC], ANULAR, FECGRA) VALUES (" & CodUsuario & ", " & CodEmpresa & ", " & CodModulo & ", " & ModSelect & ", " & ModInsert & ", " & ModUpdate & ", " & ModDelete & ", " & ModPrint & ", " & ModVencidas & ", " & ModLimiteCredito & ", " & ModDescuentos & ", " & ModAnular & ",GETDATE()) "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarModuloUsuario")
            Catch sqlex As SqlException
                If Not (myTrans.Connection Is Nothing) Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Removes the permission row matched by module, user and company. A failure is shown in a
    ''' message box before False is returned.
    ''' </summary>
    Public Function EliminarModuloUsuario(ByVal codigoUsuario As Long, ByVal codModulo As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarModuloUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "DELETE FROM MODULOUSUARIO WHERE CODMODULO = " & codModulo & " AND  CODUSUARIO = " & codigoUsuario & " AND CODEMPRESA = " & codEmpresa & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception

            Try
                myTrans.Rollback("EliminarModuloUsuario")
            Catch
                If Not (myTrans.Connection Is Nothing) Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Sets one permission column, chosen by name at run time, to the given integer for the row
    ''' matched by module, user and company.
    ''' </summary>
    Public Function ModificarModuloPermiso(ByVal CodModulo As Long, ByVal CodUsuario As Long, ByVal columna As String, ByVal permiso As Integer, ByVal CodEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarModuloPermiso")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' A column name cannot be sent as a SQL parameter, so it is checked before being put
            ' into the text. The name may be an optional "[", word characters, then an optional
            ' "]". "[SELECT]" and "VENCIDAS" pass. "A B" or "X;Y" throw, which takes the Catch
            ' path: rollback, message box, False.
            If Not Regex.IsMatch(If(columna, ""), "^\[?\w+\]?$") Then
                Throw New ArgumentException("Columna no válida: " & columna)
            End If
            sql = "UPDATE MODULOUSUARIO SET " & columna & " = " & permiso & "  WHERE CODMODULO = " & CodModulo & " AND CODUSUARIO = " & CodUsuario & " AND CODEMPRESA = " & CodEmpresa & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarModuloPermiso")
            Catch
                If Not (myTrans.Connection Is Nothing) Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Sets a new password in the CONTRASEÑA column, not PASSUSUARIO, which Modificar writes. It
    ''' also sets the recorder, the timestamp and an expiry date. DescripcionUsuario and Nivel do
    ''' not enter the statement. The transaction carries the same name Modificar uses, and the
    ''' rollback below refers to that name.
    ''' </summary>
    Public Function ModificarContraseña(ByVal CodigoUsuario As Long, ByVal DescripcionUsuario As String, ByVal Contrasena As String, ByVal Nivel As Integer, ByVal UsuarioGra As Long, ByVal CodEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarUsuario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The password goes through funcion.ColocaClave on the client and then through
            ' dbo.fnColocaClave in the query. The expiry is today plus frecuencia days, or 30 days
            ' when frecuencia is null, stored as dd/mm/yyyy text by style 103. A frecuencia of 15
            ' gives the date 15 days after the update.
            sql = "UPDATE USUARIO SET CONTRASEÑA = " & _
             " (SELECT dbo.fnColocaClave(@CONTRASENA)), " & _
             " USUGRA = " & UsuarioGra & ", FECGRA = GETDATE(), " & _
             " fechacaducidad= convert(varchar(10),dateadd(day,isnull(frecuencia,30),GETDATE()),103) " & _
             " WHERE CODEMPRESA  = " & CodEmpresa & " AND CODUSUARIO = " & CodigoUsuario & " "
            cmd.Parameters.Clear()
            ' Nothing is replaced by "" before encoding, so a missing password is encoded as an
            ' empty string rather than sent as a null.
            cmd.Parameters.AddWithValue("@CONTRASENA", funcion.ColocaClave(If(Contrasena, "")))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarUsuario")
            Catch
                If Not (myTrans.Connection Is Nothing) Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
End Class
