// Placeholder of the platform's shared script dorvator.DropDownList.js: the pages that register it run without it.
