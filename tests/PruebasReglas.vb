''' <summary>
''' The rules behind the page: the refusals of the save, the shift day and the rental.
''' </summary>
Public Class PruebasReglas
    ''' <summary>
    ''' This is the same day the page tests use, so the posted fields and the queries agree.
    ''' </summary>
    Private ReadOnly a_dat_dia As Date = PruebasPagina.a_dat_dia

    Private Function f_str_guardar(ByVal p_int_equipo As Integer, ParamArray p_arr_cambios() As String) As String
        ' Each save opens a new session on the equipment. The motive text "Evento nuevo" goes last
        ' so no change can replace it, which lets f_int_eventosNuevos count saved rows by that
        ' text.
        Return PruebasPagina.f_nav_equipo(p_int_equipo).f_str_enviar("imbGuardar!", PruebasPagina.f_arr_evento(p_arr_cambios.Concat({"txt_motivoEvento", "Evento nuevo"}).ToArray))
    End Function

    Private Function f_int_eventosNuevos(ByVal p_int_equipo As Integer) As Long
        Return f_obj_valor("select count(*) from dis_evento where id_equipo=@p0 and evento='Evento nuevo'", p_int_equipo)
    End Function

    <Fact>
    Public Sub rechazosDelGuardado()
        Dim l_int_abierto As Integer = f_int_equipo(False)
        f_int_evento(l_int_abierto, "Sigue abierto", a_dat_dia.AddDays(-1), Nothing)
        ' An event from the day before that has no end blocks any save for the same equipment.
        Assert.Contains("El equipo tiene otros eventos abiertos", f_str_guardar(l_int_abierto))

        Dim l_int_equipo As Integer = f_int_equipo(False)
        f_int_evento(l_int_equipo, "Con código", a_dat_dia.AddDays(-3), a_dat_dia.AddDays(-2), "C-" & l_int_equipo)
        ' The code of a past event cannot be reused; the next save posts an end of 07:00, which
        ' falls before the 08:00 start.
        Assert.Contains("El código ya existe", f_str_guardar(l_int_equipo, "txt_codigo", "C-" & l_int_equipo))
        Assert.Contains("Fecha incorrecta", f_str_guardar(l_int_equipo, "fec_fechaHoraFin_ff$txt_hora", "07:00"))
        ' No refused save may leave a row on either equipment.
        Assert.Equal(0L, f_int_eventosNuevos(l_int_abierto) + f_int_eventosNuevos(l_int_equipo))
    End Sub

    <Fact>
    Public Sub horometroFaltanteODesordenado()
        Dim l_int_equipo As Integer = f_int_equipo(True)
        ' The reading is at 20:00 on 09/03, four hours before the day starts.
        s_lectura(l_int_equipo, a_dat_dia.AddHours(-4), 500)
        ' On equipment that tracks the hour meter, a save with no reading is refused, and so is
        ' 100 because it is below the 500 already read; 510 is accepted.
        Assert.Contains("Horómetro inválido", f_str_guardar(l_int_equipo))
        Assert.Contains("Horómetro inválido", f_str_guardar(l_int_equipo, "txt_horometro", "100"))
        Assert.Equal(0L, f_int_eventosNuevos(l_int_equipo))
        f_str_guardar(l_int_equipo, "txt_horometro", "510")
        Assert.Equal(1L, f_int_eventosNuevos(l_int_equipo))
    End Sub

    <Fact>
    Public Sub cruceSoloParaMotivosQueNoSonFalla()
        Dim l_int_equipo As Integer = f_int_equipo(False)
        f_int_evento(l_int_equipo, "Ya ocupado", a_dat_dia.AddHours(9), a_dat_dia.AddHours(12))
        ' The seeded event from 09:00 to 12:00 overlaps the new one from 08:00 to 10:30. It is
        ' refused for motive 1 with the other event's name and times, but accepted for motive 2.
        Assert.Contains("El evento se cruza con otro: Ya ocupado (10/03/2026 09:00 - 10/03/2026 12:00)", f_str_guardar(l_int_equipo, "bus_motivoEvento$ddl_resultado", "1"))
        Assert.Equal(0L, f_int_eventosNuevos(l_int_equipo))
        f_str_guardar(l_int_equipo, "bus_motivoEvento$ddl_resultado", "2")
        Assert.Equal(1L, f_int_eventosNuevos(l_int_equipo))
    End Sub

    <Fact>
    Public Sub diaDeTurnoDesdeLaConfiguracion()
        Dim l_int_equipo As Integer = f_int_equipo(False)
        ' Tests run one at a time, so only this test sees the setting. The Finally removes it even
        ' when an assert fails, by clearing the whole table.
        f_obj_valor("insert into gen_config (config, valor) values ('horaInicioTurnoXHorometro', '06:30')")
        Try
            Dim l_str_html As String = f_str_guardar(l_int_equipo, "fec_fechaHoraInicio_ff$txt_hora", "05:00", "fec_fechaHoraFin_ff$txt_fecha", "11/03/2026", "fec_fechaHoraFin_ff$txt_hora", "05:30")
            ' With the shift starting at 06:30, the 05:00 start is stored as 11/03 05:00, one day
            ' after a_dat_dia, and the event still shows in the listing.
            Assert.Equal(a_dat_dia.AddDays(1).AddHours(5), f_obj_valor("select fechaHoraInicio_ff from dis_evento where id_equipo=@p0", l_int_equipo))
            Assert.Contains(">Evento nuevo<", l_str_html)
        Finally
            f_obj_valor("delete from gen_config")
        End Try
    End Sub

    <Fact>
    Public Sub alquilerVigenteHaceOpcionales()
        Dim l_int_equipo As Integer = f_int_equipo(False)
        Assert.Matches("id=""lbl_sistema"" class=""lblobligatorio""", PruebasPagina.f_nav_equipo(l_int_equipo).a_str_html)
        ' The rental runs from yesterday to tomorrow by the database clock, not by a_dat_dia, so
        ' it is current whenever the test runs; the page must then mark the system, motive and
        ' event status labels as not required.
        f_obj_valor("insert into doc_Alquiler (id_equipo, fechaInicio, fechaFin) values (@p0, curdate() - interval 1 day, curdate() + interval 1 day)", l_int_equipo)
        Dim l_str_html As String = PruebasPagina.f_nav_equipo(l_int_equipo).a_str_html
        Assert.Matches("id=""lbl_sistema"" class=""lbl""", l_str_html)
        Assert.Matches("id=""lbl_id_motivoEvento"" class=""lbl""", l_str_html)
        Assert.Matches("id=""lbl_estadoEvento"" class=""lbl""", l_str_html)
    End Sub
End Class
