// Licence Activation: shows the application name of the server chosen in the server list.
function setServerAppName() {
    var servers = document.querySelector('select[id$="lstServers"]');
    var appNames = document.querySelector('select[id$="lstServerAppNames"]');
    var label = document.querySelector('span[id$="LblSelectedServerAppName"]');
    if (!servers || !appNames || !label) {
        return;
    }
    appNames.value = servers.value;
    var option = appNames.options[appNames.selectedIndex];
    label.innerHTML = option ? option.text : '';
}
