// Stand-in for the online qualification-confirmation web API, which can't be reached from here.
// It listens on 127.0.0.1:8089 as the proxy of the programs that call the API (http_proxy). An https
// request arrives as CONNECT host:443: it answers 200 and completes TLS itself, with a self-signed
// certificate for both API hosts that it makes at each start and writes to MyNumApi.pem beside
// itself (import it with `cert-sync --user`). A plain http request gets page.html. The accounts and
// the qualification-confirmation history come from data.json; sessions and tokens live in memory
// while it runs.
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

const int Port = 8089;
string[] hosts = { "rest.skg-st.onshikaku.org", "rest.skg.onshikaku.org" };
// The folder each command's endpoint lies in, under /skg-api-stg or /skg-api-pro.
var routes = new Dictionary<string, string>
{
    ["execLogin"] = "MSA50050", ["authMFA"] = "MSA50050",
    ["execLogout"] = "MSA50051", ["refreshToken"] = "MSA50051",
    ["count"] = "MSA50053", ["search"] = "MSA50053", ["regist"] = "MSA50053",
};

string folder = AppContext.BaseDirectory;
JsonNode data = JsonNode.Parse(File.ReadAllText(Path.Combine(folder, "data.json")));
JsonArray accounts = data["Accounts"].AsArray();
List<JsonObject> history = data["QualificationConfirmationHistory"].AsArray().Select(r => r.AsObject()).ToList();
var sessions = new Dictionary<string, JsonNode>();   // AuthenticationSession -> account
var logins = new List<Login>();
object gate = new();

using RSA key = RSA.Create(2048);
var request = new CertificateRequest("CN=MyNumApi stand-in " + Guid.NewGuid().ToString("N"), key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
var names = new SubjectAlternativeNameBuilder();
foreach (string host in hosts) names.AddDnsName(host);
request.CertificateExtensions.Add(names.Build());
X509Certificate2 certificate = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(1));
var listener = new TcpListener(IPAddress.Loopback, Port);
listener.Start();
// Written once it listens, so that a start script can wait for the file.
File.WriteAllText(Path.Combine(folder, "MyNumApi.pem"), certificate.ExportCertificatePem());
Console.WriteLine($"MyNumApi stand-in on 127.0.0.1:{Port}; certificate in {Path.Combine(folder, "MyNumApi.pem")}");
while (true)
{
    TcpClient client = await listener.AcceptTcpClientAsync();
    _ = Task.Run(() => Serve(client));
}

async Task Serve(TcpClient client)
{
    using (client)
    {
        try
        {
            Stream stream = client.GetStream();
            Request req = await ReadRequest(stream);
            if (req.Method == "CONNECT")
            {
                await Write(stream, "HTTP/1.1 200 Connection established\r\n\r\n");
                var tls = new SslStream(stream);
                await tls.AuthenticateAsServerAsync(certificate);
                stream = tls;
                req = await ReadRequest(stream);
                string[] path = req.Target.Split('/');
                if (path.Length == 4 && (path[1] == "skg-api-stg" || path[1] == "skg-api-pro")
                    && routes.TryGetValue(path[3], out string msa) && msa == path[2])
                {
                    JsonNode reply;
                    lock (gate) reply = Answer(path[3], req);
                    if (reply == null)
                        await Respond(stream, "401 Unauthorized", "text/plain", "");
                    else
                        await Respond(stream, "200 OK", "application/json; charset=UTF-8", reply.ToJsonString());
                }
                else
                    await Respond(stream, "404 Not Found", "text/plain", "");
            }
            else
                await Respond(stream, "200 OK", "text/html; charset=UTF-8", File.ReadAllText(Path.Combine(folder, "page.html")));
        }
        catch (Exception ex)
        {
            Console.WriteLine(ex.Message);
        }
    }
}

