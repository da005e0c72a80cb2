// Stand-in for the document server (its REST API, sign-in page and token service), which can't be had here.
// A small working replacement for the MisaTor client: the data is read from data.json at start, kept in
// memory and changed by the calls. Reached through http_proxy, it also stands in for the program's download
// host (serviceurls.xml; licence files are always refused).
using System.Net;
using System.Text;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.WebUtilities;
using Microsoft.Extensions.Primitives;

// Every request goes through one handler, which buffers the body and then routes it under a single
// lock. A host name that is neither localhost nor an IP address goes to the download-host answers.
// The two OAuth paths issue codes and tokens. Every other request needs an access token from
// X-Auth-Token or a Bearer header before it reaches the REST routes under the customer id taken
// from data.json.
var builder = WebApplication.CreateBuilder(args);
builder.Logging.ClearProviders();
builder.WebHost.ConfigureKestrel(o => o.Limits.MaxRequestBodySize = null);
if (string.IsNullOrEmpty(builder.Configuration["urls"])) builder.WebHost.UseUrls("http://127.0.0.1:5080");
var root = builder.Environment.ContentRootPath;
var dataFile = builder.Configuration["data"] ?? new[] { Path.Combine(root, "data.json"), Path.Combine(root, "stubs", "WorkServer", "data.json"),
    Path.Combine(AppContext.BaseDirectory, "data.json") }.First(File.Exists);
var store = new Store(JsonNode.Parse(File.ReadAllText(dataFile), null, new JsonDocumentOptions { CommentHandling = JsonCommentHandling.Skip })!.AsObject(), builder.Configuration["token_life"]);
var app = builder.Build();
app.Run(store.Handle);
Console.WriteLine($"Document server stand-in: data {dataFile}, token life {store.Life} s");
app.Run();

record R(int Status, JsonNode? Json = null, byte[]? Bytes = null, string? Type = null, string? File = null, string? Location = null);
record Who(JsonObject User, string Scope) { public DateTime Expires; }

class Store
{
    readonly JsonObject D;
    public readonly int Life;
    readonly object gate = new();
    readonly Dictionary<string, Who> access = new(), refresh = new(), codes = new();
    readonly Dictionary<string, long> reserved = new(StringComparer.OrdinalIgnoreCase);
    static readonly JsonSerializerOptions JO = new() { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping };
    const StringComparison IC = StringComparison.OrdinalIgnoreCase;
    const RegexOptions RI = RegexOptions.IgnoreCase | RegexOptions.Singleline;
    static readonly HashSet<string> Reserved = new(StringComparer.OrdinalIgnoreCase) { "limit", "offset", "cursor", "paging_mode",
        "sort_order", "total", "include_subtree", "results", "latest", "include_folders", "exclude_shortcuts", "exclude_docs",
        "exclude_emails", "email_only", "container_id", "document_number", "document_version", "anywhere", "comments",
        "create_date", "create_date_from", "create_date_to", "edit_date", "edit_date_from", "edit_date_to",
        "name_or_description", "query", "alias", "parent_alias", "timezone_offset" };

    public Store(JsonObject d, string? lifeOption)
    {
        D = d;
        Life = int.TryParse(lifeOption, out var l) ? l : (int)L(d["token_life_seconds"] ?? 1800);
        // A later version takes the fields it lacks from version 1; "copy_of": N from document N.
        foreach (var doc in Docs.ToList())
        {
            var from = doc["copy_of"] is JsonNode c ? FindDoc(S(doc, "database"), L(c), 1)
                : L(doc["version"]) > 1 ? FindDoc(S(doc, "database"), L(doc["document_number"]), 1) : null;
            doc.Remove("copy_of");
            if (from != null)
                foreach (var kv in from.ToList())
                    if (!doc.ContainsKey(kv.Key) && kv.Key is not ("content" or "content_b64")) doc[kv.Key] = kv.Value?.DeepClone();
        }
    }

    // ---------- small helpers ----------
    static bool Eq(string? a, string? b) => string.Equals(a, b, IC);
    static string S(JsonNode? n, string k) => n is JsonObject o && o[k] is JsonNode v
        ? (v.GetValueKind() == JsonValueKind.String ? v.GetValue<string>() : v.ToJsonString()) : "";
    static long L(JsonNode? n) => long.TryParse(n?.ToJsonString().Trim('"'), out var x) ? x : 0;
    static string Db(string id) => id.Split('!')[0];
    static R Ok(JsonNode data, int status = 200) => new(status, new JsonObject { ["data"] = data });
    static R Err(int status, string msg) => new(status, new JsonObject { ["error"] = new JsonObject { ["code"] = status, ["message"] = msg } });
    static JsonArray Arr(IEnumerable<JsonNode?> items) => new(items.ToArray());
    JsonArray A(string k) => D[k]!.AsArray();
    IEnumerable<JsonObject> Objs(string k) => A(k).Select(x => x!.AsObject());
    IEnumerable<JsonObject> Docs => Objs("documents");
    IEnumerable<JsonObject> Folders => Objs("folders");
    JsonObject? ById(string k, string id) => Objs(k).FirstOrDefault(o => Eq(S(o, "id"), id));
    JsonObject? Container(string id) => ById("workspaces", id) ?? ById("folders", id);
    JsonObject? FindDoc(string db, long num, long ver) => Docs.FirstOrDefault(d => Eq(S(d, "database"), db)
        && L(d["document_number"]) == num && L(d["version"]) == ver);
    JsonObject? DocById(string id)
    {
        var m = Regex.Match(id, @"^([^!]+)!(\d+)(?:\.(\d+))?$");
        if (!m.Success) return null;
        long num = long.Parse(m.Groups[2].Value);
        if (m.Groups[3].Success) return FindDoc(m.Groups[1].Value, num, long.Parse(m.Groups[3].Value));
        return Docs.Where(d => Eq(S(d, "database"), m.Groups[1].Value) && L(d["document_number"]) == num).MaxBy(d => L(d["version"]));
    }
    JsonObject? User(string id) => ById("users", id);
    bool InGroup(JsonObject u, string g) => u["groups"]?.AsArray().Any(x => Eq(x?.ToString(), g)) == true;
    static bool Glob(string value, string pattern) => pattern.Contains('*')
        ? Regex.IsMatch(value, "^" + Regex.Escape(pattern).Replace("\\*", ".*") + "$", RI) : Eq(value, pattern);
    static bool Like(string value, string pattern) => pattern.Contains('*') ? Glob(value, pattern) : value.Contains(pattern, IC);
    static bool FieldsMatch(JsonObject o, IQueryCollection q) =>
        q.Where(kv => !Reserved.Contains(kv.Key) && !string.IsNullOrEmpty(kv.Value)).All(kv => Glob(S(o, kv.Key), kv.Value!));

