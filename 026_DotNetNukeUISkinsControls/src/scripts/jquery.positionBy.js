/* jquery.positionBy.js: plugin script of the drop-down menu (placeholder; the menu renders without it). */
