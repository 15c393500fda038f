// Placeholder of the platform's shared script dorvator.jScrollBar.js: the pages that register it run without it.
