// Stand-in for the host's route converter script (GitPath/syscode/slim-to-symfony-bundle.js),
// which the library runs in V8 when a PHP project crosses version 26. SlimToSymfony.parseRoutes
// turns each $app->get|post|put|delete|patch('pattern', handler) registration in the code into
// a route method with a #[Route('pattern', methods: ['VERB'])] attribute.
var SlimToSymfony = {
    parseRoutes: function (code) {
        var registration = /\$app->(get|post|put|delete|patch)\(\s*(['"])(.*?)\2\s*,/gi;
        var methods = [];
        var match;
        while ((match = registration.exec(code)) !== null) {
            var end = closingParenthesis(code, registration.lastIndex);
            var handler = code.substring(registration.lastIndex, end).trim();
            methods.push(routeMethod(match[1].toUpperCase(), match[3], handler));
            registration.lastIndex = end;
        }
        return methods.length > 0 ? methods.join("\n\n") + "\n" : code;
    }
};

// Index of the parenthesis that closes the call whose arguments start at from.
function closingParenthesis(code, from) {
    var depth = 1;
    for (var i = from; i < code.length; i++) {
        var c = code.charAt(i);
        if (c === "'" || c === '"') {
            for (i++; i < code.length && code.charAt(i) !== c; i++) {
                if (code.charAt(i) === "\\") i++;
            }
        } else if (c === "(") {
            depth++;
        } else if (c === ")" && --depth === 0) {
            return i;
        }
    }
    return code.length;
}

// getHelloName for GET /hello/{name}.
function methodName(verb, pattern) {
    return pattern.split(/[^A-Za-z0-9]+/).reduce(function (name, word) {
        return word ? name + word.charAt(0).toUpperCase() + word.substring(1) : name;
    }, verb.toLowerCase());
}

function routeMethod(verb, pattern, handler) {
    var closure = /^function\s*\(([^)]*)\)\s*(?:use\s*\([^)]*\)\s*)?\{([\s\S]*)\}$/.exec(handler);
    var parameters = closure ? closure[1].trim() : "$request, $response, array $args";
    var body = closure ? closure[2].replace(/^\s*\n|\s+$/g, "") : "    return (" + handler + ")($request, $response, $args);";
    return "#[Route('" + pattern + "', methods: ['" + verb + "'])]\n" +
        "public function " + methodName(verb, pattern) + "(" + parameters + ")\n{\n" + body + "\n}";
}
