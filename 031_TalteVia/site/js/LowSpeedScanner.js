// Drives the check scanner from the scanner capture page (ScannerCapture.aspx): the scan button calls
// startContinuousScan(scanner URL); the scanner's answer (HTTP status and text, the MICR line, and the front and
// rear images in base64) goes into the page's hidden fields, and the page is posted back as if the scan button
// were pressed, so the server (FinishedScanning) takes the check.
function scannerField(id) { return document.querySelector('[id$="' + id + '"]'); }

function startContinuousScan(scannerUrl) {
  var status = scannerField('lblScanStatus');
  if (status) status.innerHTML = 'Scanning...';
  var scanStatus = scannerField('hdnScanStatus');
  if (scanStatus) scanStatus.value = '1';
  var xhr = new XMLHttpRequest();
  xhr.open('GET', scannerUrl.replace(/\/?$/, '/') + 'scan', true);
  xhr.onreadystatechange = function () {
    if (xhr.readyState !== 4) return;
    var answer = {};
    try { answer = JSON.parse(xhr.responseText || '{}'); } catch (e) { answer = { error: xhr.responseText }; }
    scannerField('hdnResponseStatus').value = String(xhr.status);
    scannerField('hdnResponseText').value = answer.error || xhr.statusText || (xhr.status === 0 ? 'Scanner not reachable at ' + scannerUrl : '');
    scannerField('hdnMicr').value = answer.micr || '';
    scannerField('hdnFront').value = answer.front || '';
    scannerField('hdnRear').value = answer.rear || '';
    if (scanStatus) scanStatus.value = '2';
    var button = scannerField('btnScanImage');
    var form = button.form, pressed = document.createElement('input');
    pressed.type = 'hidden'; pressed.name = button.name; pressed.value = button.value;
    form.appendChild(pressed);
    form.submit();
  };
  xhr.send();
}
