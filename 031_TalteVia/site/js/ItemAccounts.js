// Item accounts: the debit total follows the debit amounts typed in the account rows.
function itemAccounts_updateTotal(totalId) {
  var sum = 0;
  document.querySelectorAll('input[id$="txtDebitAmount"]').forEach(function (t) { sum += parseFloat(t.value) || 0; });
  var total = document.getElementById(totalId);
  if (total) total.value = sum.toFixed(2);
}
// An account picked from the combo's list carries its type and sub-type into the row's hidden fields.
function itemAccounts_setType(combo) {
  var list = document.getElementById(combo.id + '_list'), row = combo.parentNode;
  if (!list) return;
  for (var i = 0; i < list.options.length; i++) {
    var o = list.options[i];
    if (o.value !== combo.value) continue;
    row.querySelector('input[id$="hdnAccountType"]').value = o.getAttribute('AccountType') || '';
    row.querySelector('input[id$="hdnAccountSubType"]').value = o.getAttribute('AccountSubType') || '';
  }
}
