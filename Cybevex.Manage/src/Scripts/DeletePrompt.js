// Delete buttons (DeleteButton, and the delete links of the project and content lists) ask before they post.
function confirmDelete(message) {
    return window.confirm(message);
}
