// Closes a popup window; reloads the page that opened it when reload is true.
function CloseAndReloadOpener(reload) {
    if (reload && window.opener && !window.opener.closed) {
        window.opener.location.reload();
    }
    window.close();
}
