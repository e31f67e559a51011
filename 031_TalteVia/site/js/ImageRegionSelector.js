// Region selection on a page image: a drag on an image with class region-image stores
// the rectangle (X, Y, Width, Height in image pixels, as JSON for the server's Rectangle) in the hidden field named in its data-target attribute.
document.addEventListener('mousedown', function (e) {
  var img = e.target;
  if (!img.getAttribute || !img.getAttribute('data-target')) return;
  e.preventDefault();
  var r = img.getBoundingClientRect(), sx = img.naturalWidth / r.width, sy = img.naturalHeight / r.height;
  var x0 = e.clientX - r.left, y0 = e.clientY - r.top;
  function up(u) {
    document.removeEventListener('mouseup', up);
    var x1 = u.clientX - r.left, y1 = u.clientY - r.top;
    var f = document.getElementById(img.getAttribute('data-target'));
    if (f) f.value = JSON.stringify({ X: Math.round(Math.min(x0, x1) * sx), Y: Math.round(Math.min(y0, y1) * sy), Width: Math.round(Math.abs(x1 - x0) * sx), Height: Math.round(Math.abs(y1 - y0) * sy) });
  }
  document.addEventListener('mouseup', up);
});
