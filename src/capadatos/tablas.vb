Namespace Global.capadatos.samm_datos

    ''' <summary>
    ''' Declares no explicit value, so its only member is 0.
    ''' </summary>
    Public Enum enu_config
        horaInicioTurnoXHorometro
    End Enum

    ''' <summary>
    ''' Values of equ_trazabilidad.id_tipoTrazabilidad; pop_turnos both filters its readings by
    ''' turno and writes new ones with it, stored as 3.
    ''' </summary>
    Public Enum enu_tipoTrazabilidad
        correccion = 1
        evento = 2
        turno = 3
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so the 0 that an Integer property keeps on a new entity matches no
    ''' member.
    ''' </summary>
    Public Enum enu_eventoTipo
        programado = 1
        noProgramado = 2
    End Enum

    ''' <summary>
    ''' Date literals for the SQL the page builds, in the invariant form MariaDB reads whatever the culture.
    ''' </summary>
    Public Class Quavavan
        ''' <summary>
        ''' Builds a quoted literal to be concatenated into SQL text, such as a filter passed to
        ''' f_dtt_seleccionar; the time part is always midnight whatever p_dat holds, and the
        ''' invariant culture keeps digits and separators fixed.
        ''' </summary>
        Public Shared Function f_str_fechaBD(ByVal p_dat As Date) As String
            Return "'" & p_dat.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & " 00:00:00'"
        End Function

        ''' <summary>
        ''' Keeps hours and minutes in 24-hour form and appends zero seconds, so any seconds in
        ''' p_dat are dropped; like f_str_fechaBD it returns the surrounding quotes too.
        ''' </summary>
        Public Shared Function f_str_fechaBD_hora(ByVal p_dat As Date) As String
            Return "'" & p_dat.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture) & ":00'"
        End Function
    End Class

    ''' <summary>
    ''' Row of dis_evento; through entidad each a_ property maps to the column after its second
    ''' underscore, so a_dat_fechaHoraInicio_ff reads and writes fechaHoraInicio_ff and
    ''' a_int_id_equipo reads id_equipo.
    ''' </summary>
    Public Class dis_evento
        Inherits entidad
        ''' <summary>
        ''' Table and column names as text for composing filter, order and field strings;
        ''' nombreTabla is what f_dttdis_eventos queries, as view_dis_evento.
        ''' </summary>
        Public Class constantes
            Public Const nombreTabla As String = "dis_evento"
            Public Const id_equipo As String = "id_equipo"
            Public Const fechaHoraInicio_ff As String = "fechaHoraInicio_ff"
            Public Const evento As String = "evento"
            Public Const codigo As String = "codigo"
            Public Const id_falla_causa As String = "id_falla_causa"
            Public Const id_metododeteccion As String = "id_metododeteccion"
            Public Const duracion_hh As String = "duracion_hh"
        End Class
        Public Property a_str_evento As String
        Public Property a_str_codigo As String
        Public Property a_str_notas As String
        ''' <summary>
        ''' Date columns start at the constructor's default date on a new row and keep it wherever
        ''' the stored value is NULL.
        ''' </summary>
        Public Property a_dat_fechaHoraInicio_ff As Date
        Public Property a_dat_duracion_hh As Date
        Public Property a_dat_fechaHoraEstimada_fh As Date
        Public Property a_int_eventoTipo As Integer
        ''' <summary>
        ''' Booleans are filled through Convert.ChangeType from whatever type the driver returns for
        ''' the column.
        ''' </summary>
        Public Property a_bol_afectaCliente As Boolean
        Public Property a_bol_afectaProduccion As Boolean
        Public Property a_int_id_equipo As Integer
        Public Property a_int_id_motivoEvento As Integer
        ''' <summary>
        ''' Maps to column id_usuario; it is separate from the protected a_int_usuario field of
        ''' entidad, which is not a property and so is never read or written.
        ''' </summary>
        Public Property a_int_id_usuario As Integer
        Public Property a_int_id_estadoEquipo As Integer
        Public Property a_int_id_estadoEvento As Integer
        Public Property a_int_id_falla As Integer
        Public Property a_int_id_falla_causa As Integer
        Public Property a_int_id_metodoDeteccion As Integer
        ''' <summary>
        ''' An id of 0 or below, or one with no row, leaves a_int_id at 0 and the defaults set by
        ''' entidad.
        ''' </summary>
        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New(p_int_id, p_int_usuario)
        End Sub
        Public Shared Function f_dttdis_eventos(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_empresa As String) As DataTable
            Return f_dtt_seleccionar(constantes.nombreTabla, p_str_filtro, p_str_orden, p_str_campos, p_str_empresa)
        End Function
    End Class

    ''' <summary>
    ''' Row of equ_equipo; its three properties map to id_sucursal, id_estadoEquipo and
    ''' id_catalogo_equipo.
    ''' </summary>
    Public Class equ_equipo
        Inherits entidad
        Public Property a_int_id_sucursal As Integer
        Public Property a_int_id_estadoEquipo As Integer
        Public Property a_int_id_catalogo_equipo As Integer
        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New(p_int_id, p_int_usuario)
        End Sub
    End Class

    ''' <summary>
    ''' Single mapped column manejaHorometro, read into a Boolean.
    ''' </summary>
    Public Class equ_catalogo_equipo
        Inherits entidad
        Public Property a_bol_manejaHorometro As Boolean
        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New(p_int_id, p_int_usuario)
        End Sub
    End Class

    Public Class ter_sucursal
        Inherits entidad
        Public Property a_int_id_usuario_tecnico As Integer
        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New(p_int_id, p_int_usuario)
        End Sub
    End Class

    Public Class equ_estadoEquipo
        Inherits entidad
        Public Property a_str_estadoEquipo As String
        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New(p_int_id, p_int_usuario)
        End Sub
    End Class

    Public Class dis_motivoEvento
        Inherits entidad
        Public Property a_bol_esFalla As Boolean
        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New(p_int_id, p_int_usuario)
        End Sub
        ''' <summary>
        ''' The table name is passed as a literal, since this class has no constantes; the rows come
        ''' from view_dis_motivoEvento.
        ''' </summary>
        Public Shared Function f_dttdis_motivoEventos(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_empresa As String) As DataTable
            Return f_dtt_seleccionar("dis_motivoEvento", p_str_filtro, p_str_orden, p_str_campos, p_str_empresa)
        End Function
    End Class

    ''' <summary>
    ''' Row of dis_evento_estadoEvento, holding the columns id_evento and id_estadoEvento among
    ''' others; the constantes names match the columns its properties map to.
    ''' </summary>
    Public Class dis_evento_estadoEvento
        Inherits entidad
        Public Class constantes
            Public Const nombreTabla As String = "dis_evento_estadoEvento"
            Public Const id_evento As String = "id_evento"
            Public Const id_estadoEvento As String = "id_estadoEvento"
            Public Const fechaHoraRegistro_fh As String = "fechaHoraRegistro_fh"
            Public Const evento_estadoEvento As String = "evento_estadoEvento"
            Public Const afectaCliente As String = "afectaCliente"
            Public Const id_sistema As String = "id_sistema"
        End Class
        Public Property a_int_id_evento As Integer
        Public Property a_int_id_estadoEvento As Integer
        Public Property a_dat_fechaHoraRegistro_fh As Date
        Public Property a_str_evento_estadoEvento As String
        Public Property a_bol_afectaCliente As Boolean
        Public Property a_int_id_sistema As Integer
        Public Property a_int_id_usuario As Integer
        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New(p_int_id, p_int_usuario)
        End Sub
        Public Shared Function f_dttdis_evento_estadoEventos(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_empresa As String) As DataTable
            Return f_dtt_seleccionar(constantes.nombreTabla, p_str_filtro, p_str_orden, p_str_campos, p_str_empresa)
        End Function
    End Class

    Public Class dis_evento_catalogo
        Inherits entidad
        Public Class constantes
            Public Const nombreTabla As String = "dis_evento_catalogo"
            Public Const id_evento As String = "id_evento"
            Public Const observaciones As String = "observaciones"
        End Class
        Public Property a_dbl_cantidad As Double
        Public Property a_dbl_valorUnitario As Double
        Public Property a_bol_equipoAuxiliar As Boolean
        Public Property a_str_observaciones As String
        Public Property a_int_id_catalogo As Integer
        Public Property a_int_id_evento As Integer
        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New(p_int_id, p_int_usuario)
        End Sub
        ''' <summary>
        ''' Shortcut for a new, unsaved row: passes id 0, so nothing is read and a_int_id stays 0
        ''' until f_strInsertar sets it.
        ''' </summary>
        Public Sub New(ByVal p_int_usuario As Integer)
            MyBase.New(0, p_int_usuario)
        End Sub
        Public Shared Function f_dttdis_evento_catalogos(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_empresa As String) As DataTable
            Return f_dtt_seleccionar(constantes.nombreTabla, p_str_filtro, p_str_orden, p_str_campos, p_str_empresa)
        End Function
    End Class

    Public Class dis_obra_catalogo
        Inherits entidad
        Public Property a_dbl_valorMinimo As Double
        Public Property a_dbl_valorMaximo As Double
        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New(p_int_id, p_int_usuario)
        End Sub
        Public Shared Function f_dttdis_obra_catalogos(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_empresa As String) As DataTable
            ' Queries view_dis_obra_catalogo; the table name is a literal here.
            Return f_dtt_seleccionar("dis_obra_catalogo", p_str_filtro, p_str_orden, p_str_campos, p_str_empresa)
        End Function
    End Class

    ''' <summary>
    ''' Row of equ_trazabilidad; pop_turnos creates these with id_tipoTrazabilidad turno and the
    ''' shift's start as fecha_ff, and reads them back by matching fecha_ff exactly.
    ''' </summary>
    Public Class equ_trazabilidad
        Inherits entidad
        Public Class constantes
            Public Const nombreTabla As String = "equ_trazabilidad"
            Public Const id_equipo As String = "id_equipo"
            Public Const fecha_ff As String = "fecha_ff"
            Public Const horometro As String = "horometro"
        End Class
        Public Property a_int_id_equipo As Integer
        Public Property a_dat_fecha_ff As Date
        Public Property a_dbl_horometro As Double
        Public Property a_int_id_tipoTrazabilidad As Integer
        ''' <summary>
        ''' Not set by pop_turnos, so rows written there keep 0 here and in a_int_id_ot.
        ''' </summary>
        Public Property a_int_id_evento As Integer
        Public Property a_int_id_ot As Integer
        Public Property a_int_id_usuario As Integer
        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New(p_int_id, p_int_usuario)
        End Sub
        Public Shared Function f_dttequ_trazabilidades(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_empresa As String) As DataTable
            Return f_dtt_seleccionar(constantes.nombreTabla, p_str_filtro, p_str_orden, p_str_campos, p_str_empresa)
        End Function
    End Class

    ''' <summary>
    ''' Not an entidad, only a reader: f_dttgen_configes selects from view_gen_config through the
    ''' shared builder and needs no instance.
    ''' </summary>
    Public Class gen_config
        Public Shared Function f_dttgen_configes(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_empresa As String) As DataTable
            Return entidad.f_dtt_seleccionar("gen_config", p_str_filtro, p_str_orden, p_str_campos, p_str_empresa)
        End Function
    End Class

    Public Class cat_subtipoCatalogo
        Inherits entidad
        Public Property a_str_subtipoCatalogo As String
        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New(p_int_id, p_int_usuario)
        End Sub
    End Class

    ''' <summary>
    ''' Holds only a column name for filter text; no row is mapped by this class.
    ''' </summary>
    Public Class cat_catalogo
        Public Class constantes
            Public Const id_catalogo As String = "id_catalogo"
        End Class
    End Class

    ''' <summary>
    ''' Table and column names only, as text for queries; no row is mapped.
    ''' </summary>
    Public Class cat_catalogo_actividad
        Public Class constantes
            Public Const nombreTabla As String = "cat_catalogo_actividad"
            Public Const catalogo_actividad As String = "catalogo_actividad"
        End Class
    End Class

    Public Class equ_falla
        Public Class constantes
            Public Const nombreTabla As String = "equ_falla"
            Public Const falla As String = "falla"
        End Class
    End Class

    Public Class cat_sistema
        Public Class constantes
            Public Const nombreTabla As String = "cat_sistema"
            Public Const sistema As String = "sistema"
        End Class
    End Class

    ''' <summary>
    ''' Not an entidad; its one method reads doc_Alquiler directly, not a view, with the current
    ''' company's connection.
    ''' </summary>
    Public Class doc_Alquiler
        ''' <summary>
        ''' The id of the equipment's rental in force today, 0 when none.
        ''' </summary>
        Public Function f_int_obtenerAlquilerActualEquipo(ByVal p_int_idEquipo As Integer) As Integer
            ' Both bounds are inclusive and compared with the database server's curdate(); limit 1
            ' returns a single id even when several active rentals cover today, with no order
            ' given.
            Dim l_dtt As DataTable = entidad.f_dtt_consultar("select id from doc_Alquiler where active=1 and id_equipo=@p0 and fechaInicio<=curdate() and fechaFin>=curdate() limit 1", samm_web.web.f_str_empresaActual, p_int_idEquipo)
            Return If(l_dtt.Rows.Count > 0, CInt(l_dtt.Rows(0).Item(0)), 0)
        End Function
    End Class

End Namespace
