// Row editing in the item lists (ucBrowseItems, ucBrowseDups): status toggle, reason and routing
// checks, and saving a row through ItemUpdate.asmx.
function $id(id) { return document.getElementById(id); }
function MarkChange(saveId) { var b = $id(saveId); if (b) b.disabled = false; }
function ReasonSelected(ddlId, imgId, saveId) {
  var d = $id(ddlId), i = $id(imgId);
  if (i) i.style.visibility = d && d.value ? 'hidden' : 'visible';
  MarkChange(saveId);
}
// The error images are the code's: errorIcon.gif where a value is refused, Clear.gif where it is not; the
// routing number is refused as the server refuses it (DbItem.ValidateRoutingNumber: 8 or 9 digits).
function ValidateRow(id, ddlId, rtId, imgReasonId, imgRoutingId, which, show) {
  var d = $id(ddlId), t = $id(rtId), ok = true;
  if (which === 0 && d && !d.value) ok = false;
  if (which === 1 && t && t.value && !/^\d{8,9}$/.test(t.value)) ok = false;
  var img = $id(which === 0 ? imgReasonId : imgRoutingId);
  if (img && show) img.src = img.src.replace(/[^\/]*$/, ok ? 'Clear.gif' : 'errorIcon.gif');
  return ok;
}
// The item detail's routing box: Enter does not submit the form.
function KeyPress(e, ddl) { return (e.keyCode || e.which) !== 13; }
function ChangeStatusLabel(hdnId, btnId, ddlId, rtId, imgReasonId, imgRoutingId, canEdit, saveId, late, scheduled) {
  var b = $id(btnId), h = $id(hdnId);
  var marked = b.value === 'Presented';
  b.value = marked ? 'Marked For Return' : 'Presented';
  if (h) h.value = marked ? '1' : '0';
  var d = $id(ddlId), t = $id(rtId);
  if (d) d.disabled = !marked;
  if (t) t.disabled = !marked;
  MarkChange(saveId);
  return false;
}
function SaveRow(id, din, btnId, ddlId, rtId, saveId) {
  var b = $id(btnId), d = $id(ddlId), t = $id(rtId);
  var x = new XMLHttpRequest();
  x.open('POST', window.X9AppRoot + 'ItemUpdate.asmx/UpdateItemAll', true);
  x.setRequestHeader('Content-Type', 'application/json; charset=utf-8');
  x.onload = function () { var s = $id(saveId); if (s) s.disabled = x.status === 200; };
  x.send(JSON.stringify({ itemID: parseInt(id, 10), status: b ? b.value : '', sReason: d ? d.value : '', routingNum: t ? t.value : '' }));
  return false;
}
function toggleMarkAll(ddlId, btnId) { var d = $id(ddlId), b = $id(btnId); if (b) b.disabled = !(d && d.value); }
