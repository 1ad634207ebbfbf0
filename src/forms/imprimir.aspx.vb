''' <summary>
''' Print view of one record (tables equ_equipo and dis_evento): each field as label and value.
''' </summary>
Public Class forms_imprimir
    Inherits Page

    Protected WithEvents lbl_titulo As Label
    Protected WithEvents grd_registro As GridView

    Protected Sub Page_Load1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim l_str_tabla As String = Request.QueryString("tabla")
        ' The name is passed on as the table to read, so only these two values reach the query;
        ' any other value, or none, gets a 404 and an empty page.
        If l_str_tabla <> "equ_equipo" And l_str_tabla <> "dis_evento" Then
            Response.StatusCode = 404
            Return
        End If
        ' Val turns a missing or non-numeric id into 0.
        Dim l_dtt As DataTable = capadatos.samm_datos.entidad.f_dtt_seleccionar(l_str_tabla, "id=@p0", "", "", web.f_str_empresaActual(), CInt(Val(Request.QueryString("id"))))
        Dim l_dtt_campos As New DataTable
        l_dtt_campos.Columns.Add("etiqueta")
        l_dtt_campos.Columns.Add("valor")
        lbl_titulo.Text = web.f_str_textoDesdeArchivoRecurso("res_metadata", l_str_tabla)
        ' With no matching row the grid binds with no rows, while the title is still shown.
        If l_dtt.Rows.Count > 0 Then
            For Each l_dcl As DataColumn In l_dtt.Columns
                ' For example, table dis_evento and column Codigo give the key
                ' "dis_evento_codigo".
                Dim l_str_clave As String = (l_str_tabla & "_" & l_dcl.ColumnName).ToLower()
                Dim l_str_etiqueta As String = web.f_str_textoDesdeArchivoRecurso("res_metadata", l_str_clave)
                Dim l_obj_valor As Object = l_dtt.Rows(0).Item(l_dcl)
                ' Dates on or before 01/01/1900, such as an open event's end, print blank.
                If TypeOf l_obj_valor Is Date Then l_obj_valor = IIf(l_obj_valor <= #1/1/1900#, "", Format(l_obj_valor, "dd/MM/yyyy HH:mm"))
                If TypeOf l_obj_valor Is Boolean Then l_obj_valor = IIf(l_obj_valor, "Sí", "No")
                ' The resource lookup returns the key itself when there is no text, so that
                ' equality means no label and the column name is used.
                l_dtt_campos.Rows.Add(IIf(l_str_etiqueta = l_str_clave, l_dcl.ColumnName, l_str_etiqueta), Convert.ToString(l_obj_valor))
            Next
        End If
        grd_registro.DataSource = l_dtt_campos
        grd_registro.DataBind()
    End Sub

End Class