    static byte[] Bytes(JsonObject d) => d["content_b64"] is JsonNode b ? Convert.FromBase64String(b.GetValue<string>())
        : Encoding.UTF8.GetBytes(S(d, "content"));
    static bool IsEmail(JsonObject d) => S(d, "extension").ToLower() is "eml" or "msg" || S(d, "type") is "MIME" or "MAPI";
    static string DocId(JsonObject d) => $"{S(d, "database")}!{L(d["document_number"])}.{L(d["version"])}";
    static string Ascii(string s) => Regex.Replace(s, "[^\\x20-\\x7e]|\"", "_");

    bool Under(string id, string top)
    {
        for (var x = Container(id); x != null; x = Container(S(x, "parent_id")))
            if (Eq(S(x, "id"), top)) return true;
        return false;
    }

    string WsOf(JsonObject c)
    {
        for (var x = c; x != null; x = Container(S(x, "parent_id")))
            if (ById("workspaces", S(x, "id")) != null) return S(x, "id");
        return "";
    }

    // ---------- objects as the client sees them ----------
    JsonObject WsOut(JsonObject w)
    {
        var o = w.DeepClone().AsObject(); var id = S(w, "id");
        o["wstype"] = "workspace"; o["database"] = Db(id);
        o["has_subfolders"] = Folders.Any(f => Eq(S(f, "parent_id"), id));
        return o;
    }
    JsonObject FolderOut(JsonObject f)
    {
        var o = f.DeepClone().AsObject(); var id = S(f, "id");
        o.Remove("items"); o.Remove("searchprofile");
        o["wstype"] = "folder"; o["database"] = Db(id); o["workspace_id"] = WsOf(f);
        o["has_subfolders"] = Folders.Any(x => Eq(S(x, "parent_id"), id));
        o["has_documents"] = Docs.Any(d => Eq(S(d, "folder_id"), id));
        o["profile"] ??= new JsonObject();
        if (!o.ContainsKey("owner")) o["owner"] = S(ById("workspaces", WsOf(f)), "owner");
        return o;
    }
    JsonObject DocOut(JsonObject d)
    {
        var o = d.DeepClone().AsObject();
        o.Remove("content"); o.Remove("content_b64");
        o["id"] = DocId(d); o["size"] = Bytes(d).Length; o["wstype"] = IsEmail(d) ? "email" : "document";
        return o;
    }
    static JsonObject Shortcut(JsonObject t, string type) => new()
    {
        ["id"] = S(t, "id"), ["name"] = S(t, "name"), ["wstype"] = type, ["database"] = Db(S(t, "id")),
        ["target"] = new JsonObject { ["id"] = S(t, "id"), ["database"] = Db(S(t, "id")), ["wstype"] = type == "workspace_shortcut" ? "workspace" : "folder" }
    };
    JsonObject? ItemOut(string id) => ById("workspaces", id) is JsonObject w ? Shortcut(w, "workspace_shortcut")
        : ById("folders", id) is JsonObject f ? (S(f, "folder_type") == "category" ? FolderOut(f) : Shortcut(f, "folder_shortcut")) : null;
    JsonObject UserOut(JsonObject u) => new()
    {
        ["id"] = S(u, "id"), ["name"] = S(u, "id"), ["full_name"] = S(u, "full_name"), ["email"] = S(u, "email"),
        ["preferred_library"] = S(u, "preferred_library"), ["wstype"] = "user"
    };
    JsonObject ClassOut(JsonObject c) { var o = c.DeepClone().AsObject(); o.Remove("subclasses"); return o; }
    JsonArray UserList(string key, string user) => (D[key] as JsonObject)?[user.ToLower()] as JsonArray ?? new JsonArray();

