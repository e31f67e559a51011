// Check image viewer: the zoom/rotate/invert buttons post back and the server renders the image.
function itemImageView_init() { }
