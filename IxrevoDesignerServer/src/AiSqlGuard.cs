/*
 * Decides whether a piece of SQL is a single read-only query, returning null when it is and a
 * refusal message otherwise. Comments and quoted text are blanked out first, so words inside them
 * neither fail the checks nor hide a statement. Then the statement count, the first keyword and
 * any write keyword are checked, in that order.
 */
using System.Text;
using System.Text.RegularExpressions;

namespace Ixrevo.Designer.Server;

public static partial class AiSqlGuard
{
  /// <summary>
  /// INTO is included, so SELECT ... INTO is refused.
  /// </summary>
  [GeneratedRegex(@"\b(INSERT|UPDATE|DELETE|MERGE|DROP|ALTER|CREATE|TRUNCATE|GRANT|REVOKE|EXEC|EXECUTE|CALL|INTO)\b", RegexOptions.IgnoreCase)]
  private static partial Regex Writes();

  public static string? WhyNotARead(string sql)
  {
    var text = WithoutLiterals(sql ?? "").Trim();
    // Trailing semicolons are dropped, so "SELECT 1;" counts as one statement; any remaining ';'
    // means a second statement.
    while (text.EndsWith(';'))
      text = text[..^1].TrimEnd();

    if (text.Length == 0)
      return "The SQL is empty.";
    if (text.Contains(';'))
      return "Only one statement can be checked: remove everything after the first ';'.";

    // Leading parentheses are skipped, so "((SELECT 1))" starts with SELECT.
    var first = Regex.Match(text, @"^\(*\s*([A-Za-z]+)").Groups[1].Value;
    if (!first.Equals("SELECT", StringComparison.OrdinalIgnoreCase)
      && !first.Equals("WITH", StringComparison.OrdinalIgnoreCase))
      return "Only a query (SELECT or WITH) can be checked, not " + first.ToUpperInvariant() + ".";

    var word = Writes().Match(text);
    if (!word.Success)
      return null;
    return "A dataset only reads: the query cannot contain " + word.Value.ToUpperInvariant() + ".";
  }

  /// <summary>
  /// Replaces comments with a space and each quoted string or bracketed name with " x ", so SELECT
  /// 'DROP' FROM t becomes SELECT  x  FROM t and passes. A doubled closing quote counts as an
  /// escaped quote, and an unclosed literal or comment runs to the end.
  /// </summary>
  private static string WithoutLiterals(string sql)
  {
    var sb = new StringBuilder(sql.Length);
    for (var i = 0; i < sql.Length; i++)
    {
      var c = sql[i];
      if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-')
      {
        while (i < sql.Length && sql[i] != '\n')
          i++;
        sb.Append(' ');
        continue;
      }
      if (c == '/' && i + 1 < sql.Length && sql[i + 1] == '*')
      {
        var end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
        i = end < 0 ? sql.Length : end + 1;
        sb.Append(' ');
        continue;
      }
      var close = c switch
      {
        '\'' => '\'',
        '"' => '"',
        '`' => '`',
        '[' => ']',
        _ => '\0',
      };
      if (close != '\0')
      {
        i++;
        while (i < sql.Length)
        {
          if (sql[i] == close)
          {
            if (close == ']' || i + 1 >= sql.Length || sql[i + 1] != close)
              break;
            i += 2;
            continue;
          }
          i++;
        }
        sb.Append(" x ");
        continue;
      }
      sb.Append(c);
    }
    return sb.ToString();
  }
}
