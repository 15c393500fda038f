// Health Monitor: "check now" asks the web service for a logged health check, then shows the page again.
(function () {
    document.addEventListener('click', function (e) {
        var link = e.target;
        if (!link.className || link.className.indexOf('healthCheckNow') < 0) {
            return;
        }
        e.preventDefault();
        var box = link.parentNode;
        while (box && !box.getAttribute('data-service')) {
            box = box.parentNode;
        }
        var xhr = new XMLHttpRequest();
        xhr.open('POST', box.getAttribute('data-service') + '/CheckHealth');
        xhr.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
        xhr.onload = function () { window.location.reload(); };
        xhr.send('SaveLog=true');
    });
})();
