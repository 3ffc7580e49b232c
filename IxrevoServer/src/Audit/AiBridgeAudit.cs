/*
 * Turns each AI bridge call into one AuditEntry: the caller's name and auth kind when a server
 * user is attached (empty otherwise), the remote address and X-Forwarded-For header, the route in
 * Report, account or guest billing in Parameters, and Format "ai" to set these rows apart.
 */
using Microsoft.AspNetCore.Http;

using Ixrevo.Designer.Server.Ai;
using Ixrevo.Server.Identity;

namespace Ixrevo.Server.Audit;

/// Logs every AI bridge request to the audit log: caller, who pays (account or guest),
/// route, status and answer size.
public sealed class AiBridgeAudit(AuditLog audit) : IAiBridgeAudit
{
    public void Write(HttpContext context, AiBridgeCall call)
    {
        var user = context.GetServerUser();
        audit.Write(new AuditEntry
        {
            TimeUtc = DateTime.UtcNow,
            User = user?.Name ?? "",
            Auth = user?.AuthKind ?? "",
            Parameters = call.PaidByAccount ? "ai:account" : "ai:guest",
            Ip = context.Connection.RemoteIpAddress?.ToString() ?? "",
            ForwardedFor = context.Request.Headers["X-Forwarded-For"].ToString(),
            Report = call.Route,
            Format = "ai",
            Status = call.Status,
            Bytes = call.Bytes,
            Ms = call.Ms,
            Error = call.Error
        });
    }
}
