Imports samm_web
Imports capadatos.samm_datos

Namespace Global.samm_controles

    ''' <summary>
    ''' Lookup on one table: txt_busqueda narrows ddl_resultado, from which one row is chosen. The chosen id lives in
    ''' ViewState, so it may be set before the list is bound.
    ''' </summary>
    Public Class controles_busquedaAvanzada
        Inherits UserControl

        Protected WithEvents txt_busqueda As TextBox
        Protected WithEvents ddl_resultado As DropDownList
        Protected WithEvents rfv_resultado As RequiredFieldValidator

        ''' <summary>
        ''' Raised only from SelectedIndexChanged of the list, which posts back on its own only when
        ''' a_bol_postBack turns AutoPostBack on.
        ''' </summary>
        Public Event seleccionar(ByVal sender As Object, ByVal e As EventArgs)

        ''' <summary>
        ''' Both go into SQL text as they are: a_str_tabla becomes view_&lt;tabla&gt;, and
        ''' a_str_campo is the column shown, searched with like and used as the order.
        ''' </summary>
        Public Property a_str_tabla As String
        Public Property a_str_campo As String
        ''' <summary>
        ''' Read once at Init, so only values set before Init, as in markup, reach the validator.
        ''' </summary>
        Public Property ValidationGroup As String
        Public Property ErrorMessage As String

        ''' <summary>
        ''' -1 when never set, the same value as the blank item; the setter also selects the
        ''' matching item if the list already holds it.
        ''' </summary>
        Public Property ValorSeleccionado() As Integer
            Get
                Return IIf(ViewState("v") Is Nothing, -1, ViewState("v"))
            End Get
            Set(ByVal value As Integer)
                ViewState("v") = value
                s_seleccionar()
            End Set
        End Property

        Public ReadOnly Property TextoSeleccionado() As String
            Get
                ' When the chosen row is not in the list, a rebind brings it in, because the
                ' filter in s_enlazar always admits id=@p1.
                Dim l_itm As ListItem = ddl_resultado.Items.FindByValue(ValorSeleccionado)
                If l_itm Is Nothing AndAlso ValorSeleccionado > 0 Then
                    s_enlazar()
                    l_itm = ddl_resultado.Items.FindByValue(ValorSeleccionado)
                End If
                Return If(l_itm Is Nothing OrElse ValorSeleccionado = -1, "", l_itm.Text)
            End Get
        End Property

        Public Property a_str_filtros() As String
            Get
                Return Convert.ToString(ViewState("f"))
            End Get
            Set(ByVal value As String)
                ViewState("f") = value
            End Set
        End Property

        Public Property a_bol_postBack() As Boolean
            Get
                ' An unset entry is Nothing, and Nothing = True is False, so these flags default
                ' to False.
                Return ViewState("pb") = True
            End Get
            Set(ByVal value As Boolean)
                ViewState("pb") = value
            End Set
        End Property

        Public Property a_bln_obligatorio() As Boolean
            Get
                Return ViewState("o") = True
            End Get
            Set(ByVal value As Boolean)
                ViewState("o") = value
                ' s_aplicar does nothing until the child controls exist; Page_Init applies the
                ' flags again.
                s_aplicar()
            End Set
        End Property

        Public Property a_bol_deshabilitar() As Boolean
            Get
                Return ViewState("d") = True
            End Get
            Set(ByVal value As Boolean)
                ViewState("d") = value
                s_aplicar()
            End Set
        End Property

        Public Property a_str_texto() As String
            Get
                Return txt_busqueda.Text
            End Get
            Set(ByVal value As String)
                txt_busqueda.Text = value
            End Set
        End Property

        ''' <summary>
        ''' Reloads the rows that match the typed text (and the chosen row) and selects the chosen one.
        ''' </summary>
        Public Sub s_enlazar()
            ' For typed text "ab" and chosen id 7 the query is campo like '%ab%' or id=7; empty
            ' text gives '%%', which lists every row with a non-null value.
            Dim l_str_filtro As String = "(" & a_str_campo & " like @p0 or id=@p1)"
            If a_str_filtros <> "" Then l_str_filtro = "(" & a_str_filtros & ") and " & l_str_filtro
            Dim l_dtt As DataTable = entidad.f_dtt_seleccionar(a_str_tabla, l_str_filtro, a_str_campo, "id," & a_str_campo, web.f_str_empresaActual(), "%" & txt_busqueda.Text.Trim & "%", ValorSeleccionado)
            ddl_resultado.Items.Clear()
            ' The blank first item carries -1, the unset value, so nothing chosen renders as the
            ' blank item.
            ddl_resultado.Items.Add(New ListItem("", "-1"))
            For Each l_drw As DataRow In l_dtt.Rows
                ddl_resultado.Items.Add(New ListItem(Convert.ToString(l_drw(a_str_campo)), CStr(l_drw("id"))))
            Next
            ' Falls back to the blank item when the chosen id did not come back; otherwise
            ' s_seleccionar marks it.
            If ddl_resultado.Items.FindByValue(ValorSeleccionado) Is Nothing Then ddl_resultado.SelectedIndex = 0
            s_seleccionar()
        End Sub

        Public Sub s_limpiar()
            ' Emptying the items means Page_PreRender finds no -1 item and rebinds with empty
            ' text, listing all rows again.
            ValorSeleccionado = -1
            txt_busqueda.Text = ""
            ddl_resultado.Items.Clear()
        End Sub

        Private Sub s_seleccionar()
            ' The setter can run before the child controls are created.
            If ddl_resultado Is Nothing Then Return
            Dim l_itm As ListItem = ddl_resultado.Items.FindByValue(ValorSeleccionado)
            If l_itm IsNot Nothing Then
                ddl_resultado.ClearSelection()
                l_itm.Selected = True
            End If
        End Sub

        Private Sub s_aplicar()
            If rfv_resultado Is Nothing Then Return
            rfv_resultado.Enabled = a_bln_obligatorio
            txt_busqueda.Enabled = Not a_bol_deshabilitar
            ddl_resultado.Enabled = Not a_bol_deshabilitar
        End Sub

        Protected Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
            ' PreLoad comes after posted data is loaded and before the page's Load, so handlers in
            ' Load already see the user's choice.
            AddHandler Page.PreLoad, AddressOf s_preLoad
            rfv_resultado.ValidationGroup = ValidationGroup
            ' Without ErrorMessage, the message comes from res_metadata under the lowercased key
            ' tabla_campo.
            rfv_resultado.ErrorMessage = If(ErrorMessage <> "", ErrorMessage, web.f_str_textoDesdeArchivoRecurso("res_metadata", (a_str_tabla & "_" & a_str_campo).ToLower))
            s_aplicar()
        End Sub

        ''' <summary>
        ''' Before the page's Load: the row the user chose in the list becomes ValorSeleccionado. A list that was not
        ''' posted (hidden or disabled) leaves the value alone.
        ''' </summary>
        Private Sub s_preLoad(ByVal sender As Object, ByVal e As EventArgs)
            ' SelectedValue is "" when the list has no items, which CInt could not convert.
            If IsPostBack AndAlso Request.Form(ddl_resultado.UniqueID) IsNot Nothing AndAlso ddl_resultado.SelectedValue <> "" Then
                ViewState("v") = CInt(ddl_resultado.SelectedValue)
            End If
        End Sub

        Protected Sub txt_busqueda_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txt_busqueda.TextChanged
            ' Change events run after PreLoad, so the rebind already uses the value captured
            ' there.
            s_enlazar()
        End Sub

        Protected Sub ddl_resultado_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddl_resultado.SelectedIndexChanged
            RaiseEvent seleccionar(Me, e)
        End Sub

        Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            ' Makes sure before rendering that the chosen row is in the list, for instance after
            ' ValorSeleccionado was set on an unbound list.
            If ddl_resultado.Items.FindByValue(ValorSeleccionado) Is Nothing Then s_enlazar() Else s_seleccionar()
            ' Applied on each render from ViewState, so a change made during the request reaches
            ' the output.
            ddl_resultado.AutoPostBack = a_bol_postBack
        End Sub

    End Class

End Namespace
