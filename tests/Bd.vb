Imports MySqlConnector

''' <summary>
''' The test database: reads and writes rows, with values as parameters @p0, @p1, ...
''' </summary>
Public Module Bd
    Private Const a_str_conexion As String = "Server=127.0.0.1;Database=samm;User ID=samm;Password=samm"

    Public Function f_obj_valor(ByVal p_str_sql As String, ParamArray p_arr_valores() As Object) As Object
        Using l_cnn As New MySqlConnection(a_str_conexion)
            l_cnn.Open()
            Dim l_cmd As New MySqlCommand(p_str_sql, l_cnn)
            For i As Integer = 0 To p_arr_valores.Length - 1
                l_cmd.Parameters.AddWithValue("@p" & i, p_arr_valores(i))
            Next
            Return l_cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' New equipment of its own for a test (catalog 1 tracks the hour meter, 2 does not), in status 1, on the works of
    ''' the seed data.
    ''' </summary>
    Public Function f_int_equipo(ByVal p_bol_horometro As Boolean) As Integer
        Dim l_int_id As Integer = f_obj_valor("insert into equ_equipo (equipo, id_sucursal, id_estadoEquipo, id_catalogo_equipo) values (@p0, 1, 1, @p1); select last_insert_id()", "Prueba " & Guid.NewGuid.ToString.Substring(0, 8), If(p_bol_horometro, 1, 2))
        f_obj_valor("insert into dis_obra_equipo (id_obra, id_equipo) values (1, @p0)", l_int_id)
        Return l_int_id
    End Function

End Module
