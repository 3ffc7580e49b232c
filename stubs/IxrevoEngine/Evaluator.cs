/*
 * Stand-in for the report engine's expression evaluator (Ixrevo.Reporting: Evaluator, Translator,
 * the identifier kinds, DatasetAlias), with the members the designer server calls. It evaluates
 * literals (numbers, 'text'), the report's parameters, dataset fields (ALIAS.FIELD), the operators
 * + - * / = <> < > <= >= AND OR NOT, and a few functions; statements are separated by ';'.
 */
using System.Data;
using System.Globalization;

namespace Ixrevo.Reporting;

public class EvalIdentifier
{
    public string Name { get; set; }
    public string Model { get; set; }
    public string Help { get; set; }
}
public class EvalIdenExpression : EvalIdentifier { }
public class IdenFunction : EvalIdentifier { internal Func<Variant[], Variant> Body; }
public class IdenVariable : EvalIdentifier { }
public class IdenConstant : EvalIdentifier { internal Variant Value; }

public class EvalException : Exception
{
    public EvalException(string message, int sourceLine, int sourcePos) : base(message) => (SourceLine, SourcePos) = (sourceLine, sourcePos);
    public int SourceLine { get; }
    public int SourcePos { get; }
}

public class DataNeededEventArgs : EventArgs
{
    public string Dataset { get; set; }
}

public delegate void DataNeededEvent(DataNeededEventArgs args);

public class AliasCollectionItem
{
    public string Alias { get; set; }
    public DataTable Data { get; set; }
}

public class DatasetAlias
{
    public List<AliasCollectionItem> List { get; } = new();
}

public class Evaluator
{
    private static readonly IdenFunction[] Functions =
    {
        Fn("IIF", "IIF(condition;value if true;value if false)", "Chooses a value by a condition", a => (bool)a[0] ? a[1] : a[2]),
        Fn("UPPER", "UPPER(text)", "Text in upper case", a => a[0].ToString().ToUpperInvariant()),
        Fn("LOWER", "LOWER(text)", "Text in lower case", a => a[0].ToString().ToLowerInvariant()),
        Fn("TRIM", "TRIM(text)", "Text without outer spaces", a => a[0].ToString().Trim()),
        Fn("STR", "STR(value)", "A value as text", a => a[0].ToString()),
        Fn("NOW", "NOW", "Current date and time", a => DateTime.Now),
        Fn("TODAY", "TODAY", "Current date", a => DateTime.Today),
    };
    private static readonly IdenConstant[] Constants =
    {
        new() { Name = "TRUE", Model = "TRUE", Help = "Boolean true", Value = true },
        new() { Name = "FALSE", Model = "FALSE", Help = "Boolean false", Value = false },
        new() { Name = "NULL", Model = "NULL", Help = "No value", Value = new Variant() },
    };

    private static IdenFunction Fn(string name, string model, string help, Func<Variant[], Variant> body)
        => new() { Name = name, Model = model, Help = help, Body = body };

    internal Dictionary<string, Variant> Variables { get; } = new(StringComparer.OrdinalIgnoreCase);

    public int Language { get; set; }
    public string Expression { get; set; }
    public DatasetAlias AliasList { get; set; } = new();
    public event DataNeededEvent OnDatasetNeeded;

    public IEnumerable<EvalIdentifier> Identifiers =>
        Functions.Cast<EvalIdentifier>().Concat(Constants)
            .Concat(Variables.Keys.Select(k => new IdenVariable { Name = k, Model = k, Help = "Report parameter" }));

    public Variant Evaluate() => new Parser(this, Expression ?? "", true).Run();

    public void CheckSyntax(string expression) => new Parser(this, expression, false).Run();

    private sealed class Parser
    {
        private readonly Evaluator _ev;
        private readonly string _text;
        private readonly bool _run;
        private int _pos;

        public Parser(Evaluator ev, string text, bool run) => (_ev, _text, _run) = (ev, text, run);

        public Variant Run()
        {
            Variant result = Expr();
            while (Accept(";"))
                result = Expr();
            if (Peek() != "")
                throw Error("Unexpected " + Peek());
            return result;
        }

