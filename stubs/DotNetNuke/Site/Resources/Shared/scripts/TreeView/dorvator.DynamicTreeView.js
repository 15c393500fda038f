// Placeholder of the platform's shared script dorvator.DynamicTreeView.js: the pages that register it run without it.
