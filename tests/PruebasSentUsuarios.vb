' Each job of sentUsuarios through the SQL Server stand-in, started in this process on src/schema.sql
' at the port of App.config's "BD". Each test works in a company (and module) of its own.
Public Class PruebasSentUsuarios
    ''' <summary>
    ''' Read once for the whole class; both the server's port and every query of the tests' own
    ''' depend on it.
    ''' </summary>
    Private Shared ReadOnly Conexion As String = Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString
    Private Const Permisos As String = "SELECT [SELECT], [INSERT], [UPDATE], [DELETE], [PRINT], VENCIDAS, LIMITECREDITO, [DESC], ANULAR FROM MODULOUSUARIO WHERE CODEMPRESA = @p0"
    Private ReadOnly usuarios As New sentUsuarios.sentUsuarios

    Shared Sub New()
        SqlServer.Servidor.Iniciar(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"), CInt(Conexion.Split(","c, ";"c)(1)))
    End Sub

    ' A query of the test's own: each row's values joined by spaces.
    Private Shared Function Consultar(ByVal sql As String, ByVal ParamArray valores() As Object) As String()
        Dim tabla As New DataTable
        Dim comando As New SqlCommand(sql, New SqlConnection(Conexion))
        For i = 0 To valores.Length - 1
            ' Every value goes as a string, so it reaches the server as NVARCHAR, named @p0, @p1,
            ' ... by position.
            comando.Parameters.AddWithValue("@p" & i, CStr(valores(i)))
        Next
        ' Fill opens and closes the connection itself. A statement with no result set, such as the
        ' UPDATE in the password test, gives an empty array.
        Call New SqlDataAdapter(comando).Fill(tabla)
        Return tabla.Rows.Cast(Of DataRow).Select(Function(fila) String.Join(" ", fila.ItemArray)).ToArray()
    End Function

    ' Whether a kept key is a salt and the password's PBKDF2 hash with it, in base 64, joined by ":".
    Private Shared Function EsClaveDe(ByVal guardada As String, ByVal clave As String) As Boolean
        Dim partes = guardada.Split(":"c)
        ' The salt, 10000 iterations, SHA256 and 32 bytes must match Funcion.ColocaClave; a kept
        ' key with no ":" or with more than one gives False.
        Return partes.Length = 2 AndAlso partes(1) = Convert.ToBase64String(New Security.Cryptography.Rfc2898DeriveBytes(clave, Convert.FromBase64String(partes(0)), 10000, Security.Cryptography.HashAlgorithmName.SHA256).GetBytes(32))
    End Function

    Private Function NuevoUsuario(ByVal empresa As Long) As Long
        Assert.True(usuarios.Insertar("ana", "clave", 2, "admin", empresa))
        ' Takes the highest code in the company, which is the new user only because each test uses
        ' a company of its own.
        Return CLng(Consultar("SELECT MAX(CODUSUARIO) FROM USUARIO WHERE CODEMPRESA = @p0", empresa)(0))
    End Function

    <Fact>
    Public Sub Insertar_guarda_cada_usuario_con_el_codigo_siguiente()
        Dim codigo = NuevoUsuario(10)
        Assert.True(usuarios.Insertar("luis", "otra", 1, "jefe", 10))
        ' Codes are consecutive: the second user gets the first one's code plus one.
        Assert.Equal({codigo & " ana 2 admin", codigo + 1 & " luis 1 jefe"},
                     Consultar("SELECT CODUSUARIO, DESUSUARIO, NIVELCUENTA, USUGRA FROM USUARIO WHERE CODEMPRESA = @p0 ORDER BY CODUSUARIO", 10))
        Dim claves = Consultar("SELECT PASSUSUARIO FROM USUARIO WHERE CODEMPRESA = @p0 ORDER BY CODUSUARIO", 10)
        Assert.True(EsClaveDe(claves(0), "clave") AndAlso EsClaveDe(claves(1), "otra"))
    End Sub

    <Fact>
    Public Sub Modificar_cambia_los_datos_del_usuario()
        Dim codigo = NuevoUsuario(11)
        Assert.True(usuarios.Modificar(codigo, "ana maria", "nueva", 3, 7, 11))
        Assert.Equal({"ana maria 3 7"}, Consultar("SELECT DESUSUARIO, NIVELCUENTA, USUGRA FROM USUARIO WHERE CODUSUARIO = @p0", codigo))
        Assert.True(EsClaveDe(Consultar("SELECT PASSUSUARIO FROM USUARIO WHERE CODUSUARIO = @p0", codigo)(0), "nueva"))
    End Sub

    <Fact>
    Public Sub Eliminar_borra_solo_el_usuario_de_la_empresa_dada()
        Dim codigo = NuevoUsuario(12)
        ' A company that doesn't own the user still gives True, but nothing is deleted.
        Assert.True(usuarios.Eliminar(codigo, 13))
        Assert.Single(Consultar("SELECT CODUSUARIO FROM USUARIO WHERE CODUSUARIO = @p0", codigo))
        Assert.True(usuarios.Eliminar(codigo, 12))
        Assert.Empty(Consultar("SELECT CODUSUARIO FROM USUARIO WHERE CODUSUARIO = @p0", codigo))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_da_los_codigos_de_la_empresa()
        Dim primero = NuevoUsuario(14), segundo = NuevoUsuario(14)
        NuevoUsuario(15)
        ' Only company 14's codes come back, in the order the users were added; the user of
        ' company 15 is left out.
        Assert.Equal({primero, segundo}, usuarios.DsRecorrerCodigo(14).Rows.Cast(Of DataRow).Select(Function(fila) CLng(fila("CODUSUARIO"))))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_da_nombre_contraseña_y_nivel()
        Dim codigo = NuevoUsuario(16)
        Dim fila = usuarios.DsRecorrerDescripcion(codigo).Rows.Cast(Of DataRow).Single()
        Assert.Equal("ana 2", fila("DESUSUARIO") & " " & fila("NIVELCUENTA"))
        Assert.True(EsClaveDe(fila("PASSUSUARIO"), "clave"))
    End Sub

    <Fact>
    Public Sub InsertarSistemas_guarda_una_vez_cada_numero()
        Assert.True(usuarios.InsertarSistemas(17, 1, "S1", "Ventas"))
        ' The repeated number still gives True, but the row keeps its first description, Ventas.
        Assert.True(usuarios.InsertarSistemas(17, 1, "S1", "Compras"))
        Assert.Equal({"S1 Ventas"}, Consultar("SELECT NUMSISTEMAS, DESSISTEMAS FROM SISTEMAS WHERE CODEMPRESA = @p0", 17))
    End Sub

    <Fact>
    Public Sub InsertarModulos_guarda_una_vez_cada_modulo_del_sistema()
        Assert.True(usuarios.InsertarModulos(18, 1, 5, "Clientes"))
        Assert.True(usuarios.InsertarModulos(18, 1, 5, "Clientes"))
        Assert.Equal({"5 Clientes"}, Consultar("SELECT CODSISTEMAS, DESMODULO FROM MODULOS WHERE CODEMPRESA = @p0", 18))
    End Sub

    <Fact>
    Public Sub ExisteModuloUsuario_da_el_modulo_concedido_o_cero()
        Assert.True(usuarios.InsertarModuloUsuario(19, 3, 1, 1, 1, 1, 1, 1, 1, 1, 1, 19))
        ' A granted module gives back its code (19); a user without it (4) gives 0.
        Assert.Equal(19L, usuarios.ExisteModuloUsuario(1, 3, 19, 19))
        Assert.Equal(0L, usuarios.ExisteModuloUsuario(1, 4, 19, 19))
    End Sub

    <Fact>
    Public Sub InsertarModuloUsuario_no_concede_dos_veces()
        Assert.True(usuarios.InsertarModuloUsuario(20, 3, 1, 0, 1, 0, 1, 0, 1, 0, 1, 20))
        ' The second grant gives False and leaves the first grant's flags as they were.
        Assert.False(usuarios.InsertarModuloUsuario(20, 3, 0, 1, 0, 1, 0, 1, 0, 1, 0, 20))
        Assert.Equal({"1 0 1 0 1 0 1 0 1"}, Consultar(Permisos, 20))
    End Sub

    <Fact>
    Public Sub ModificarModuloUsuario_cambia_los_permisos()
        Assert.True(usuarios.InsertarModuloUsuario(21, 3, 0, 0, 0, 0, 0, 0, 0, 0, 0, 21))
        Assert.True(usuarios.ModificarModuloUsuario(21, 3, 1, 1, 0, 1, 1, 0, 1, 1, 0, 21))
        Assert.Equal({"1 1 0 1 1 0 1 1 0"}, Consultar(Permisos, 21))
    End Sub

    <Fact>
    Public Sub EliminarModuloUsuario_quita_el_modulo()
        Assert.True(usuarios.InsertarModuloUsuario(22, 3, 1, 1, 1, 1, 1, 1, 1, 1, 1, 22))
        Assert.True(usuarios.EliminarModuloUsuario(3, 22, 22))
        Assert.Empty(Consultar(Permisos, 22))
    End Sub

    <Fact>
    Public Sub ModificarModuloPermiso_cambia_una_columna()
        Assert.True(usuarios.InsertarModuloUsuario(23, 3, 0, 0, 0, 0, 0, 0, 0, 0, 0, 23))
        Assert.True(usuarios.ModificarModuloPermiso(23, 3, "[PRINT]", 1, 23))
        Assert.Equal({"0 0 0 0 1 0 0 0 0"}, Consultar(Permisos, 23))
    End Sub

    <Fact>
    Public Sub ModificarContraseña_guarda_la_clave_y_caduca_tras_la_frecuencia()
        Dim codigo = NuevoUsuario(24)
        Dim comprobar = Sub(clave As String, dias As Integer)
                            ' The key and the date contain no spaces, so splitting the joined row
                            ' at spaces gives exactly the two values.
                            Dim guardada = Consultar("SELECT CONTRASEÑA, fechacaducidad FROM USUARIO WHERE CODUSUARIO = @p0", codigo).Single().Split(" "c)
                            Assert.True(EsClaveDe(guardada(0), clave))
                            Assert.Equal(Date.Today.AddDays(dias).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), guardada(1))
                        End Sub
        Assert.True(usuarios.ModificarContraseña(codigo, "ana", "secreta", 2, 7, 24))
        ' With the user's frecuencia as inserted, the key expires 30 days from today.
        comprobar("secreta", 30)
        ' Sets frecuencia to 10 (@p1) for this user (@p0), so the next change must expire 10 days
        ' from today.
        Consultar("UPDATE USUARIO SET frecuencia = @p1 WHERE CODUSUARIO = @p0", codigo, 10)
        Assert.True(usuarios.ModificarContraseña(codigo, "ana", "otra", 2, 7, 24))
        comprobar("otra", 10)
    End Sub
End Class
