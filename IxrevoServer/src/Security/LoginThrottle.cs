/*
 * Counts consecutive failed checks per name in memory, with names compared case-insensitively.
 * IsLocked reports a lock whose end is still ahead, Failed counts failures and sets the lock, and
 * Succeeded drops the name's entry.
 */
using System.Collections.Concurrent;

namespace Ixrevo.Server.Security;

// After five failed checks in a row, an account counts as locked for a minute.
public sealed class LoginThrottle
{
    private static readonly TimeSpan LockFor = TimeSpan.FromMinutes(1);
    private const int MaxFailures = 5;

    private readonly ConcurrentDictionary<string, (int Failures, DateTime LockedUntil)> _state = new(StringComparer.OrdinalIgnoreCase);

    public bool IsLocked(string name)
        => _state.TryGetValue(name, out var s) && s.LockedUntil > DateTime.UtcNow;

    public void Failed(string name)
    {
        // Example: a stored count of 4 plus one failure reaches 5, so the count resets to 0 and
        // the lock runs until one minute from now.
        _state.AddOrUpdate(name,
            _ => (1, DateTime.MinValue),
            (_, s) => s.Failures + 1 >= MaxFailures
                ? (0, DateTime.UtcNow + LockFor)
                : (s.Failures + 1, DateTime.MinValue));
    }

    public void Succeeded(string name) => _state.TryRemove(name, out _);
}
