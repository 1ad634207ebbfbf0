Imports samm_web
Imports capadatos.samm_datos

Namespace Global.samm_controles

    ''' <summary>
    ''' Status history of the event whose id is a_str_parametro.
    ''' </summary>
    Public Class controles_dis_pop_historicoEstatus
        Inherits UserControl

        Protected WithEvents grd_historico As GridView

        ''' <summary>
        ''' Set by the popup before the control is added to the page, so Page_Load already sees it.
        ''' </summary>
        Public Property a_str_parametro As String

        Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            ' Rows of the current company, oldest first; Val turns a missing or non-numeric
            ' parameter into 0.
            grd_historico.DataSource = entidad.f_dtt_seleccionar("dis_evento_estadoEvento", "id_evento=@p0", "fechaHoraRegistro_fh", "dis_estadoEvento_estadoEvento,fechaHoraRegistro_fh,evento_estadoEvento,afectaCliente,cat_sistema_sistema", web.f_str_empresaActual(), CInt(Val(a_str_parametro)))
            grd_historico.DataBind()
        End Sub

        ''' <summary>
        ''' afectaCliente 1/0 shows as the page's texts "cliente" / "representante".
        ''' </summary>
        Protected Sub grd_historico_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles grd_historico.RowDataBound
            If e.Row.RowType = DataControlRowType.DataRow Then
                Dim l_obj_afecta As Object = CType(e.Row.DataItem, DataRowView)("afectaCliente")
                ' Cells(3) is the fourth column, matching afectaCliente's place in the select
                ' list; a DBNull value shows blank.
                e.Row.Cells(3).Text = If(IsDBNull(l_obj_afecta), "", web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", IIf(Convert.ToBoolean(l_obj_afecta), "cliente", "representante")))
            End If
        End Sub

    End Class

End Namespace