    // Pages a list: offset or cursor, limit; total=true adds total_count. A full page carries a cursor, so the
    // page after the last full one comes back empty and without a cursor, which ends the client's paging.
    static R Page(HttpRequest r, IEnumerable<JsonObject> all, bool nest)
    {
        var items = all.ToList(); int off = 0;
        if (int.TryParse(r.Query["offset"], out var o)) off = o;
        string? cur = r.Query["cursor"];
        if (!string.IsNullOrEmpty(cur))
            try { off = int.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(cur))); } catch { return Err(400, "bad cursor"); }
        int lim = int.TryParse(r.Query["limit"], out var l) && l > 0 ? l : 500;
        var page = Arr(items.Skip(off).Take(lim));
        var res = new JsonObject { ["data"] = nest ? new JsonObject { ["results"] = page } : page };
        if (off + lim <= items.Count) res["cursor"] = Convert.ToBase64String(Encoding.UTF8.GetBytes((off + lim).ToString()));
        if (r.Query["total"] == "true") res["total_count"] = items.Count;
        return new R(200, res);
    }

    // Documents of a library as the query asks (latest versions unless latest=false). container_id takes the
    // folder's subtree unless include_subtree=false; a container given by the path takes the folder alone.
    IEnumerable<JsonObject> DocQuery(string db, IQueryCollection q, string? container = null)
    {
        var ds = Docs.Where(d => Eq(S(d, "database"), db)).ToList();
        var latest = ds.GroupBy(d => L(d["document_number"])).ToDictionary(g => g.Key, g => g.Max(d => L(d["version"])));
        bool subtree = container == null && q["include_subtree"] != "false";
        container ??= q["container_id"];
        IEnumerable<JsonObject> r = ds;
        if (!string.IsNullOrEmpty(container)) r = r.Where(d => subtree ? Under(S(d, "folder_id"), container) : Eq(S(d, "folder_id"), container));
        if (q["latest"] != "false") r = r.Where(d => L(d["version"]) == latest[L(d["document_number"])]);
        string dn = q["document_number"].ToString();
        var m = Regex.Match(dn, @"^([<>]=?)?\s*(\d+)$");
        if (m.Success)
        {
            long n = long.Parse(m.Groups[2].Value);
            Func<long, bool> t = m.Groups[1].Value switch { "<" => x => x < n, "<=" => x => x <= n, ">" => x => x > n, ">=" => x => x >= n, _ => x => x == n };
            r = r.Where(d => t(L(d["document_number"])));
        }
        if (!string.IsNullOrEmpty(q["document_version"])) r = r.Where(d => S(d, "version") == q["document_version"]);
        if (q["email_only"] == "true" || q["exclude_docs"] == "true") r = r.Where(IsEmail);
        if (q["exclude_emails"] == "true") r = r.Where(d => !IsEmail(d));
        if (!string.IsNullOrEmpty(q["anywhere"])) r = r.Where(d => Like(S(d, "name"), q["anywhere"]!) || Encoding.UTF8.GetString(Bytes(d)).Contains(q["anywhere"]!, IC));
        if (!string.IsNullOrEmpty(q["comments"])) r = r.Where(d => Like(S(d, "comment"), q["comments"]!));
        foreach (var f in new[] { "create_date", "edit_date" })
        {
            string from = q[f + "_from"].ToString(), to = q[f + "_to"].ToString();
            if (from != "") r = r.Where(d => string.CompareOrdinal(S(d, f), from) >= 0);
            if (to != "") r = r.Where(d => string.CompareOrdinal(S(d, f)[..Math.Min(10, S(d, f).Length)], to[..Math.Min(10, to.Length)]) <= 0);
        }
        r = r.Where(d => FieldsMatch(d, q));
        var sorted = r.OrderBy(d => L(d["document_number"])).ThenBy(d => L(d["version"]));
        return q["sort_order"] == "desc" ? sorted.Reverse() : sorted;
    }

    // Children of a workspace, tab or folder: its folders, then (for folders) its documents, newest number first.
    IEnumerable<JsonObject> Children(string id, IQueryCollection q)
    {
        var list = new List<JsonObject>();
        if (q["include_folders"] != "false") list.AddRange(Folders.Where(f => Eq(S(f, "parent_id"), id)).Select(FolderOut));
        var c = Container(id);
        if (c != null && S(c, "folder_type") == "category" && q["include_folders"] != "false")
            list.AddRange((c["items"] as JsonArray ?? new JsonArray()).Select(x => ItemOut(x!.ToString())).OfType<JsonObject>());
        if (c != null && S(c, "folder_type") == "regular" && !(q["exclude_docs"] == "true" && q["exclude_emails"] == "true"))
            list.AddRange(DocQuery(Db(id), q, id).OrderByDescending(d => L(d["document_number"])).ThenBy(d => L(d["version"])).Select(DocOut));
        return list;
    }

    IEnumerable<JsonObject> WsSearch(string? db, IQueryCollection q)
    {
        var r = Objs("workspaces").Where(w => db == null || Eq(Db(S(w, "id")), db));
        foreach (var k in new[] { "name_or_description", "query" })
            if (!string.IsNullOrEmpty(q[k])) r = r.Where(w => Like(S(w, "name"), q[k]!) || Like(S(w, "description"), q[k]!));
        r = r.Where(w => FieldsMatch(w, q)).OrderBy(w => S(w, "name"));
        return (q["sort_order"] == "desc" ? r.Reverse() : r).Select(WsOut);
    }

    static JsonObject Ops(JsonObject c, bool ws)
    {
        bool ro = c["readonly"]?.GetValue<bool>() == true; string ft = ws ? "workspace" : S(c, "folder_type");
        return new JsonObject
        {
            ["view"] = true, ["edit"] = !ro, ["delete"] = false, ["add_content"] = !ro && ft == "regular",
            ["add_folders"] = !ro && ft is "workspace" or "tab" or "regular"
        };
    }

    // ---------- HTTP ----------
    public async Task Handle(HttpContext ctx)
    {
        var req = ctx.Request; byte[] body;
        using (var ms = new MemoryStream()) { await req.Body.CopyToAsync(ms); body = ms.ToArray(); }
        R res;
        lock (gate) { try { res = Dispatch(ctx, body); } catch (Exception e) { res = Err(500, e.Message); } }
        Console.WriteLine($"{req.Method} {req.Host}{req.Path}{req.QueryString} -> {res.Status}");
        ctx.Response.StatusCode = res.Status;
        if (res.Location != null) ctx.Response.Headers.Location = res.Location;
        if (res.File != null) ctx.Response.Headers.ContentDisposition = $"attachment; filename=\"{Ascii(res.File)}\"";
        if (res.Bytes != null) { ctx.Response.ContentType = res.Type ?? "application/octet-stream"; await ctx.Response.Body.WriteAsync(res.Bytes); }
        else if (res.Json != null) { ctx.Response.ContentType = "application/json; charset=utf-8"; await ctx.Response.WriteAsync(res.Json.ToJsonString(JO)); }
    }

    static Dictionary<string, StringValues> Form(HttpRequest r, byte[] body)
    {
        var f = QueryHelpers.ParseQuery(r.QueryString.Value);
        if (r.ContentType?.Contains("form-urlencoded", IC) == true)
            foreach (var kv in QueryHelpers.ParseQuery(Encoding.UTF8.GetString(body))) f[kv.Key] = kv.Value;
        return f;
    }

    R Dispatch(HttpContext ctx, byte[] body)
    {
        var req = ctx.Request; string path = req.Path.Value ?? "/";
        if (Regex.IsMatch(path, "licen[cs]e", RI)) return Err(403, "licence files are not served");
        if (!(Eq(req.Host.Host, "localhost") || IPAddress.TryParse(req.Host.Host, out _))) return DownloadHost(ctx, path);
        if (path == "/auth/oauth2/token") return Token(Form(req, body));
        if (path == "/auth/oauth2/authorize") return Authorize(Form(req, body));
        var who = Auth(req);
        if (who == null) return Err(401, "missing, unknown or expired token");
        if (path == "/api")
            return Ok(new JsonObject
            {
                ["user"] = new JsonObject { ["id"] = S(who.User, "id"), ["name"] = S(who.User, "id"), ["full_name"] = S(who.User, "full_name"), ["email"] = S(who.User, "email"), ["customer_id"] = S(D, "customer_id") },
                ["work"] = new JsonObject { ["preferred_library"] = S(who.User, "preferred_library"), ["libraries"] = Arr(Objs("libraries").Select(l => JsonValue.Create(S(l, "id")))) },
                ["scope"] = who.Scope
            });
        if (path == "/work/web/startup/init-data")
        {
            var caps = new JsonObject();
            foreach (var l in Objs("libraries")) caps[S(l, "id")] = new JsonObject { ["0"] = new JsonObject { ["locale"] = "1033" } };
            return Ok(new JsonObject { ["user"] = UserOut(who.User), ["all_captions"] = caps });
        }
        var m = Regex.Match(path, "^/(?:work/)?api/v2/customers/([^/]+)(/.*)$");
        if (!m.Success || m.Groups[1].Value != S(D, "customer_id")) return Err(404, "no such path");
        return Rest(req.Method, m.Groups[2].Value.TrimEnd('/'), req, body, who);
    }

    R DownloadHost(HttpContext ctx, string path)
    {
        if (Eq(path, "/public/serviceurls.xml"))
        {
            var local = $"http://{ctx.Connection.LocalIpAddress?.MapToIPv4()}:{ctx.Connection.LocalPort}";
            var xml = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<ServiceUrls>\n" +
                $"  <SyseroCloudURL>{local}/cloud?email=##emailaddress##&amp;user=##username##&amp;company=##companyname##</SyseroCloudURL>\n</ServiceUrls>\n";
            return new R(200, Bytes: Encoding.UTF8.GetBytes(xml), Type: "text/xml");
        }
        return Err(404, "not found");
    }

    // ---------- sign-in and tokens ----------
    R Issue(JsonObject user, string scope)
    {
        scope = Eq(scope, "admin") && InGroup(user, "NRTADMIN") ? "admin" : "user";
        string at = Guid.NewGuid().ToString("N"), rt = Guid.NewGuid().ToString("N");
        access[at] = new Who(user, scope) { Expires = DateTime.UtcNow.AddSeconds(Life) };
        refresh[rt] = new Who(user, scope);
        return new R(200, new JsonObject { ["access_token"] = at, ["token_type"] = "bearer", ["expires_in"] = Life, ["refresh_token"] = rt, ["scope"] = scope });
    }
    static R OAuthErr(int status, string err, string desc) => new(status, new JsonObject { ["error"] = err, ["error_description"] = desc });

    /// <summary>
    /// This token endpoint reads no client_id or client secret. For authorization_code it also does
    /// not compare redirect_uri with the one given at the authorize step, which an OAuth 2.0 server
    /// is required to check.
    /// </summary>
    R Token(Dictionary<string, StringValues> f)
    {
        string G(string k) => f.TryGetValue(k, out var v) ? v.ToString() : "";
        switch (G("grant_type"))
        {
            case "password":
                var u = User(G("username"));
                if (u == null || S(u, "password") != G("password")) return OAuthErr(400, "invalid_grant", "wrong user name or password");
                return Issue(u, G("scope"));
            case "authorization_code":
                if (!codes.Remove(G("code"), out var c)) return OAuthErr(400, "invalid_grant", "unknown or used code");
                return Issue(c.User, c.Scope);
            case "refresh_token":
                if (!refresh.Remove(G("refresh_token"), out var r)) return OAuthErr(400, "invalid_grant", "unknown refresh token");
                return Issue(r.User, r.Scope);
            default: return OAuthErr(400, "unsupported_grant_type", "grant_type must be password, authorization_code or refresh_token");
        }
    }

    // The sign-in page's plain stand-in: it signs in its configured user, then redirects with a code;
    // like a real server it answers no tokens here, and refuses a request with no redirect_uri.
    R Authorize(Dictionary<string, StringValues> f)
    {
        var user = User(S(D, "signin_user"));
        if (user == null) return OAuthErr(400, "access_denied", "no sign-in user configured");
        // response_type and client_id are never read here, although an OAuth 2.0 authorization
        // request requires response_type. Codes stored in codes also carry no expiry and stay
        // valid until one token request uses them.
        string scope = f.TryGetValue("scope", out var s) ? s.ToString() : "user";
        if (!f.TryGetValue("redirect_uri", out var redirect) || redirect.ToString() == "") return OAuthErr(400, "invalid_request", "redirect_uri is missing");
        var code = Guid.NewGuid().ToString("N");
        codes[code] = new Who(user, Eq(scope, "admin") && InGroup(user, "NRTADMIN") ? "admin" : "user");
        var loc = redirect + (redirect.ToString().Contains('?') ? "&" : "?") + "code=" + code;
        if (f.TryGetValue("state", out var st)) loc += "&state=" + Uri.EscapeDataString(st.ToString());
        return new R(302, Location: loc);
    }

    Who? Auth(HttpRequest r)
    {
        string t = r.Headers["X-Auth-Token"].ToString();
        if (t == "" && r.Headers.Authorization.ToString().StartsWith("Bearer ", IC)) t = r.Headers.Authorization.ToString()[7..];
        if (!access.TryGetValue(t, out var w)) return null;
        if (w.Expires < DateTime.UtcNow) { access.Remove(t); return null; }
        w.Expires = DateTime.UtcNow.AddSeconds(Life); // each use extends the token's life, as the client expects
        return w;
    }

    // ---------- REST API under /api/v2/customers/{cid} ----------
    R Rest(string method, string p, HttpRequest req, byte[] body, Who who)
    {
        var q = req.Query; Match mm = Match.Empty;
        bool Is(string meth, string pat) => Eq(meth, method) && (mm = Regex.Match(p, "^" + pat + "$", RI)).Success;
        string G(int i) => mm.Groups[i].Value;
        JsonObject? Body() { try { return body.Length == 0 ? null : JsonNode.Parse(body) as JsonObject; } catch { return null; } }
        const string LIB = "/libraries/([^/]+)";
        if (Regex.Match(p, "^" + LIB) is { Success: true } lm && ById("libraries", lm.Groups[1].Value) == null)
            return Err(404, "no such library " + lm.Groups[1].Value);

        if (Is("GET", "/libraries")) return Page(req, Objs("libraries").Select(l => { var o = l.DeepClone().AsObject(); o["wstype"] = "library"; return o; }), false);
        if (Is("GET", "/workspaces")) return Page(req, WsSearch(null, q), true);
        if (Is("GET", LIB + "/captions"))
            return Page(req, Objs("captions").Select(c => { var o = c.DeepClone().AsObject(); o["locale"] = "1033"; o["database"] = G(1); return o; }), false);
        if (Is("GET", LIB + "/classes"))
            return Page(req, Objs("classes").Where(c => (q["alias"].Count == 0 || Eq(S(c, "id"), q["alias"]))
                && (string.IsNullOrEmpty(q["query"]) || Like(S(c, "id"), q["query"]!) || Like(S(c, "description"), q["query"]!))).Select(ClassOut), false);
        if (Is("GET", LIB + "/classes/([^/]+)")) return ById("classes", G(2)) is JsonObject c1 ? Ok(ClassOut(c1)) : Err(404, "no such class");
        if (Is("GET", LIB + "/classes/([^/]+)/subclasses"))
            return ById("classes", G(2)) is JsonObject c2 ? Page(req, c2["subclasses"]!.AsArray().Select(x => { var o = x!.DeepClone().AsObject(); o["parent"] = S(c2, "id"); return o; }), false) : Err(404, "no such class");
        if (Is("GET", LIB + "/types"))
            return Page(req, Objs("types").Where(t => (q["alias"].Count == 0 || Eq(S(t, "id"), q["alias"]) || t["extensions"]!.AsArray().Any(e => Eq(e!.ToString(), q["alias"].ToString().TrimStart('.'))))
                && (string.IsNullOrEmpty(q["query"]) || Like(S(t, "id"), q["query"]!) || Like(S(t, "description"), q["query"]!)))
                .Select(t => { var o = t.DeepClone().AsObject(); o["app_extension"] = t["extensions"]![0]!.ToString(); return o; }), false);
        if (Is("GET", LIB + "/users"))
            return Page(req, Objs("users").Where(u => (q["alias"].Count == 0 || Eq(S(u, "id"), q["alias"]))
                && (string.IsNullOrEmpty(q["query"]) || Like(S(u, "id"), q["query"]!) || Like(S(u, "full_name"), q["query"]!))).Select(UserOut), false);
        if (Is("GET", LIB + "/users/([^/]+)/role"))
            return User(G(2)) is JsonObject u1 ? new R(200, new JsonObject { ["role_alias"] = S(u1, "role"), ["data"] = new JsonObject { ["role_alias"] = S(u1, "role") } }) : Err(404, "no such user");
        if (Is("GET", LIB + "/roles/([^/]+)"))
            return ById("roles", G(2)) is JsonObject r1 ? Ok(new JsonObject { ["id"] = S(r1, "id"), ["database"] = G(1), ["m2_bits"] = r1["m2_bits"]!.DeepClone() }) : Err(404, "no such role");
        if (Is("GET", LIB + "/users/([^/]+)/groups"))
            return User(G(2)) is JsonObject u2 ? Page(req, u2["groups"]!.AsArray().Select(g => g!.ToString()).Where(g => q["alias"].Count == 0 || Eq(g, q["alias"]))
                .Select(g => new JsonObject { ["id"] = g, ["database"] = G(1) }), false) : Err(404, "no such user");

        // My Matters, subscriptions, recent workspaces, favorites
        if (Is("GET", LIB + "/users/([^/]+)/my-matters/children"))
            return User(G(2)) is JsonObject ? Page(req, UserList("my_matters", G(2)).Select(x => ItemOut(x!.ToString())).OfType<JsonObject>(), false) : Err(404, "no such user");
        if (Is("GET", LIB + "/users/([^/]+)/my-matters/subscriptions"))
            return Page(req, UserList("subscriptions", G(2)).Select(x => User(x!.ToString())).OfType<JsonObject>().Select(u => new JsonObject
            {
                ["id"] = S(u, "id"), ["userid"] = S(u, "id"), ["full_name"] = S(u, "full_name"), ["wstype"] = "my_matters_subscription", ["database"] = S(u, "preferred_library")
            }), false);
        if (Is("GET", LIB + "/users/([^/]+)/my-matters/categories/([^/]+)/children"))
            return ById("folders", G(3)) is JsonObject cat && S(cat, "folder_type") == "category"
                ? Page(req, (cat["items"] as JsonArray ?? new JsonArray()).Select(x => ItemOut(x!.ToString())).OfType<JsonObject>(), false) : Err(404, "no such category");
        if (Is("POST", LIB + "/users/([^/]+)/my-matters/children") || Is("POST", LIB + "/users/([^/]+)/my-matters/categories/([^/]+)/children"))
        {
            if (User(G(2)) is not JsonObject owner) return Err(404, "no such user");
            if (!Eq(S(owner, "id"), S(who.User, "id")) && who.Scope != "admin") return Err(403, "only the owner can change these My Matters");
            JsonArray list;
            if (mm.Groups[3].Success)
            {
                if (ById("folders", G(3)) is not JsonObject cat2 || S(cat2, "folder_type") != "category") return Err(404, "no such category");
                list = cat2["items"] as JsonArray ?? (JsonArray)(cat2["items"] = new JsonArray());
            }
            else
            {
                var mmx = D["my_matters"] as JsonObject ?? (JsonObject)(D["my_matters"] = new JsonObject());
                list = mmx[S(owner, "id").ToLower()] as JsonArray ?? (JsonArray)(mmx[S(owner, "id").ToLower()] = new JsonArray());
            }
            var id = S(Body(), "id");
            if (id == "") id = S(Body(), "target_id");
            if (ById("workspaces", id) is not JsonObject ws) return Err(Body() == null ? 400 : 404, "body must be {\"id\": workspace id} of an existing workspace");
            bool had = list.Any(x => Eq(x!.ToString(), id));
            if (!had) list.Add(S(ws, "id"));
            return Ok(Shortcut(ws, "workspace_shortcut"), had ? 200 : 201);
        }
        if (Is("GET", LIB + "/recent-workspaces"))
            return Page(req, UserList("recent_workspaces", S(who.User, "id")).Select(x => ById("workspaces", x!.ToString())).OfType<JsonObject>().Select(WsOut), true);
        if (Is("GET", LIB + "/my-favorites/children"))
            return Page(req, UserList("favorites", S(who.User, "id")).Select(x => Container(x!.ToString()) is JsonObject c
                ? Shortcut(c, ById("workspaces", x!.ToString()) != null ? "workspace_shortcut" : "folder_shortcut") : null).OfType<JsonObject>(), false);

        // workspaces, tabs, folders
        if (Is("GET", LIB + "/workspaces")) return Page(req, WsSearch(G(1), q), true);
        if (Is("GET", LIB + "/workspaces/([^/]+)")) return ById("workspaces", G(2)) is JsonObject w1 ? Ok(WsOut(w1)) : Err(404, "no such workspace");
        if (Is("GET", LIB + "/workspaces/([^/]+)/children") || Is("GET", LIB + "/tabs/([^/]+)/children") || Is("GET", LIB + "/folders/([^/]+)/children"))
            return Container(G(2)) is JsonObject ? Page(req, Children(G(2), q), false) : Err(404, "no such container");
        if (Is("POST", LIB + "/folders/([^/]+)/children/browse"))
        {
            if (Container(G(2)) is null) return Err(404, "no such folder");
            var b = Body(); var qd = new Dictionary<string, StringValues>();
            if (b?["filters"] is JsonObject fl) foreach (var kv in fl) qd[kv.Key] = S(fl, kv.Key);
            if (b?["limit"] is JsonNode ln) qd["limit"] = L(ln).ToString();
            var bq = new QueryCollection(qd);
            var items = Children(G(2), bq).Take(int.TryParse(bq["limit"], out var bl) && bl > 0 ? bl : 500);
            return Ok(Arr(items));
        }
        if (Is("GET", LIB + "/workspaces/([^/]+)/operations")) return ById("workspaces", G(2)) is JsonObject w2 ? Ok(Ops(w2, true)) : Err(404, "no such workspace");
        if (Is("GET", LIB + "/folders/([^/]+)/operations")) return ById("folders", G(2)) is JsonObject f2 ? Ok(Ops(f2, false)) : Err(404, "no such folder");
        if (Is("GET", LIB + "/folders"))
            return Page(req, Folders.Where(f => Eq(Db(S(f, "id")), G(1)) && (string.IsNullOrEmpty(q["container_id"]) || Eq(S(f, "parent_id"), q["container_id"]))
                && FieldsMatch(f, q)).Select(FolderOut), true);
        if (Is("GET", LIB + "/folders/([^/]+)")) return ById("folders", G(2)) is JsonObject f1 ? Ok(FolderOut(f1)) : Err(404, "no such folder");
        if (Is("GET", LIB + "/folders/([^/]+)/path"))
        {
            var chain = new List<JsonObject>();
            for (var c = Container(G(2)); c != null; c = Container(S(c, "parent_id")))
                chain.Insert(0, new JsonObject { ["id"] = S(c, "id"), ["name"] = S(c, "name"), ["wstype"] = ById("workspaces", S(c, "id")) != null ? "workspace" : "folder" });
            return chain.Count == 0 ? Err(404, "no such folder") : Ok(Arr(chain));
        }
        if (Is("POST", LIB + "/folders/([^/]+)/subfolders") || Is("POST", LIB + "/workspaces/([^/]+)/folders")) return CreateFolder(G(2), Body(), who);
        if (Is("GET", LIB + "/search-folders/([^/]+)"))
            return ById("folders", G(2)) is JsonObject sf && S(sf, "folder_type") == "search"
                ? Ok(new JsonObject { ["id"] = S(sf, "id"), ["name"] = S(sf, "name"), ["database"] = G(1), ["wstype"] = "folder", ["folder_type"] = "search", ["searchprofile"] = sf["searchprofile"]!.DeepClone() })
                : Err(404, "no such search folder");

        // documents
        if (Is("GET", LIB + "/folders/([^/]+)/documents"))
            return ById("folders", G(2)) is JsonObject ? Page(req, DocQuery(G(1), q, G(2)).Select(DocOut), false) : Err(404, "no such folder");
        if (Is("POST", LIB + "/folders/([^/]+)/documents") || Is("POST", LIB + "/folders/([^/]+)/documents/supervised"))
            return ById("folders", G(2)) is JsonObject f3 ? Upload(f3, req, body, who, p.EndsWith("/supervised", IC)) : Err(404, "no such folder");
        if (Is("GET", LIB + "/documents")) return Page(req, DocQuery(G(1), q).Select(DocOut), true);
        if (Is("GET", LIB + "/documents/reserve")) return Ok(new JsonObject { ["document_number"] = NextDocNum(G(1)), ["database"] = G(1) });
        if (Is("GET", LIB + "/documents/([^/]+)/folders"))
            return DocById(G(2)) is JsonObject d3 ? Ok(Arr(Folders.Where(f => Eq(S(f, "id"), S(d3, "folder_id"))).Select(FolderOut))) : Err(404, "no such document");
        if (Is("GET", LIB + "/documents/([^/]+)/download"))
            return DocById(G(2)) is JsonObject d2 ? new R(200, Bytes: Bytes(d2), File: S(d2, "name") + "." + S(d2, "extension")) : Err(404, "no such document");
        if (Is("GET", LIB + "/email/([^/]+)"))
        {
            if (DocById(G(2)) is not JsonObject e || !IsEmail(e)) return Err(404, "no such e-mail");
            var raw = Bytes(e); var o = DocOut(e);
            var head = Regex.Replace(Regex.Split(Encoding.UTF8.GetString(raw), "\r?\n\r?\n")[0], "\r?\n[ \t]+", " ");
            foreach (var h in new[] { "subject", "from", "to", "cc", "date" })
                o[h == "date" ? "sent_date" : h] = Regex.Match(head, "^" + h + ":[ \t]*(.*?)\r?$", RegexOptions.IgnoreCase | RegexOptions.Multiline).Groups[1].Value;
            // The dates as the API gives them (ISO 8601): sent from Date, received from the first Received header's date.
            string Iso(string v) => DateTimeOffset.TryParse(Regex.Replace(v, @"^\w+,\s*|\s*\(.*\)$", ""), out var t) ? t.UtcDateTime.ToString("yyyy-MM-ddTHH:mm:ssZ") : "";
            o["sent_date"] = Iso(S(o, "sent_date"));
            o["received_date"] = Iso(Regex.Match(head, "^received:.*;\\s*(.*?)\r?$", RegexOptions.IgnoreCase | RegexOptions.Multiline).Groups[1].Value);
            o["attachments"] = Arr(Attachments(raw).Select((a, i) => new JsonObject { ["id"] = (i + 1).ToString(), ["name"] = a.Name, ["size"] = a.Data.Length }));
            return Ok(o);
        }
        if (Is("GET", LIB + "/email/([^/]+)/attachments/([^/]+)/download"))
        {
            if (DocById(G(2)) is not JsonObject e || !IsEmail(e)) return Err(404, "no such e-mail");
            var atts = Attachments(Bytes(e));
            return int.TryParse(G(3), out var n) && n >= 1 && n <= atts.Count ? new R(200, Bytes: atts[n - 1].Data, File: atts[n - 1].Name) : Err(404, "no such attachment");
        }
        if (Is("GET", LIB + "/customs/([^/]+)/([^/]+)"))
        {
            var entry = (D["customs"]?[G(2).ToLower()] as JsonArray)?.Select(x => x!.AsObject())
                .FirstOrDefault(c => Eq(S(c, "id"), G(3)) && (string.IsNullOrEmpty(q["parent_alias"]) || Eq(S(c, "parent"), q["parent_alias"])));
            return entry != null ? Ok(entry.DeepClone()) : Err(404, $"{G(2)} value {G(3)} not found");
        }
        return Err(404, "no such path: " + method + " " + p);
    }

    long NextDocNum(string db)
    {
        long n = Math.Max(Docs.Where(d => Eq(S(d, "database"), db)).Select(d => L(d["document_number"])).DefaultIfEmpty(0).Max(),
            reserved.GetValueOrDefault(db)) + 1;
        reserved[db] = n;
        return n;
    }

    R CreateFolder(string parentId, JsonObject? b, Who who)
    {
        if (Container(parentId) is not JsonObject parent) return Err(404, "no such parent");
        bool isWs = ById("workspaces", parentId) != null;
        string pt = isWs ? "workspace" : S(parent, "folder_type"), name = S(b, "name"), ft = S(b, "folder_type");
        if (ft == "") ft = "regular";
        if (name == "") return Err(400, "name is required");
        if (pt is "search" or "category" || !Ops(parent, isWs)["add_folders"]!.GetValue<bool>()) return Err(403, "no folders can be added here");
        if (ft != "regular" && !(ft == "tab" && isWs)) return Err(400, "folder_type must be regular (or tab under a workspace)");
        string db = Db(parentId);
        long next = Objs("workspaces").Concat(Folders).Where(c => Eq(Db(S(c, "id")), db))
            .Select(c => long.TryParse(S(c, "id").Split('!').Last(), out var x) ? x : 0).DefaultIfEmpty(0).Max() + 1;
        var f = new JsonObject
        {
            ["id"] = $"{db}!{next}", ["name"] = name, ["description"] = S(b, "description"), ["folder_type"] = ft, ["parent_id"] = S(parent, "id"),
            ["owner"] = S(who.User, "id"), ["profile"] = (b?["profile"] ?? parent["profile"])?.DeepClone() ?? new JsonObject()
        };
        A("folders").Add(f);
        return Ok(FolderOut(f), 201);
    }

    // Upload: the client's hand-built multipart body is split on its boundary leniently.
    R Upload(JsonObject folder, HttpRequest req, byte[] body, Who who, bool supervised)
    {
        if (supervised && who.Scope != "admin") return Err(403, "supervised import needs the admin scope");
        if (!Ops(folder, false)["add_content"]!.GetValue<bool>()) return Err(403, "documents can't be added to this folder");
        var (profile, fileName, bytes) = Multipart(req.ContentType, body);
        if (profile == null || bytes == null) return Err(400, "the body needs a profile part and a file part");
        var dp = profile["doc_profile"] as JsonObject ?? profile;
        string db = Db(S(folder, "id")), ext = S(dp, "extension");
        if (ext == "") ext = Path.GetExtension(fileName ?? "").TrimStart('.');
        if (ById("classes", S(dp, "class")) is not JsonObject cls) return Err(400, $"class '{S(dp, "class")}' is not valid");
        var type = S(dp, "type") != "" ? ById("types", S(dp, "type"))
            : Objs("types").FirstOrDefault(t => t["extensions"]!.AsArray().Any(e => Eq(e!.ToString(), ext)));
        if (type == null) return Err(400, $"type '{S(dp, "type")}' is not valid for extension '{ext}'");
        foreach (var k in new[] { "author", "operator" })
            if (S(dp, k) != "" && User(S(dp, k)) == null) return Err(400, $"{k} '{S(dp, k)}' is not a valid user");
        foreach (var rf in cls["required_fields"]?.AsArray() ?? new JsonArray())
            if (S(dp, rf!.ToString()) == "") return Err(400, $"required field {rf} is missing for class {S(cls, "id")}");
        if (cls["subclass_required"]?.GetValue<bool>() == true && !cls["subclasses"]!.AsArray().Any(s => Eq(S(s, "id"), S(dp, "subclass"))))
            return Err(400, $"a valid subclass is required for class {S(cls, "id")}");
        var d = new JsonObject();
        foreach (var kv in dp.ToList()) if (kv.Key is not ("size" or "database" or "document_number" or "version")) d[kv.Key] = kv.Value?.DeepClone();
        d["type"] = S(type, "id"); d["extension"] = ext;
        if (IsEmail(d) && Docs.FirstOrDefault(x => Eq(S(x, "database"), db) && IsEmail(x) && Bytes(x).AsSpan().SequenceEqual(bytes)) is JsonObject dup)
        {
            var o = DocOut(dup); o["activity_date"] = DateTime.UtcNow.ToString("o");
            return Ok(o, 200);
        }
        long num, ver = 1;
        if (supervised && S(profile, "supervised_import_type") == "specify_doc_num" && L(dp["document_number"]) > 0)
        {
            num = L(dp["document_number"]); ver = Math.Max(1, L(dp["version"]));
            if (FindDoc(db, num, ver) != null) return Err(409, $"document {num} version {ver} exists");
        }
        else num = NextDocNum(db);
        var now = DateTime.UtcNow.ToString("o");
        d["database"] = db; d["document_number"] = num; d["version"] = ver; d["folder_id"] = S(folder, "id");
        if (S(d, "name") == "") d["name"] = Path.GetFileNameWithoutExtension(fileName ?? "document");
        if (!supervised || S(d, "create_date") == "") d["create_date"] = now;
        if (!supervised || S(d, "edit_date") == "") d["edit_date"] = now;
        if (S(d, "operator") == "") d["operator"] = S(who.User, "id");
        d["last_user"] = S(who.User, "id");
        d["content_b64"] = Convert.ToBase64String(bytes);
        A("documents").Add(d);
        return Ok(DocOut(d), 201);
    }

    static (JsonObject? Profile, string? File, byte[]? Data) Multipart(string? ctype, byte[] body)
    {
        var bm = Regex.Match(ctype ?? "", "boundary=\"?([^\";]+)\"?", RI);
        if (!bm.Success) return default;
        var delim = Encoding.ASCII.GetBytes("--" + bm.Groups[1].Value.Trim());
        JsonObject? prof = null; string? file = null; byte[]? data = null;
        int pos = body.AsSpan().IndexOf(delim);
        while (pos >= 0)
        {
            int start = pos + delim.Length, rel = body.AsSpan(start).IndexOf(delim);
            if (rel < 0) break;
            var part = body[start..(start + rel)];
            int hs = part.Length >= 2 && part[0] == 13 && part[1] == 10 ? 2 : 0, he = part.AsSpan(hs).IndexOf("\r\n\r\n"u8);
            if (he >= 0)
            {
                he += hs;
                var head = Encoding.UTF8.GetString(part, hs, he - hs);
                int cs = he + 4, ce = part.Length;
                if (ce - cs >= 2 && part[ce - 2] == 13 && part[ce - 1] == 10) ce -= 2;
                var content = part[cs..ce];
                var fm = Regex.Match(head, "filename\\s*=\\s*\"([^\"]*)\"", RI);
                if (fm.Success) { file = fm.Groups[1].Value; data = content; }
                else try { prof = JsonNode.Parse(content) as JsonObject ?? prof; } catch { }
            }
            pos = start + rel;
        }
        return (prof, file, data);
    }

    // Attachments of a MIME message: the parts that carry a file name (base64 or as is).
    static List<(string Name, byte[] Data)> Attachments(byte[] raw)
    {
        var text = Encoding.Latin1.GetString(raw); var list = new List<(string, byte[])>();
        foreach (Match b in Regex.Matches(text, "boundary=\"?([^\"\\r\\n;]+)\"?", RegexOptions.IgnoreCase))
            foreach (var part in text.Split("--" + b.Groups[1].Value).Skip(1))
            {
                var sep = Regex.Match(part, "\r?\n\r?\n");
                if (!sep.Success) continue;
                var head = part[..sep.Index];
                var fm = Regex.Match(head, "(?:file)?name\\*?=\"?([^\"\\r\\n;]+)\"?", RegexOptions.IgnoreCase);
                if (!fm.Success || head.Contains("multipart/", IC)) continue;
                var content = Regex.Replace(part[(sep.Index + sep.Length)..], "\r?\n$", "");
                var data = Regex.IsMatch(head, "transfer-encoding:\\s*base64", RegexOptions.IgnoreCase)
                    ? Convert.FromBase64String(Regex.Replace(content, "\\s", "")) : Encoding.Latin1.GetBytes(content);
                list.Add((fm.Groups[1].Value, data));
            }
        return list;
    }
}
