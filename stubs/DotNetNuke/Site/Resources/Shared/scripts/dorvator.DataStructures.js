// Placeholder of the platform's shared script dorvator.DataStructures.js: the pages that register it run without it.
