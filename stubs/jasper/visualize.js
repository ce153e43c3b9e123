// STAND-IN for the JasperReports Server client library, which can't be had here: visualize()
// hands the callback a v(selector) whose report() shows the resource path in the container,
// or calls the error handler when the credentials are empty.
function visualize(config, callback) {
    var auth = config.auth || {};
    callback(function (selector) {
        return {
            report: function (options) {
                if (!auth.name || !auth.password) {
                    options.error({ message: "Credenciales vacías" });
                    return;
                }
                document.querySelector(selector).textContent = options.resource;
            }
        };
    });
}
