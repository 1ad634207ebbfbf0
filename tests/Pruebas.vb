<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test for each thing the page does, driven as a browser drives it, on rows each test writes for itself.
''' </summary>
Public Class PruebasPagina
    ''' <summary>
    ''' This is the day every test works on; a_str_dia is the same day as the page writes it, day
    ''' first.
    ''' </summary>
    Public Shared ReadOnly a_dat_dia As Date = #3/10/2026#
    Public Const a_str_dia As String = "10/03/2026"

    ''' <summary>
    ''' The fields of a complete new event on a_str_dia: start 08:00, end 10:30, user, statuses, type, impact, system.
    ''' </summary>
    Public Shared Function f_arr_evento(ParamArray p_arr_cambios() As String) As String()
        ' When posted, later pairs replace earlier ones with the same name, so p_arr_cambios
        ' overrides these defaults; f_arr_evento("fec_fechaHoraFin_ff$txt_hora", "07:00") posts an
        ' end of 07:00. The start date is not set here and keeps whatever the form holds.
        Return {"fec_fechaHoraInicio_ff$txt_hora", "08:00", "fec_fechaHoraFin_ff$txt_fecha", a_str_dia, "fec_fechaHoraFin_ff$txt_hora", "10:30",
                "bus_usuario$ddl_resultado", "1", "bus_estadoEquipo$ddl_resultado", "2", "bus_estadoEvento$ddl_resultado", "1",
                "fec_estadoEvento$txt_fecha", a_str_dia, "fec_estadoEvento$txt_hora", "08:00", "rbl_tipoEvento", "1", "rbl_afectaCliente", "1",
                "bus_sistema$ddl_resultado", "1"}.Concat(p_arr_cambios).ToArray
    End Function

    Public Shared Function f_nav_equipo(ByVal p_int_idEquipo As Integer, Optional ByVal p_str_query As String = "") As Navegador
        Dim l_nav As New Navegador
        ' e picks the equipment and fec the day; p_str_query is appended as given, so it must
        ' start with "&".
        l_nav.f_str_abrir("?e=" & p_int_idEquipo & "&fec=" & a_str_dia & p_str_query)
        Return l_nav
    End Function

    <Fact>
    Public Sub abrirConParametros()
        Dim l_int_equipo As Integer = f_int_equipo(False)
        f_int_evento(l_int_equipo, "Parada por lluvia", a_dat_dia.AddHours(9), a_dat_dia.AddHours(11))
        ' ex=hvao is passed as it stands. The asserts below check what the page shows with it: the
        ' event, the status, the hour meter label and the start time, no bti_historicoEstatus, and
        ' a quantity box with no unit value or observation boxes.
        Dim l_str_html As String = f_nav_equipo(l_int_equipo, "&ex=hvao").a_str_html
        Assert.Contains("Parada por lluvia", l_str_html)
        Assert.Contains("Operativo", l_str_html)
        Assert.Contains("Horómetro anterior", l_str_html)
        Assert.Contains("10/03/2026 09:00", l_str_html)
        Assert.DoesNotContain("bti_historicoEstatus", l_str_html)
        Assert.DoesNotContain("$txt_valorUnitario""", l_str_html)
        Assert.DoesNotContain("$txt_observaciones""", l_str_html)
        Assert.Contains("$txt_cantidad""", l_str_html)
    End Sub

    <Fact>
    Public Sub elegirEquipo()
        Dim l_int_equipo As Integer = f_int_equipo(True)
        s_lectura(l_int_equipo, a_dat_dia.AddDays(-2), 100)
        s_lectura(l_int_equipo, a_dat_dia.AddDays(3), 200)
        f_int_evento(l_int_equipo, "Evento sin cerrar", a_dat_dia.AddDays(-5), Nothing)
        Dim l_nav As New Navegador
        ' Opened with a day but no equipment, the page must not yet list this equipment's open
        ' event.
        Assert.DoesNotContain("Evento sin cerrar", l_nav.f_str_abrir("?fec=" & a_str_dia))
        ' Posting the dropdown as its own event target with the new value mimics picking an item
        ' that posts back at once; the Integer is converted to text for the ParamArray.
        l_nav.f_str_enviar("bus_equipo$ddl_resultado", "bus_equipo$ddl_resultado", l_int_equipo)
        Assert.Matches("id=""lbl_estadoActual"">Operativo<", l_nav.a_str_html)
        ' The readings were written two days before and three days after the tenth, so they show
        ' with the dates 08/03 and 13/03.
        Assert.Contains("100 (08/03/2026", l_nav.a_str_html)
        Assert.Contains("200 (13/03/2026", l_nav.a_str_html)
        ' The event opened five days earlier is still listed because it has no end.
        Assert.Contains("Evento sin cerrar", l_nav.a_str_html)
        ' The print link is HTML-encoded in the page: &#39; is a quote and &amp; is an ampersand.
        Assert.Contains("popup_ventanaNuevo(&#39;equ_equipo&#39;,&#39;imp&#39;,null,null,&#39;&amp;id=" & l_int_equipo, l_nav.a_str_html)
    End Sub

    <Fact>
    Public Sub cambiarDia()
        Dim l_int_equipo As Integer = f_int_equipo(False)
        f_int_evento(l_int_equipo, "Evento del diez", a_dat_dia.AddHours(9), a_dat_dia.AddHours(10))
        f_int_evento(l_int_equipo, "Evento del doce", a_dat_dia.AddDays(2).AddHours(9), a_dat_dia.AddDays(2).AddHours(10))
        Dim l_nav As Navegador = f_nav_equipo(l_int_equipo)
        Assert.Contains("Evento del diez", l_nav.a_str_html)
        ' The calendar argument is the number of days since 1 January 2000, so 12/03/2026 gives
        ' 9567.
        l_nav.f_str_enviar("cal_calendario$cal_calendario|" & (a_dat_dia.AddDays(2) - #1/1/2000#).Days)
        ' Wrapping the text in > and < matches it as element content, so a form field holding the
        ' same text does not count.
        Assert.Contains(">Evento del doce<", l_nav.a_str_html)
        Assert.DoesNotContain(">Evento del diez<", l_nav.a_str_html)
        ' Clicking bti_fecha with the date box set back to the tenth returns the listing to that
        ' day.
        l_nav.f_str_enviar("bti_fecha!", "fec_fecha$txt_fecha", a_str_dia)
        Assert.Contains(">Evento del diez<", l_nav.a_str_html)
        Assert.DoesNotContain(">Evento del doce<", l_nav.a_str_html)
    End Sub

    <Fact>
    Public Sub registrarEvento()
        Dim l_int_equipo As Integer = f_int_equipo(True)
        Dim l_nav As Navegador = f_nav_equipo(l_int_equipo)
        ' Choosing motive 1 posts back and fills the event text box with the motive's name.
        l_nav.f_str_enviar("bus_motivoEvento$ddl_resultado", "bus_motivoEvento$ddl_resultado", "1")
        Assert.Contains("value=""Mantenimiento preventivo""", l_nav.a_str_html)
        ' Besides the defaults, this posts hour meter 150, a code unique to the equipment,
        ' quantity 2 in grid row ctl03 and activity 2.
        l_nav.f_str_enviar("imbGuardar!", f_arr_evento("txt_horometro", "150", "txt_codigo", "R-" & l_int_equipo, "grd_catalogo$ctl03$txt_cantidad", "2", "bus_actividades$lst_resultado", "2"))
        ' duracion_hh holds the end date and time: AddHours(10.5) is 10:30, the end that
        ' f_arr_evento posts.
        Dim l_int_evento As Integer = f_obj_valor("select id from dis_evento where id_equipo=@p0 and fechaHoraInicio_ff=@p1 and duracion_hh=@p2 and evento='Mantenimiento preventivo'", l_int_equipo, a_dat_dia.AddHours(8), a_dat_dia.AddHours(10.5))
        ' Each expected value has the type the provider returns (Double, Long for count, Integer),
        ' because boxed numbers of different types never compare equal.
        Assert.Equal(150.0, f_obj_valor("select horometro from equ_trazabilidad where id_evento=@p0 and id_tipoTrazabilidad=2", l_int_evento))
        ' bus_estadoEvento 1, rbl_afectaCliente 1 and bus_sistema 1 from f_arr_evento must all
        ' land on a single status row.
        Assert.Equal(1L, f_obj_valor("select count(*) from dis_evento_estadoEvento where id_evento=@p0 and id_estadoEvento=1 and afectaCliente=1 and id_sistema=1", l_int_evento))
        Assert.Equal(2.0, f_obj_valor("select cantidad from dis_evento_catalogo where id_evento=@p0 and id_catalogo=1", l_int_evento))
        ' Using max makes the check hold however many catalog 2 rows the save wrote; the largest
        ' must be 1.
        Assert.Equal(1.0, f_obj_valor("select max(cantidad) from dis_evento_catalogo where id_evento=@p0 and id_catalogo=2", l_int_evento))
        ' The equipment takes status 2 from the bus_estadoEquipo value posted with the event.
        Assert.Equal(2, f_obj_valor("select id_estadoEquipo from equ_equipo where id=@p0", l_int_equipo))
        ' After a save the form goes back to a blank new event: the grid shows the code, and the
        ' motive text box is empty again.
        Assert.Contains("Nuevo evento", l_nav.a_str_html)
        Assert.Contains("R-" & l_int_equipo, l_nav.a_str_html)
        Assert.Contains("name=""txt_motivoEvento"" id=""txt_motivoEvento""", l_nav.a_str_html)
        Assert.DoesNotContain("value=""Mantenimiento preventivo""", l_nav.a_str_html)
    End Sub

    <Fact>
    Public Sub editarEvento()
        Dim l_int_equipo As Integer = f_int_equipo(False)
        Dim l_int_evento As Integer = f_int_evento(l_int_equipo, "Cambio de turno", a_dat_dia.AddHours(9), a_dat_dia.AddHours(11))
        Dim l_nav As Navegador = f_nav_equipo(l_int_equipo)
        ' Select$0 selects the first grid row, which is the only event of this equipment.
        l_nav.f_str_enviar("grd_evento|Select$0")
        Assert.Contains("value=""Cambio de turno""", l_nav.a_str_html)
        Assert.Contains("Editar evento", l_nav.a_str_html)
        Assert.Contains("popup_ventanaNuevo(&#39;dis_evento&#39;,&#39;imp&#39;,null,null,&#39;&amp;id=" & l_int_evento, l_nav.a_str_html)
        ' Only the changed fields are posted over the loaded form, so the save must update the
        ' row, leaving one event with the new notes and text.
        l_nav.f_str_enviar("imbGuardar!", "txt_notas", "revisado", "txt_motivoEvento", "Cambio de turno largo")
        Assert.Equal(1L, f_obj_valor("select count(*) from dis_evento where id_equipo=@p0", l_int_equipo))
        Assert.Equal("revisado", CStr(f_obj_valor("select notas from dis_evento where id=@p0 and evento='Cambio de turno largo'", l_int_evento)))
    End Sub

    <Fact>
    Public Sub eliminarEvento()
        Dim l_int_equipo As Integer = f_int_equipo(False)
        Dim l_int_evento As Integer = f_int_evento(l_int_equipo, "Evento a borrar", a_dat_dia.AddHours(9), a_dat_dia.AddHours(11))
        ' The delete image button in row ctl02 must remove the event together with its status
        ' rows.
        f_nav_equipo(l_int_equipo).f_str_enviar("grd_evento$ctl02$bti_eliminar!")
        Assert.Equal(0L, f_obj_valor("select count(*) from dis_evento where id=@p0", l_int_evento))
        Assert.Equal(0L, f_obj_valor("select count(*) from dis_evento_estadoEvento where id_evento=@p0", l_int_evento))
    End Sub

    <Fact>
    Public Sub cerrarEventoAbierto()
        Dim l_int_equipo As Integer = f_int_equipo(False)
        Dim l_int_evento As Integer = f_int_evento(l_int_equipo, "Abierto", a_dat_dia.AddHours(8), Nothing)
        Dim l_nav As Navegador = f_nav_equipo(l_int_equipo)
        l_nav.f_str_enviar("bti_fecha!")
        ' Closing at 07:00 falls before the 08:00 start, so the save is refused and duracion_hh
        ' keeps the #1/1/1900# that f_int_evento writes for an open event.
        l_nav.f_str_enviar("bti_guardarEventosAbiertos!", "grd_eventosAbiertos$ctl02$fec_fechaHoraFinEventoAbierto$txt_hora", "07:00", "bus_estadoEquipoEventosAbiertos$ddl_resultado", "2")
        Assert.Contains("Fecha incorrecta: 10/03/2026 08:00", l_nav.a_str_html)
        Assert.Equal(#1/1/1900#, f_obj_valor("select duracion_hh from dis_evento where id=@p0", l_int_evento))
        l_nav.f_str_enviar("bti_guardarEventosAbiertos!", "grd_eventosAbiertos$ctl02$fec_fechaHoraFinEventoAbierto$txt_hora", "17:00", "bus_estadoEquipoEventosAbiertos$ddl_resultado", "2")
        ' An end of 17:00 is accepted, and the equipment takes status 2 from the open-events
        ' dropdown.
        Assert.Equal(a_dat_dia.AddHours(17), f_obj_valor("select duracion_hh from dis_evento where id=@p0", l_int_evento))
        Assert.Equal(2, f_obj_valor("select id_estadoEquipo from equ_equipo where id=@p0", l_int_equipo))
        Assert.Matches("id=""lbl_estadoActual"">Detenido<", l_nav.a_str_html)
    End Sub

    <Fact>
    Public Sub elegirMotivoFalla()
        Dim l_nav As Navegador = f_nav_equipo(f_int_equipo(False))
        ' The fault fields are absent until a motive that asks for them is chosen; motive 2 does
        ' so here.
        Assert.DoesNotContain("bus_falla$ddl_resultado", l_nav.a_str_html)
        l_nav.f_str_enviar("bus_motivoEvento$ddl_resultado", "bus_motivoEvento$ddl_resultado", "2")
        Assert.Contains("bus_causaFalla$ddl_resultado", l_nav.a_str_html)
        Assert.Contains("bus_metodoDeteccion$ddl_resultado", l_nav.a_str_html)
        ' After the postback the user list still has its empty -1 entry first, with user 1
        ' selected.
        Assert.Matches("name=""bus_usuario\$ddl_resultado""[^>]*>\s*<option value=""-1""></option>\s*<option selected=""selected"" value=""1"">", l_nav.a_str_html)
        l_nav.f_str_enviar("bus_falla$ddl_resultado", "bus_falla$ddl_resultado", "1")
        Assert.Contains("value=""Rotura de manguera hidráulica""", l_nav.a_str_html)
    End Sub

    <Fact>
    Public Sub verHistoricoEstatus()
        Dim l_int_equipo As Integer = f_int_equipo(False)
        Dim l_int_evento As Integer = f_int_evento(l_int_equipo, "Con historia", a_dat_dia.AddHours(9), a_dat_dia.AddHours(11))
        ' A second status row, status 2 at 11:00, gives the history two entries to show.
        f_obj_valor("insert into dis_evento_estadoEvento (id_evento, id_estadoEvento, fechaHoraRegistro_fh, evento_estadoEvento) values (@p0, 2, @p1, 'cerrado por taller')", l_int_evento, a_dat_dia.AddHours(11))
        Dim l_nav As Navegador = f_nav_equipo(l_int_equipo)
        l_nav.f_str_enviar("grd_evento|Select$0")
        ' The history is opened from an event selected in the grid, with bti_historicoEstatus
        ' clicked as an image button.
        l_nav.f_str_enviar("bti_historicoEstatus!")
        Assert.Contains("Histórico de estatus", l_nav.a_str_html)
        Assert.Contains("cerrado por taller", l_nav.a_str_html)
        Assert.Contains("Pendiente", l_nav.a_str_html)
        Assert.Contains("Resuelto", l_nav.a_str_html)
    End Sub

    <Fact>
    Public Sub guardarHorometrosTurno()
        Dim l_int_equipo As Integer = f_int_equipo(True)
        Dim l_nav As Navegador = f_nav_equipo(l_int_equipo)
        ' chb_guardarEvento posted as Nothing is an unchecked box, so only shift hour meters are
        ' saved: 320 in row ctl03, expected at 14:00 of the day, and no event.
        l_nav.f_str_enviar("imbGuardar!", "chb_guardarEvento", Nothing, "pop_turnos1$grd_turnos$ctl03$txt_horometro", "320")
        Assert.Equal(320.0, f_obj_valor("select horometro from equ_trazabilidad where id_equipo=@p0 and id_tipoTrazabilidad=3 and fecha_ff=@p1", l_int_equipo, a_dat_dia.AddHours(14)))
        Assert.Equal(0L, f_obj_valor("select count(*) from dis_evento where id_equipo=@p0", l_int_equipo))
        ' A lower reading of 90 in row ctl04 is refused with a message naming 320, and no second
        ' reading is written.
        Assert.Contains("Horómetro inválido: 320", l_nav.f_str_enviar("imbGuardar!", "chb_guardarEvento", Nothing, "pop_turnos1$grd_turnos$ctl04$txt_horometro", "90"))
        Assert.Equal(1L, f_obj_valor("select count(*) from equ_trazabilidad where id_equipo=@p0", l_int_equipo))
    End Sub

    <Fact>
    Public Sub abrirVistasImpresion()
        Dim l_int_equipo As Integer = f_int_equipo(False)
        Dim l_int_evento As Integer = f_int_evento(l_int_equipo, "Para imprimir", a_dat_dia.AddHours(9), a_dat_dia.AddHours(11))
        Dim l_nav As New Navegador
        ' The print page is reached through the same base address; tabla and id pick the record,
        ' and "Prueba " is the name prefix that f_int_equipo gives.
        Dim l_str_base As String = Navegador.a_str_url.Replace("dis/evento_.aspx", "imprimir.aspx?modo=imp")
        Assert.Contains("Prueba ", l_nav.f_str_abrir_url(l_str_base & "&tabla=equ_equipo&id=" & l_int_equipo))
        Assert.Contains("Para imprimir", l_nav.f_str_abrir_url(l_str_base & "&tabla=dis_evento&id=" & l_int_evento))
    End Sub

    <Fact>
    Public Sub nuevoRecargarYSinRegistrar()
        Dim l_int_equipo As Integer = f_int_equipo(False)
        f_int_evento(l_int_equipo, "Ya registrado", a_dat_dia.AddHours(9), a_dat_dia.AddHours(11))
        Dim l_nav As Navegador = f_nav_equipo(l_int_equipo)
        l_nav.f_str_enviar("grd_evento|Select$0")
        Assert.Contains("Editar evento", l_nav.a_str_html)
        ' bti_nuevo is posted as an event target and bti_nuevo_ as an image button; each one must
        ' clear the selected event.
        l_nav.f_str_enviar("bti_nuevo")
        Assert.Contains("Nuevo evento", l_nav.a_str_html)
        Assert.DoesNotContain("value=""Ya registrado""", l_nav.a_str_html)
        l_nav.f_str_enviar("grd_evento|Select$0")
        l_nav.f_str_enviar("bti_nuevo_!")
        Assert.Contains("Nuevo evento", l_nav.a_str_html)
        Assert.DoesNotContain("value=""Ya registrado""", l_nav.a_str_html)
        ' With chb_guardarEvento unchecked, a full event from 13:00 to 14:00 is not written, so
        ' the count stays at the one seeded event.
        l_nav.f_str_enviar("imbGuardar!", f_arr_evento("chb_guardarEvento", Nothing, "txt_motivoEvento", "No se guarda", "fec_fechaHoraInicio_ff$txt_hora", "13:00", "fec_fechaHoraFin_ff$txt_hora", "14:00"))
        Assert.Equal(1L, f_obj_valor("select count(*) from dis_evento where id_equipo=@p0", l_int_equipo))
    End Sub
End Class
