// Placeholder of the platform's shared script jquery.mousewheel.js: the pages that register it run without it.
