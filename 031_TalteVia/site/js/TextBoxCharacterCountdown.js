// Shows how many characters are left in a text box.
function textBoxCharacterCountdown_updateCharactersRemaining(textBoxId, labelId, panelId, max) {
  var tb = document.getElementById(textBoxId), lbl = document.getElementById(labelId);
  if (tb && lbl) lbl.innerHTML = String(max - tb.value.length);
}
