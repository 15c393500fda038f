// Placeholder of the rich text editor: the host has no inline rich text editor.
