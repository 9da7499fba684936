// Shared by the HTML screens: the host's bridge (window.external), element lookup, messages and
// a table of rows whose buttons call the bridge with the row's id.
var host = window.external;
function $(id) { return document.getElementById(id); }
function showError(msg) { $('mensaje').innerText = msg; }
function texto(valor) { return String(valor == null ? '' : valor).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/"/g, '&quot;'); }
function opciones(id, items, valor, texto_) {
  var html = '';
  for (var i = 0; i < items.length; i++) html += '<option value="' + texto(valor(items[i])) + '">' + texto(texto_(items[i])) + '</option>';
  $(id).innerHTML = html;
}
function tabla(id, filas, columnas, acciones, campoId) {
  var html = '<tr>';
  for (var c = 0; c < columnas.length; c++) html += '<th>' + columnas[c] + '</th>';
  html += '</tr>';
  for (var f = 0; f < filas.length; f++) {
    html += '<tr>';
    for (c = 0; c < columnas.length; c++) html += '<td>' + texto(filas[f][columnas[c]]) + '</td>';
    for (var a = 0; a < (acciones || []).length; a++)
      html += '<td><button onclick="' + acciones[a][1] + '(\'' + texto(filas[f][campoId]) + '\')">' + acciones[a][0] + '</button></td>';
    html += '</tr>';
  }
  $(id).innerHTML = html;
}
