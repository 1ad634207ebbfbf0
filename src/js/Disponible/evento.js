// Client functions of forms/dis/evento_.aspx.
// Site root, taken from this file's path (<site>/js/Disponible/evento.js).
var g_str_sitio = (document.currentScript && document.currentScript.src) ? document.currentScript.src.replace(/\/js\/Disponible\/evento\.js.*$/i, '') : '../..';

function f_elm(p_id) { return document.getElementById(p_id); }

function f_int_minutos(p_str_hora) {
    var l_arr = /(\d{1,2}):(\d{2})/.exec(p_str_hora || '');
    return l_arr ? parseInt(l_arr[1], 10) * 60 + parseInt(l_arr[2], 10) : null;
}

// "dd/MM/yyyy" + "HH:mm" to a Date (null for an invalid date).
function f_dat_fecha(p_str_fecha, p_str_hora) {
    var l_arr = /(\d{1,2})\/(\d{1,2})\/(\d{4})/.exec(p_str_fecha || '');
    if (!l_arr) return null;
    var l_int_min = f_int_minutos(p_str_hora) || 0;
    return new Date(+l_arr[3], +l_arr[2] - 1, +l_arr[1], Math.floor(l_int_min / 60), l_int_min % 60);
}

function f_str_dos(p_int) { return (p_int < 10 ? '0' : '') + p_int; }
function f_str_fecha(p_dat) { return f_str_dos(p_dat.getDate()) + '/' + f_str_dos(p_dat.getMonth() + 1) + '/' + p_dat.getFullYear(); }
function f_str_hora(p_int_min) { return f_str_dos(Math.floor(p_int_min / 60)) + ':' + f_str_dos(p_int_min % 60); }

// A new event's status date and hour follow the chosen day and the start hour.
function asignarHora(idFechaEstado, idHoraEstado, idFecha, idHoraInicio) {
    var l_fec = f_elm(idFechaEstado), l_hor = f_elm(idHoraEstado);
    if (l_fec && f_elm(idFecha)) l_fec.value = f_elm(idFecha).value;
    if (l_hor && f_elm(idHoraInicio)) l_hor.value = f_elm(idHoraInicio).value;
}

// idSugeridos: "previous (date)-reading (date)-..." (previous "-" if none; the day's readings, newest first).
// With the reading empty, puts the day's last reading up to the given hour, else the previous.
function sugerirHorometro(hora, idHorometro, idSugeridos) {
    var l_txt = f_elm(idHorometro), l_hdd = f_elm(idSugeridos), l_int_min = f_int_minutos(hora);
    if (!l_txt || !l_hdd || l_txt.value != '' || l_int_min == null) return;
    var l_str = l_hdd.value, l_re = /([\d.,]+)\s*\(([^)]*)\)/g, l_arr, l_arr_lecturas = [];
    while ((l_arr = l_re.exec(l_str)) != null) l_arr_lecturas.push({ valor: l_arr[1], min: f_int_minutos(l_arr[2]) });
    var l_str_sugerido = (l_str.charAt(0) != '-' && l_arr_lecturas.length) ? l_arr_lecturas.shift().valor : '';
    for (var i = 0; i < l_arr_lecturas.length; i++) {
        if (l_arr_lecturas[i].min != null && l_arr_lecturas[i].min <= l_int_min) { l_str_sugerido = l_arr_lecturas[i].valor; break; }
    }
    l_txt.value = l_str_sugerido;
}

function f_dat_inicio(idFecha, idHoraInicio) {
    return f_dat_fecha(f_elm(idFecha) ? f_elm(idFecha).value : '', f_elm(idHoraInicio) ? f_elm(idHoraInicio).value : '');
}

// End = chosen day + start hour + duration days + hours:minutes.
function calcularFechaFinDesdeDuracion(idFecha, idHoraInicio, idDias, idHorasDuracion, idFechaFin, idHoraFin) {
    var l_dat = f_dat_inicio(idFecha, idHoraInicio);
    if (!l_dat) return;
    var l_int_dias = parseInt(f_elm(idDias) ? f_elm(idDias).value : '', 10) || 0;
    var l_int_min = f_int_minutos(f_elm(idHorasDuracion) ? f_elm(idHorasDuracion).value : '') || 0;
    l_dat = new Date(l_dat.getTime() + (l_int_dias * 1440 + l_int_min) * 60000);
    if (f_elm(idFechaFin)) f_elm(idFechaFin).value = f_str_fecha(l_dat);
    if (f_elm(idHoraFin)) f_elm(idHoraFin).value = f_str_hora(l_dat.getHours() * 60 + l_dat.getMinutes());
}

// Duration (days + hours:minutes) = end - (chosen day + start hour). With no end date, the chosen day is used.
function calcularDuracionDesdeFechaFin(idFecha, idHoraInicio, idDias, idHorasDuracion, idFechaFin, idHoraFin) {
    var l_dat = f_dat_inicio(idFecha, idHoraInicio);
    var l_fec = f_elm(idFechaFin), l_hor = f_elm(idHoraFin);
    if (!l_dat || !l_hor || f_int_minutos(l_hor.value) == null) return;
    if (l_fec && l_fec.value == '') l_fec.value = f_elm(idFecha).value;
    var l_dat_fin = f_dat_fecha(l_fec ? l_fec.value : f_elm(idFecha).value, l_hor.value);
    if (!l_dat_fin) return;
    var l_int_min = Math.round((l_dat_fin - l_dat) / 60000);
    if (l_int_min < 0) return;
    if (f_elm(idDias)) f_elm(idDias).value = Math.floor(l_int_min / 1440);
    if (f_elm(idHorasDuracion)) f_elm(idHorasDuracion).value = f_str_hora(l_int_min % 1440);
}

function buscarFoco(form, id) {
    var l_elm = f_elm(id);
    try { if (l_elm && !l_elm.disabled && l_elm.offsetParent != null) l_elm.focus(); } catch (e) { }
}

// Allows only digits, the separator (if decimals, once) and the sign (if negatives, at the start).
function pulsaNumero(event, id, decimales, negativos, separador) {
    var e = event || window.event, l_int = e.charCode !== undefined ? e.charCode : e.keyCode;
    if (!l_int || l_int < 32 || e.ctrlKey || e.metaKey || e.altKey) return true;
    var l_str_car = String.fromCharCode(l_int), l_str_valor = f_elm(id) ? f_elm(id).value : '';
    if (decimales === undefined) decimales = true;
    if (!separador) separador = ',';
    if (/[0-9]/.test(l_str_car)) return true;
    if (decimales && l_str_car == separador && l_str_valor.indexOf(separador) < 0) return true;
    if (negativos && l_str_car == '-' && l_str_valor.indexOf('-') < 0) return true;
    if (e.preventDefault) e.preventDefault();
    e.returnValue = false;
    return false;
}

// Opens the record's print view in a new window.
function popup_ventanaNuevo(tabla, modo, ancho, alto, parametros) {
    window.open(g_str_sitio + '/forms/imprimir.aspx?tabla=' + encodeURIComponent(tabla) + '&modo=' + encodeURIComponent(modo) + (parametros || ''),
        '_blank', 'width=' + (ancho || 800) + ',height=' + (alto || 600) + ',scrollbars=yes,resizable=yes');
}
