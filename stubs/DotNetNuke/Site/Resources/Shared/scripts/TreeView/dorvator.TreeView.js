// Placeholder of the platform's shared script dorvator.TreeView.js: the pages that register it run without it.
