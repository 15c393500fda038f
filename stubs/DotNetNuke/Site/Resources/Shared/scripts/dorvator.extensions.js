// Placeholder of the platform's shared script dorvator.extensions.js: the pages that register it run without it.
