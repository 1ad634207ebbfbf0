<%@ Control Language="C#" Inherits="controles_general_bocadillo" %>
<div id="bocadillo" style="position:fixed;display:none;z-index:200;max-width:300px;padding:4px 6px;background:#FFFFE0;border:1px solid #999;font-size:small"></div>
<script type="text/javascript">
function bocadillo_mostrar(c, t) { var b = document.getElementById('bocadillo'), r = c.getBoundingClientRect(); b.innerHTML = t; b.style.left = (r.right + 4) + 'px'; b.style.top = r.top + 'px'; b.style.display = 'block'; }
function bocadillo_ocultar() { document.getElementById('bocadillo').style.display = 'none'; }
</script>
