// Asks the user to confirm a click on the control named by id.
function onClickConfirm(id, message) { return window.confirm(message); }
