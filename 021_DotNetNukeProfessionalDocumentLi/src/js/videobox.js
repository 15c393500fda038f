// Placeholder for videobox.js (media box of the grid, shown when "Show pictures and media" is on).