        private EvalException Error(string message)
        {
            var before = _text[..Math.Min(_pos, _text.Length)];
            return new EvalException(message, before.Count(c => c == '\n') + 1, _pos - before.LastIndexOf('\n'));
        }

        // The next token without consuming it: a number, 'text', a name (dots included) or an operator.
        private string Peek()
        {
            while (_pos < _text.Length && char.IsWhiteSpace(_text[_pos])) _pos++;
            if (_pos >= _text.Length) return "";
            char c = _text[_pos];
            int end = _pos + 1;
            if (char.IsDigit(c))
                while (end < _text.Length && (char.IsDigit(_text[end]) || _text[end] == '.')) end++;
            else if (char.IsLetter(c) || c == '_')
                while (end < _text.Length && (char.IsLetterOrDigit(_text[end]) || _text[end] is '_' or '.')) end++;
            else if (c is '\'' or '"')
            {
                end = _text.IndexOf(c, _pos + 1) + 1;
                if (end == 0) throw Error("Unterminated text");
            }
            else if (_pos + 1 < _text.Length && _text.Substring(_pos, 2) is "<>" or "<=" or ">=" or ":=")
                end = _pos + 2;
            return _text[_pos..end];
        }

        private string Next()
        {
            var token = Peek();
            _pos += token.Length;
            return token;
        }

        private bool Accept(string token)
        {
            if (!string.Equals(Peek(), token, StringComparison.OrdinalIgnoreCase)) return false;
            Next();
            return true;
        }

        private Variant Expr()
        {
            var left = And();
            while (Accept("OR")) { var right = And(); left = _run ? (bool)left || (bool)right : default; }
            return left;
        }

        private Variant And()
        {
            var left = Not();
            while (Accept("AND")) { var right = Not(); left = _run ? (bool)left && (bool)right : default; }
            return left;
        }

        private Variant Not()
        {
            if (!Accept("NOT")) return Compare();
            var value = Not();
            return _run ? !(bool)value : default;
        }

        private Variant Compare()
        {
            var left = Add();
            var op = Peek();
            if (op is not ("=" or "<>" or "<" or ">" or "<=" or ">=")) return left;
            Next();
            var right = Add();
            if (!_run) return default;
            int cmp = CompareValues(left, right);
            return op switch { "=" => cmp == 0, "<>" => cmp != 0, "<" => cmp < 0, ">" => cmp > 0, "<=" => cmp <= 0, _ => cmp >= 0 };
        }

        private Variant Add()
        {
            var left = Mul();
            for (var op = Peek(); op is "+" or "-"; op = Peek())
            {
                Next();
                var right = Mul();
                if (!_run) continue;
                if (op == "+" && (left.VarType == VariantType.String || right.VarType == VariantType.String))
                    left = left.ToString() + right.ToString();
                else if (left.VarType == VariantType.Date && right.IsNumber())
                    left = ((DateTime)left).AddDays(op == "+" ? right.AsDouble : -right.AsDouble);
                else
                    left = Arith(op[0], left, right);
            }
            return left;
        }

        private Variant Mul()
        {
            var left = Unary();
            for (var op = Peek(); op is "*" or "/"; op = Peek())
            {
                Next();
                var right = Unary();
                if (_run) left = Arith(op[0], left, right);
            }
            return left;
        }

        private Variant Unary() => Accept("-") ? (_run ? Arith('-', 0L, Unary()) : Unary()) : Primary();

