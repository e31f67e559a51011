// Page helpers the server code calls: the wait box on submit, scroll reset, modal frame, download.
function showWait(el) {
  var box = document.getElementById('waitBox') || document.querySelector('[id$="waitBox"]');
  if (box) box.style.display = 'block';
  return true;
}
function ResetAspNetScrollPosition() {
  var x = document.getElementById('__SCROLLPOSITIONX'), y = document.getElementById('__SCROLLPOSITIONY');
  if (x) x.value = '0';
  if (y) y.value = '0';
  window.scrollTo(0, 0);
}
function ShowModalIFrame(url) { window.open(url, '_blank'); }
function HideProgress() {
  var box = document.querySelector('[id$="waitBox"]');
  if (box) box.style.display = 'none';
}
function DownloadFile() {
  var a = document.querySelector('a[download]');
  if (a) a.click();
}
