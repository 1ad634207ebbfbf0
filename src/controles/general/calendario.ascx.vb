Imports samm_web

Namespace Global

    ''' <summary>
    ''' Month calendar: days in a_dtt_fechas get the CSS class "calendario_" and the name of their
    ''' web.enu_coloresCalendario value; days in a_datV_fechasToolTip show their HTML in the bocadillo on hover.
    ''' </summary>
    Public Class controles_general_calendario
        Inherits UserControl

        ''' <summary>
        ''' Every day cell the Calendar draws passes through cal_calendario_DayRender below, and its
        ''' selection and month-paging events are relayed as this control's own events.
        ''' </summary>
        Protected WithEvents cal_calendario As Calendar

        ''' <summary>
        ''' Raised with this user control as sender when the user picks a day; the handler reads the
        ''' new day through a_dat_fechaSeleccionada.
        ''' </summary>
        Public Event seleccionarFecha(ByVal sender As Object, ByVal e As EventArgs)
        ''' <summary>
        ''' Raised when the user pages to another month, with EventArgs.Empty instead of the
        ''' Calendar's MonthChangedEventArgs; a_dat_fechaMostrada then gives the new month.
        ''' </summary>
        Public Event cambiarMesVisible(ByVal sender As Object, ByVal e As EventArgs)

        ''' <summary>
        ''' Setting it also shows its month.
        ''' </summary>
        Public Property a_dat_fechaSeleccionada() As Date
            Get
                ' Date.MinValue while no day has been selected.
                Return cal_calendario.SelectedDate
            End Get
            Set(ByVal value As Date)
                ' The time of day is dropped because the Calendar and DayRender match days by date
                ' only.
                cal_calendario.SelectedDate = value.Date
                ' For example, 17/03/2024 14:30 selects 17/03/2024 and shows the month starting
                ' 01/03/2024.
                cal_calendario.VisibleDate = New Date(value.Year, value.Month, 1)
            End Set
        End Property

        ''' <summary>
        ''' First day of the month shown.
        ''' </summary>
        Public ReadOnly Property a_dat_fechaMostrada() As Date
            Get
                Dim l_dat As Date = cal_calendario.VisibleDate
                ' VisibleDate stays Date.MinValue until it is set or the user pages, so the month
                ' falls back to the selected day, then to today; with neither set and today
                ' 20/05/2024 the result is 01/05/2024.
                If l_dat = Date.MinValue Then l_dat = IIf(cal_calendario.SelectedDate = Date.MinValue, Today, cal_calendario.SelectedDate)
                Return New Date(l_dat.Year, l_dat.Month, 1)
            End Get
        End Property

        ''' <summary>
        ''' Rows with "fecha" and "estilo"; kept in ViewState as day -> CSS class.
        ''' </summary>
        Public WriteOnly Property a_dtt_fechas() As DataTable
            Set(ByVal value As DataTable)
                ' The table is rebuilt on each set, so a Nothing table clears every colour, and
                ' two rows for the same day keep the class of the later row.
                Dim l_hst As New Hashtable
                If value IsNot Nothing Then
                    For Each l_drw As DataRow In value.Rows
                        ' Enum.Parse takes the estilo as a name or a number, so "evento" and "1"
                        ' both give "calendario_evento"; a name not in the enum throws.
                        l_hst(CDate(l_drw("fecha")).Date) = "calendario_" & [Enum].Parse(GetType(web.enu_coloresCalendario), CStr(l_drw("estilo"))).ToString
                    Next
                End If
                ' Kept in ViewState so the colours survive postbacks, including month paging,
                ' without being set again.
                ViewState("f") = l_hst
            End Set
        End Property

        ''' <summary>
        ''' Tooltip HTML for each day, matched by position with a_datV_fechasToolTip.
        ''' </summary>
        Public Property a_strV_ToolTipXDia() As ArrayList
            Get
                Return ViewState("t")
            End Get
            Set(ByVal value As ArrayList)
                ViewState("t") = value
            End Set
        End Property

        ''' <summary>
        ''' IndexOf compares with Equals, so an item matches only when it is a Date at midnight.
        ''' </summary>
        Public Property a_datV_fechasToolTip() As ArrayList
            Get
                Return ViewState("tf")
            End Get
            Set(ByVal value As ArrayList)
                ViewState("tf") = value
            End Set
        End Property

        Public Property a_bol_mostrarToolTip() As Boolean
            Get
                ' An unset ViewState entry compares as False, so tooltips are off by default.
                Return ViewState("m") = True
            End Get
            Set(ByVal value As Boolean)
                ViewState("m") = value
            End Set
        End Property

        Protected Sub cal_calendario_DayRender(ByVal sender As Object, ByVal e As DayRenderEventArgs) Handles cal_calendario.DayRender
            ' Runs for each rendered cell, including the neighbouring months' days shown in the
            ' grid.
            Dim l_hst As Hashtable = ViewState("f")
            If l_hst IsNot Nothing AndAlso l_hst.ContainsKey(e.Day.Date) Then
                ' Appends to any class the Calendar already gave the cell; Trim drops the leading
                ' space when that class was empty.
                e.Cell.CssClass = (e.Cell.CssClass & " " & l_hst(e.Day.Date)).Trim
            End If
            If a_bol_mostrarToolTip AndAlso a_datV_fechasToolTip IsNot Nothing AndAlso a_strV_ToolTipXDia IsNot Nothing Then
                Dim l_int_pos As Integer = a_datV_fechasToolTip.IndexOf(e.Day.Date)
                ' The position check means dates beyond the end of the tooltip list get no hover
                ' script.
                If l_int_pos >= 0 AndAlso l_int_pos < a_strV_ToolTipXDia.Count Then
                    ' JavaScriptStringEncode escapes quotes and backslashes so the text stays
                    ' inside the single-quoted argument; bocadillo_mostrar and bocadillo_ocultar
                    ' must be defined by the page.
                    e.Cell.Attributes("onmouseover") = "bocadillo_mostrar(this,'" & HttpUtility.JavaScriptStringEncode(Convert.ToString(a_strV_ToolTipXDia(l_int_pos))) & "');"
                    e.Cell.Attributes("onmouseout") = "bocadillo_ocultar();"
                End If
            End If
        End Sub

        Protected Sub cal_calendario_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cal_calendario.SelectionChanged
            RaiseEvent seleccionarFecha(Me, e)
        End Sub

        Protected Sub cal_calendario_VisibleMonthChanged(ByVal sender As Object, ByVal e As MonthChangedEventArgs) Handles cal_calendario.VisibleMonthChanged
            RaiseEvent cambiarMesVisible(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
