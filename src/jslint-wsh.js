// Windows Script Host driver, built in after a JSLint edition: lints standard input, writes
// each error to standard error and quits with 1 when there are any.
(function () {
    var i, lintError;
    if (!JSLINT(WScript.StdIn.ReadAll())) {
        for (i = 0; i < JSLINT.errors.length; i += 1) {
            lintError = JSLINT.errors[i];
            if (lintError) {
                WScript.StdErr.WriteLine('Lint at line ' + lintError.line + ' character ' +
                    lintError.character + ': ' + lintError.reason);
            }
        }
        WScript.Quit(1);
    }
}());