// The reply to one API call, or null for HTTP 401.
JsonNode Answer(string command, Request req)
{
    JsonNode body = JsonNode.Parse(req.Body);
    JsonNode header = body["MessageHeader"], message = body["MessageBody"];
    switch (command)
    {
        case "execLogin":
            JsonNode account = accounts.FirstOrDefault(a => Text(a, "MedicalInstitutionCode") == Text(header, "MedicalInstitutionCode")
                && Text(a, "LoginId") == Text(header, "LoginId") && Text(a, "Password") == Text(message, "Password"));
            if (account == null) return Fail("E0001");
            string session = NewToken();
            sessions[session] = account;
            return Success(new JsonObject { ["AuthenticationSession"] = session });
        case "authMFA":
            if (!sessions.TryGetValue(Text(message, "AuthenticationSession"), out account)
                || Text(account, "Passcode") != Text(message, "Passcode")) return Fail("E0002");
            sessions.Remove(Text(message, "AuthenticationSession"));
            var login = new Login { Account = account, RefreshToken = NewToken() };
            logins.Add(login);
            JsonNode reply = Tokens(login);
            reply["MessageBody"]["RefreshToken"] = login.RefreshToken;
            return reply;
        case "refreshToken":
            login = logins.FirstOrDefault(l => l.RefreshToken == Text(message, "RefreshToken"));
            return login == null ? Fail("E0003") : Tokens(login);
    }

    req.Headers.TryGetValue("authorization", out string idToken);
    Login caller = logins.FirstOrDefault(l => l.IdToken == idToken);
    if (caller == null) return null;
    string institution = Text(caller.Account, "MedicalInstitutionCode");
    switch (command)
    {
        case "execLogout":
            logins.Remove(caller);
            return Success(null);
        case "regist":
            JsonNode info = message["ReferenceNumberRegistrationInfo"];
            var person = history.Where(r => Text(r, "MedicalInstitutionCode") == institution
                && new[] { "InsurerNumber", "InsuredCardSymbol", "InsuredIdentificationNumber", "InsuredBranchNumber" }.All(n => Text(r, n) == Text(info, n))).ToList();
            if (person.Count == 0) return Fail("E0005");
            foreach (JsonObject record in person) record["ReferenceNumber"] = Text(info, "ReferenceNumber");
            return Success(null);
        default:
            // count and search
            JsonNode inquiry = message["InquiryRequestInfo"];
            string start = Text(inquiry, "SearchStartDateTime"), end = Text(inquiry, "SearchEndDateTime");
            string loginId = Text(inquiry, "SearchQualificationConfirmationLoginId"), reference = Text(inquiry, "ReferenceNumber");
            if (!Regex.IsMatch(start, "^[0-9]{12}$") || !Regex.IsMatch(end, "^[0-9]{12}$")) return Fail("E0004");
            var found = history.Where(r => Text(r, "MedicalInstitutionCode") == institution
                && string.CompareOrdinal(Text(r, "QualificationConfirmationDateTime"), start) >= 0
                && string.CompareOrdinal(Text(r, "QualificationConfirmationDateTime"), end) <= 0
                && (loginId == "" || Text(r, "QualificationConfirmationLoginId") == loginId)
                && (reference == "" || Text(r, "ReferenceNumber") == reference))
                .OrderBy(r => Text(r, "QualificationConfirmationDateTime")).ToList();
            var result = new JsonObject { ["InquiryResultInfo"] = new JsonObject { ["HistoryDataCount"] = found.Count.ToString() } };
            if (command == "search")
            {
                int index = (int?)inquiry["PageIndex"] ?? 0, count = (int?)inquiry["PageCount"] ?? 0;
                if (index < 1 || count < 1) return Fail("E0004");
                result["QualificationConfirmationHistoryList"] = new JsonArray(found.Skip((index - 1) * count).Take(count).Select(r => r.DeepClone()).ToArray());
            }
            return Success(result);
    }
}

// New IdToken, AccessToken and ExpiresIn for a login; the IdToken before is no longer live.
JsonNode Tokens(Login login)
{
    login.IdToken = NewToken();
    login.AccessToken = NewToken();
    return Success(new JsonObject { ["IdToken"] = login.IdToken, ["AccessToken"] = login.AccessToken, ["ExpiresIn"] = "3600" });
}

static string NewToken() => Guid.NewGuid().ToString("N");

static string Text(JsonNode node, string name) => node?[name]?.ToString() ?? "";

static JsonObject Header(string segment, string errorCode) => new()
{
    ["SegmentOfResult"] = segment, ["ErrorCode"] = errorCode, ["ProcessExecutionTime"] = DateTime.Now.ToString("yyyyMMddHHmmss"),
};

static JsonNode Success(JsonObject body) => new JsonObject { ["MessageHeader"] = Header("1", null), ["MessageBody"] = body };

static JsonNode Fail(string errorCode) => new JsonObject { ["MessageHeader"] = Header("2", errorCode) };

static async Task<Request> ReadRequest(Stream stream)
{
    var head = new List<byte>();
    while (head.Count < 4 || head[^4] != '\r' || head[^3] != '\n' || head[^2] != '\r' || head[^1] != '\n')
    {
        int b = stream.ReadByte();
        if (b < 0) throw new IOException("The connection closed before a whole request arrived.");
        head.Add((byte)b);
    }
    string[] lines = Encoding.ASCII.GetString(head.ToArray()).Split("\r\n");
    string[] first = lines[0].Split(' ');
    var req = new Request { Method = first[0], Target = first[1] };
    foreach (string line in lines.Skip(1).Where(l => l.Contains(':')))
        req.Headers[line[..line.IndexOf(':')].Trim().ToLowerInvariant()] = line[(line.IndexOf(':') + 1)..].Trim();
    if (req.Headers.TryGetValue("expect", out string expect) && expect.Equals("100-continue", StringComparison.OrdinalIgnoreCase))
        await Write(stream, "HTTP/1.1 100 Continue\r\n\r\n");
    var body = new byte[req.Headers.TryGetValue("content-length", out string length) ? int.Parse(length) : 0];
    await stream.ReadExactlyAsync(body);
    req.Body = Encoding.UTF8.GetString(body);
    return req;
}

static async Task Respond(Stream stream, string status, string type, string content)
{
    byte[] body = Encoding.UTF8.GetBytes(content);
    await Write(stream, $"HTTP/1.1 {status}\r\nContent-Type: {type}\r\nContent-Length: {body.Length}\r\nConnection: close\r\n\r\n");
    await stream.WriteAsync(body);
    await stream.FlushAsync();
}

static async Task Write(Stream stream, string text)
{
    await stream.WriteAsync(Encoding.ASCII.GetBytes(text));
    await stream.FlushAsync();
}

class Request
{
    public string Method, Target, Body;
    public Dictionary<string, string> Headers = new();
}

class Login
{
    public JsonNode Account;
    public string IdToken, AccessToken, RefreshToken;
}