        private Variant Primary()
        {
            int start = _pos;
            var token = Next();
            if (token == "") throw Error("Expression expected");
            if (token == "(")
            {
                var value = Expr();
                if (!Accept(")")) throw Error("')' expected");
                return value;
            }
            if (char.IsDigit(token[0]))
                return token.Contains('.') ? double.Parse(token, CultureInfo.InvariantCulture) : long.Parse(token, CultureInfo.InvariantCulture);
            if (token[0] is '\'' or '"')
                return token[1..^1];
            if (!char.IsLetter(token[0]) && token[0] != '_')
            {
                _pos = start;
                throw Error("Unexpected " + token);
            }
            if (Functions.FirstOrDefault(f => string.Equals(f.Name, token, StringComparison.OrdinalIgnoreCase)) is { } fn)
            {
                var args = new List<Variant>();
                if (Accept("("))
                    if (!Accept(")"))
                    {
                        do args.Add(Expr()); while (Accept(";") || Accept(","));
                        if (!Accept(")")) throw Error("')' expected");
                    }
                int wanted = fn.Model.Count(c => c == ';') + (fn.Model.Contains('(') ? 1 : 0);
                if (args.Count != wanted)
                {
                    _pos = start;
                    throw Error(fn.Name + " takes " + wanted + " arguments");
                }
                return _run ? fn.Body(args.ToArray()) : default;
            }
            if (Constants.FirstOrDefault(c => string.Equals(c.Name, token, StringComparison.OrdinalIgnoreCase)) is { } constant)
                return constant.Value;
            if (_ev.Variables.TryGetValue(token, out var variable))
                return variable;
            int dot = token.IndexOf('.');
            if (dot > 0 && Field(token[..dot], token[(dot + 1)..], out var field))
                return field;
            _pos = start;
            throw Error("Unknown identifier " + token);
        }

        private bool Field(string alias, string column, out Variant value)
        {
            value = default;
            var item = _ev.AliasList?.List.FirstOrDefault(i => string.Equals(i.Alias, alias, StringComparison.OrdinalIgnoreCase));
            if (item == null) return false;
            if (_run && (item.Data == null || item.Data.Columns.Count == 0))
                _ev.OnDatasetNeeded?.Invoke(new DataNeededEventArgs { Dataset = item.Alias });
            if (item.Data == null || !item.Data.Columns.Contains(column)) return false;
            DataRow row = item.Data is ReportDataTable cursor ? cursor.CurrentRow : item.Data.Rows.Count > 0 ? item.Data.Rows[0] : null;
            if (_run && row != null) value = Variant.VariantFromObject(row[column]);
            return true;
        }

        private Variant Arith(char op, Variant a, Variant b)
        {
            if (a.IsNull || b.IsNull) return default;
            if (!a.IsNumber() || !b.IsNumber()) throw Error("Numbers expected for " + op);
            if (a.IsInteger() && b.IsInteger() && op != '/')
            {
                long x = (long)a, y = (long)b;
                return op switch { '+' => x + y, '-' => x - y, _ => x * y };
            }
            if (a.VarType == VariantType.Currency || b.VarType == VariantType.Currency)
            {
                decimal x = Convert.ToDecimal(a.AsObject(), CultureInfo.InvariantCulture), y = Convert.ToDecimal(b.AsObject(), CultureInfo.InvariantCulture);
                return op switch { '+' => x + y, '-' => x - y, '*' => x * y, _ => x / y };
            }
            double p = a.AsDouble, q = b.AsDouble;
            return op switch { '+' => p + q, '-' => p - q, '*' => p * q, _ => p / q };
        }

        private static int CompareValues(Variant a, Variant b)
        {
            if (a.IsNull || b.IsNull) return (b.IsNull ? 1 : 0) - (a.IsNull ? 1 : 0);
            if (a.IsNumber() && b.IsNumber()) return a.AsDouble.CompareTo(b.AsDouble);
            if (a.VarType == VariantType.Date && b.VarType == VariantType.Date) return ((DateTime)a).CompareTo((DateTime)b);
            if (a.VarType == VariantType.Boolean && b.VarType == VariantType.Boolean) return ((bool)a).CompareTo((bool)b);
            return string.CompareOrdinal(a.ToString(), b.ToString());
        }
    }
}

/// The engine's texts by resource key (English).
public class Translator
{
    private static readonly Dictionary<int, string> Texts = new()
    {
        [208] = "Expressions", [247] = "Datasets", [248] = "Functions", [249] = "Variables", [250] = "Constants",
        [251] = "Operators", [453] = "Addition", [454] = "Subtraction", [455] = "Multiplication", [456] = "Division",
        [457] = "Comparison", [458] = "Logical operator", [462] = "IIF(condition;value if true;value if false)",
        [463] = "Separator of statements and arguments",
    };

    public string Filename { get; set; }
    public System.Reflection.Assembly ResourceAssembly { get; set; }
    public bool Active { get; set; }
    public string this[int key] => Texts.GetValueOrDefault(key, "");
}
