// Placeholder for swfobject.js (media box of the grid, shown when "Show pictures and media" is on).
