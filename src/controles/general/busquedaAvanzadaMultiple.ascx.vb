Imports samm_web
Imports capadatos.samm_datos

Namespace Global.samm_controles

    ''' <summary>
    ''' Several rows of one table: ValorSeleccionado is the comma list of their ids ("" when none).
    ''' </summary>
    Public Class controles_general_busquedaAvanzadaMultiple
        Inherits UserControl

        Protected WithEvents lst_resultado As ListBox

        Public Property a_str_tabla As String
        Public Property a_str_campo As String

        Public Property ValorSeleccionado() As String
            Get
                ' Before the list is bound the stored text is returned as given; afterwards the
                ' selection is the answer, so items 3 and 7 selected give "3,7".
                If lst_resultado.Items.Count = 0 Then Return Convert.ToString(ViewState("v"))
                Dim l_str_ids As String = ""
                For Each l_itm As ListItem In lst_resultado.Items
                    If l_itm.Selected Then l_str_ids &= IIf(l_str_ids = "", "", ",") & l_itm.Value
                Next
                Return l_str_ids
            End Get
            Set(ByVal value As String)
                ViewState("v") = value
                s_seleccionar()
            End Set
        End Property

        Public Sub s_enlazar()
            ' Lists every row of view_<tabla>, ordered by the shown column, then reapplies the
            ' stored ids.
            Dim l_dtt As DataTable = entidad.f_dtt_seleccionar(a_str_tabla, "", a_str_campo, "id," & a_str_campo, web.f_str_empresaActual())
            lst_resultado.Items.Clear()
            For Each l_drw As DataRow In l_dtt.Rows
                lst_resultado.Items.Add(New ListItem(Convert.ToString(l_drw(a_str_campo)), CStr(l_drw("id"))))
            Next
            s_seleccionar()
        End Sub

        Public Sub s_limpiar()
            ' Clears through the setter, which also unselects every item.
            ValorSeleccionado = ""
        End Sub

        Private Sub s_seleccionar()
            ' Spaces are removed before splitting, so "3, 7" selects items 3 and 7; "" yields one
            ' empty id that matches no item, clearing the selection.
            Dim l_arr_ids As String() = Convert.ToString(ViewState("v")).Replace(" ", "").Split(",")
            For Each l_itm As ListItem In lst_resultado.Items
                l_itm.Selected = Array.IndexOf(l_arr_ids, l_itm.Value) >= 0
            Next
        End Sub

        Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            ' Binds only an empty list; after a postback the items come back from view state and
            ' keep the user's selection.
            If lst_resultado.Items.Count = 0 Then s_enlazar()
        End Sub

    End Class

End Namespace
