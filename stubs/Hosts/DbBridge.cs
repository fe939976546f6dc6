// Stands in for DbBridge, the service that runs SQL sent over HTTP, encrypted, against a client's database and answers
// the result encrypted. It speaks the protocol RenriBex's DbBridgeHelper and DbBridgeSymmetricEncryption define:
//   POST {BridgeURL}{Urn} (Urn "data/run" by default), header ClientKey, JSON body {"CipherRequest": "..."};
//   ClientKey = Base64(AES-256-CBC(Base64(ASCII(password)))) under the all-zero key and IV the client fixes, where the
//   password is the client ID with its four bytes reversed, written in decimal;
//   CipherRequest = URL-escaped Base64(AES-256-CBC(JSON DbBridgeRequest)) under key and IV from PBKDF2-SHA1(password,
//   16 zero bytes of salt, 1000 rounds): 32 bytes of key, then 16 of IV;
//   reply: JSON DbBridgeResponse {Timestamp, Success, ErrorMessage, EncryptedData}, EncryptedData being the table as the
//   client's CustomDataTableConverter reads it (a JSON array: column name -> type name, then one object per row),
//   encrypted like the request.
// The SQL runs on the SQL Server named by the setting DbBridge:ConnectionString (here the SQL Server stand-in); a client
// is served only when DbBridge:Clients:{ClientID}:ApiToken holds the API token it sends.
using System.Data;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using Microsoft.Data.SqlClient;

public static class DbBridgeHost
{
    public static void MapDbBridge(this WebApplication app)
    {
        var cfg = app.Configuration.GetSection("DbBridge");
        app.MapPost((cfg["Prefix"] ?? "/dbbridge") + "/{**urn}", (Func<HttpContext, Task<IResult>>)(ctx => Run(ctx, cfg)));
    }

    static async Task<IResult> Run(HttpContext ctx, IConfigurationSection cfg)
    {
        string password;
        JsonElement request;
        try
        {
            var clientKey = Decrypt(Convert.FromBase64String(ctx.Request.Headers["ClientKey"].ToString()), new byte[32], new byte[16]);
            password = Encoding.ASCII.GetString(Convert.FromBase64String(clientKey));
            using var body = await JsonDocument.ParseAsync(ctx.Request.Body);
            var cipher = Uri.UnescapeDataString(body.RootElement.GetProperty("CipherRequest").GetString() ?? "");
            var (key, iv) = Derive(password);
            request = JsonDocument.Parse(Decrypt(Convert.FromBase64String(cipher), key, iv)).RootElement.Clone();
        }
        catch (Exception ex) when (ex is FormatException or CryptographicException or JsonException or KeyNotFoundException or InvalidOperationException)
        {
            return Results.BadRequest("Unreadable DbBridge request: " + ex.Message);
        }

        var clientId = request.GetProperty("ClientID").GetInt32();
        if (!int.TryParse(password, out var large) || Reverse(large) != clientId)
            return Reply(false, "Mismatched client ID in request", null, password);
        var token = cfg[$"Clients:{clientId}:ApiToken"];
        if (token == null || token != request.GetProperty("ApiToken").GetString())
            return Results.Json(new { Timestamp = DateTime.UtcNow, Success = false, ErrorMessage = "Unknown client or API token", EncryptedData = (string?)null },
                AsWritten, statusCode: 401);

        var connectionString = cfg[$"Clients:{clientId}:ConnectionString"] ?? cfg["ConnectionString"];
        var sql = request.GetProperty("Query").GetString() ?? "";
        // QueryType as the client's enum numbers it: 0 ExecuteSql, 1 GetDataTable.
        var getTable = request.GetProperty("QueryType").GetInt32() == 1;
        try
        {
            await using var connection = new SqlConnection(connectionString);
            await connection.OpenAsync();
            await using var command = new SqlCommand(sql, connection);
            if (!getTable)
            {
                var affected = await command.ExecuteNonQueryAsync();
                return Reply(true, null, affected.ToString(), password);
            }
            var table = new DataTable();
            await using (var reader = await command.ExecuteReaderAsync())
                table.Load(reader);
            return Reply(true, null, TableJson(table), password);
        }
        catch (Exception ex) when (ex is SqlException or InvalidOperationException or ArgumentException)
        {
            return Reply(false, ex.Message, null, password);
        }
    }

