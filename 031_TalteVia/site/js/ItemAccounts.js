// Item accounts: the debit total follows the debit amounts typed in the account rows.
function itemAccounts_updateTotal(totalId) {
  var sum = 0;
  document.querySelectorAll('input[id$="txtDebitAmount"]').forEach(function (t) { sum += parseFloat(t.value) || 0; });
  var total = document.getElementById(totalId);
  if (total) total.value = sum.toFixed(2);
}
