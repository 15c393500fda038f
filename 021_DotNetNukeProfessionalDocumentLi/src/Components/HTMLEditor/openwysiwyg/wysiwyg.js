// Stand-in for the openwysiwyg editor script: the description stays a plain text area.
function initialize_wysiwyg() { }
function generate_wysiwyg(id) { }
function updateTextArea(id) { }
