' A caller of sentUsuarios: App.config's "BD" points at the SQL Server stand-in on 127.0.0.1.
Module Ejemplo
    Sub Main()
        Const Empresa As Long = 1
        Dim usuarios As New sentUsuarios.sentUsuarios
        usuarios.InsertarSistemas(Empresa, 1, "1", "Ventas")
        usuarios.InsertarModulos(Empresa, 1, 1, "Clientes") ' system 1 and module 1: the first of a new database
        usuarios.Insertar("ana", "clave1", 1, "admin", Empresa)
        usuarios.Insertar("luis", "clave2", 2, "admin", Empresa)
        Dim codigos = usuarios.DsRecorrerCodigo(Empresa)
        Dim primero = CLng(codigos.Rows(0)("CODUSUARIO"))
        usuarios.InsertarModuloUsuario(1, primero, 1, 1, 1, 1, 1, 0, 0, 0, 0, Empresa)
        For Each fila As DataRow In codigos.Rows
            Console.WriteLine("Usuario " & fila("CODUSUARIO"))
        Next
        For Each fila As DataRow In usuarios.DsRecorrerDescripcion(primero).Rows
            Console.WriteLine("Usuario " & primero & ": " & fila("DESUSUARIO") & ", contraseña " & fila("PASSUSUARIO") & ", nivel " & fila("NIVELCUENTA"))
        Next
    End Sub
End Module
