// Enter in a text box clicks the button named in its data-submit attribute.
document.addEventListener('keydown', function (e) {
  if (e.keyCode !== 13 || !e.target || !e.target.getAttribute) return;
  var id = e.target.getAttribute('data-submit');
  var btn = id && document.getElementById(id);
  if (btn) { e.preventDefault(); btn.click(); }
});
