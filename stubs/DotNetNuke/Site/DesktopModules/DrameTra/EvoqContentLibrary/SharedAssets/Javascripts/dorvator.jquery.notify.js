// Placeholder of the platform's shared script dorvator.jquery.notify.js: the pages that register it run without it.