    static IResult Reply(bool success, string? error, string? plain, string password)
    {
        string? encrypted = null;
        if (plain != null)
        {
            var (key, iv) = Derive(password);
            encrypted = Convert.ToBase64String(Encrypt(plain, key, iv));
        }
        return Results.Json(new { Timestamp = DateTime.UtcNow, Success = success, ErrorMessage = error, EncryptedData = encrypted }, AsWritten);
    }

    // Property names as the client's DbBridgeResponse spells them.
    static readonly JsonSerializerOptions AsWritten = new() { PropertyNamingPolicy = null };

    static int Reverse(int value)
    {
        var bytes = BitConverter.GetBytes(value);
        Array.Reverse(bytes);
        return BitConverter.ToInt32(bytes, 0);
    }

    static (byte[] Key, byte[] IV) Derive(string password)
    {
        var bytes = Rfc2898DeriveBytes.Pbkdf2(Encoding.UTF8.GetBytes(password), new byte[16], 1000, HashAlgorithmName.SHA1, 48);
        return (bytes[..32], bytes[32..]);
    }

    static string Decrypt(byte[] cipher, byte[] key, byte[] iv)
    {
        using var aes = Aes.Create();
        aes.Key = key;
        return Encoding.UTF8.GetString(aes.DecryptCbc(cipher, iv, PaddingMode.PKCS7));
    }

    static byte[] Encrypt(string plain, byte[] key, byte[] iv)
    {
        using var aes = Aes.Create();
        aes.Key = key;
        return aes.EncryptCbc(Encoding.UTF8.GetBytes(plain), iv, PaddingMode.PKCS7);
    }

    // The layout CustomDataTableConverter reads: [{column: type full name, ...}, {column: value, ...}, ...].
    static string TableJson(DataTable table)
    {
        using var ms = new MemoryStream();
        using (var w = new Utf8JsonWriter(ms))
        {
            w.WriteStartArray();
            w.WriteStartObject();
            foreach (DataColumn c in table.Columns) w.WriteString(c.ColumnName, c.DataType.FullName);
            w.WriteEndObject();
            foreach (DataRow row in table.Rows)
            {
                w.WriteStartObject();
                foreach (DataColumn c in table.Columns)
                {
                    w.WritePropertyName(c.ColumnName);
                    WriteValue(w, row[c]);
                }
                w.WriteEndObject();
            }
            w.WriteEndArray();
        }
        return Encoding.UTF8.GetString(ms.ToArray());
    }

    static void WriteValue(Utf8JsonWriter w, object value)
    {
        switch (value)
        {
            case DBNull: w.WriteNullValue(); break;
            case bool b: w.WriteBooleanValue(b); break;
            case byte or sbyte or short or ushort or int or uint or long or ulong:
                w.WriteNumberValue(Convert.ToDecimal(value)); break;
            case float f: w.WriteNumberValue(f); break;
            case double d: w.WriteNumberValue(d); break;
            case decimal m: w.WriteNumberValue(m); break;
            case DateTime dt: w.WriteStringValue(dt.ToString("yyyy-MM-dd'T'HH:mm:ss.FFFFFFF")); break;
            case DateTimeOffset dto: w.WriteStringValue(dto.ToString("o")); break;
            case Guid g: w.WriteStringValue(g.ToString()); break;
            case TimeSpan ts: w.WriteStringValue(ts.ToString("c")); break;
            case byte[] bytes: w.WriteBase64StringValue(bytes); break;
            default: w.WriteStringValue(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)); break;
        }
    }
}
