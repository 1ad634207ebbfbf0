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

Public Module Datos
    ''' <summary>
    ''' An event of its own for a test, with one status row; an end of Nothing leaves it open.
    ''' </summary>
    Public Function f_int_evento(ByVal p_int_idEquipo As Integer, ByVal p_str_evento As String, ByVal p_dat_inicio As Date, ByVal p_dat_fin As Date?, Optional ByVal p_str_codigo As String = "") As Integer
        Dim l_int_id As Integer = f_obj_valor("insert into dis_evento (codigo, evento, fechaHoraInicio_ff, duracion_hh, id_equipo, id_motivoEvento, id_usuario, id_estadoEquipo, id_estadoEvento) values (@p0, @p1, @p2, @p3, @p4, 1, 1, 1, 1); select last_insert_id()", p_str_codigo, p_str_evento, p_dat_inicio, If(p_dat_fin, #1/1/1900#), p_int_idEquipo)
        f_obj_valor("insert into dis_evento_estadoEvento (id_evento, id_estadoEvento, fechaHoraRegistro_fh, evento_estadoEvento) values (@p0, 1, @p1, 'registrado')", l_int_id, p_dat_inicio)
        Return l_int_id
    End Function

    Public Sub s_lectura(ByVal p_int_idEquipo As Integer, ByVal p_dat_fecha As Date, ByVal p_dbl_horometro As Double)
        f_obj_valor("insert into equ_trazabilidad (id_equipo, fecha_ff, horometro, id_tipoTrazabilidad) values (@p0, @p1, @p2, 3)", p_int_idEquipo, p_dat_fecha, p_dbl_horometro)
    End Sub
End Module
