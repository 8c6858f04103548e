// T-SQL text for the SQL Server stand-in (see Program.cs): tokens, statements of a batch, column types and
// the implicit conversions SQL Server applies when a value meets a column of another type.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace SqlServerStandIn
{
    enum TokKind { Word, Ident, Str, Num, Param, Sym }

    class Tok
    {
        public TokKind Kind;
        public string Text;

        public Tok(TokKind kind, string text) { Kind = kind; Text = text; }

        public bool Is(string word) { return Kind == TokKind.Word && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase); }

        public bool IsSym(string s) { return Kind == TokKind.Sym && Text == s; }

        public bool IsName { get { return Kind == TokKind.Word || Kind == TokKind.Ident; } }

        public bool IsValue { get { return Kind == TokKind.Str || Kind == TokKind.Num || Kind == TokKind.Param; } }

        public override string ToString() { return Text; }
    }

    static class Lexer
    {
        static readonly string[] Starters = { "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "USE", "CREATE", "DROP", "ALTER",
            "EXEC", "EXECUTE", "BACKUP", "RESTORE", "TRUNCATE", "DECLARE", "PRINT" };

        public static List<Tok> Tokenize(string s)
        {
            var list = new List<Tok>();
            int i = 0;
            while (i < s.Length)
            {
                char c = s[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') { while (i < s.Length && s[i] != '\n') i++; continue; }
                if (c == '/' && i + 1 < s.Length && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2); i = e < 0 ? s.Length : e + 2; continue; }
                if (c == '[' || c == '"') { list.Add(new Tok(TokKind.Ident, Quoted(s, ref i, c == '[' ? ']' : '"'))); continue; }
                if ((c == 'N' || c == 'n') && i + 1 < s.Length && s[i + 1] == '\'') i++;
                if (s[i] == '\'') { list.Add(new Tok(TokKind.Str, Quoted(s, ref i, '\''))); continue; }
                c = s[i];
                if (char.IsDigit(c) || (c == '.' && i + 1 < s.Length && char.IsDigit(s[i + 1])))
                {
                    int st = i;
                    while (i < s.Length && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                    if (i < s.Length && (s[i] == 'e' || s[i] == 'E')) { i++; if (i < s.Length && (s[i] == '+' || s[i] == '-')) i++; while (i < s.Length && char.IsDigit(s[i])) i++; }
                    list.Add(new Tok(TokKind.Num, s.Substring(st, i - st)));
                    continue;
                }
                if (c == '@' || char.IsLetter(c) || c == '_' || c == '#')
                {
                    int st = i++;
                    while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                    string w = s.Substring(st, i - st);
                    list.Add(new Tok(c == '@' ? TokKind.Param : TokKind.Word, w));
                    continue;
                }
                string two = i + 1 < s.Length ? s.Substring(i, 2) : "";
                if (two == "<=" || two == ">=" || two == "<>" || two == "!=" || two == "!<" || two == "!>" || two == "||")
                {
                    list.Add(new Tok(TokKind.Sym, two)); i += 2; continue;
                }
                list.Add(new Tok(TokKind.Sym, c.ToString()));
                i++;
            }
            return list;
        }

        static string Quoted(string s, ref int i, char close)
        {
            var sb = new StringBuilder();
            i++;
            while (i < s.Length)
            {
                if (s[i] == close)
                {
                    if (i + 1 < s.Length && s[i + 1] == close) { sb.Append(close); i += 2; continue; }
                    i++;
                    return sb.ToString();
                }
                sb.Append(s[i++]);
            }
            throw new SqlFault(105, 15, "Unclosed quotation mark after the character string '" + sb + "'.");
        }

        /// <summary>Splits a batch into statements: at semicolons, and where a statement keyword starts a new one.</summary>
        public static List<List<Tok>> Split(List<Tok> toks)
        {
            var all = new List<List<Tok>>();
            var cur = new List<Tok>();
            int depth = 0;
            bool setTaken = false;
            for (int i = 0; i < toks.Count; i++)
            {
                var t = toks[i];
                if (t.IsSym("(")) depth++;
                if (t.IsSym(")")) depth--;
                if (t.IsSym(";") && depth == 0) { if (cur.Count > 0) all.Add(cur); cur = new List<Tok>(); setTaken = false; continue; }
                if (depth == 0 && cur.Count > 0 && t.Kind == TokKind.Word && Array.IndexOf(Starters, t.Text.ToUpperInvariant()) >= 0 && NewStatement(cur, toks, i, ref setTaken))
                {
                    all.Add(cur);
                    cur = new List<Tok>();
                    setTaken = false;
                }
                cur.Add(t);
            }
            if (cur.Count > 0) all.Add(cur);
            return all;
        }

        static bool NewStatement(List<Tok> cur, List<Tok> toks, int i, ref bool setTaken)
        {
            var t = toks[i];
            var first = cur[0];
            var prev = toks[i - 1];
            if ((prev.Is("ON") && (t.Is("DELETE") || t.Is("UPDATE"))) || prev.Is("AS") || prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT")) return false;
            if (t.Is("SET") && (first.Is("UPDATE") || first.Is("ALTER")) && !setTaken) { setTaken = true; return false; }
            if (t.Is("SELECT") && first.Is("INSERT") && !cur.Exists(x => x.Is("VALUES"))) return false;
            if (t.Is("DROP") && first.Is("ALTER") && i + 1 < toks.Count && !(toks[i + 1].Is("DATABASE") || toks[i + 1].Is("TABLE"))) return false;
            return true;
        }
    }

    enum TypeKind { Int, Bit, Decimal, Float, DateTime, String }

    /// <summary>A column's SQL Server type, as written in CREATE TABLE (kept as the SQLite column's declared type).</summary>
    class SqlType
    {
        public TypeKind Kind;
        public string Name;
        public int Size, Precision, Scale, Length;

        public static SqlType Parse(string decl)
        {
            decl = (decl ?? "").Trim().ToLowerInvariant();
            int p = decl.IndexOf('(');
            string name = (p < 0 ? decl : decl.Substring(0, p)).Trim();
            string[] args = p < 0 ? new string[0] : decl.Substring(p + 1).TrimEnd(')').Split(',');
            int a0 = -1, a1 = 0;
            if (args.Length > 0 && !int.TryParse(args[0].Trim(), out a0)) a0 = -1;
            if (args.Length > 1) int.TryParse(args[1].Trim(), out a1);
            var t = new SqlType { Name = name, Length = a0 };
            switch (name)
            {
                case "int": case "integer": t.Kind = TypeKind.Int; t.Size = 4; break;
                case "bigint": t.Kind = TypeKind.Int; t.Size = 8; break;
                case "bit": t.Kind = TypeKind.Bit; t.Size = 1; break;
                case "numeric": case "decimal":
                    t.Kind = TypeKind.Decimal;
                    t.Precision = a0 > 0 ? a0 : 18;
                    t.Scale = a1;
                    t.Size = t.Precision <= 9 ? 5 : t.Precision <= 19 ? 9 : t.Precision <= 28 ? 13 : 17;
                    break;
                case "float": t.Kind = TypeKind.Float; t.Size = a0 > 0 && a0 <= 24 ? 4 : 8; break;
                case "real": t.Kind = TypeKind.Float; t.Size = 4; break;
                case "datetime": t.Kind = TypeKind.DateTime; t.Size = 8; break;
                // Any type name not matched above, such as smallint, tinyint, money, date or
                // datetime2, is given the string kind here, whereas SQL Server keeps each as its
                // own integer, money or date type.
                default: t.Kind = TypeKind.String; if (!name.Contains("char")) t.Length = -1; break;
            }
            return t;
        }
    }

    /// <summary>
    /// Values as SQLite stores them for the stand-in: integers and bits as INTEGER, numbers as INTEGER or REAL,
    /// datetime as sortable text "yyyy-MM-dd HH:mm:ss.fff" (rounded to 1/300 s like SQL Server), text as TEXT.
    /// </summary>
    static class Values
    {
        static readonly CultureInfo Us = CultureInfo.GetCultureInfo("en-US");
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        /// <summary>A value with no column to convert to (a parameter used elsewhere than against a column).</summary>
        public static object Canonical(object v)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            if (v is bool) return (bool)v ? 1L : 0L;
            if (v is DateTime) return DateText((DateTime)v);
            if (v is decimal) { decimal d = (decimal)v; return d == decimal.Truncate(d) && Math.Abs(d) < long.MaxValue ? (object)(long)d : (double)d; }
            if (v is float || v is double) return Convert.ToDouble(v);
            if (v is int || v is long || v is short || v is byte) return Convert.ToInt64(v);
            return v;
        }

        /// <summary>Converts a value for a column of type t, as SQL Server does implicitly; fails with SQL Server's errors.</summary>
        public static object ToStore(object v, SqlType t)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            string s = v as string;
            switch (t.Kind)
            {
                case TypeKind.Bit:
                    if (s != null)
                    {
                        s = s.Trim();
                        if (s.Equals("true", StringComparison.OrdinalIgnoreCase)) return 1L;
                        if (s.Equals("false", StringComparison.OrdinalIgnoreCase) || s.Length == 0) return 0L;
                        decimal d;
                        if (decimal.TryParse(s, NumberStyles.Float, Inv, out d)) return d != 0 ? 1L : 0L;
                        throw ConversionFailed(s, "bit");
                    }
                    if (v is bool) return (bool)v ? 1L : 0L;
                    return Convert.ToDouble(v, Inv) != 0 ? 1L : 0L;
                case TypeKind.Int:
                    if (s != null)
                    {
                        s = s.Trim();
                        long l;
                        if (s.Length == 0) return 0L;
                        // The value is not checked against Size, either here or on the numeric
                        // path below: 3000000000 is kept for an int column, where SQL Server fails
                        // with arithmetic overflow error 8115.
                        if (long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, out l)) return l;
                        throw ConversionFailed(s, t.Name);
                    }
                    if (v is bool) return (bool)v ? 1L : 0L;
                    if (v is DateTime) throw new SqlFault(206, 16, "Operand type clash: datetime is incompatible with " + t.Name);
                    return (long)decimal.Truncate(Convert.ToDecimal(v, Inv));
                case TypeKind.Decimal:
                    {
                        decimal d;
                        if (s != null)
                        {
                            if (!decimal.TryParse(s.Trim(), NumberStyles.Float, Inv, out d))
                                throw new SqlFault(8114, 16, "Error converting data type nvarchar to " + t.Name + ".");
                        }
                        else if (v is bool) d = (bool)v ? 1 : 0;
                        else if (v is DateTime) throw new SqlFault(206, 16, "Operand type clash: datetime is incompatible with " + t.Name);
                        else d = Convert.ToDecimal(v, Inv);
                        // The value is only rounded to Scale. A value with more integer digits
                        // than Precision allows is kept, where SQL Server fails with arithmetic
                        // overflow error 8115.
                        d = Math.Round(d, t.Scale, MidpointRounding.AwayFromZero);
                        return t.Scale == 0 ? (object)(long)d : (double)d;
                    }
                case TypeKind.Float:
                    {
                        double d;
                        if (s != null)
                        {
                            s = s.Trim();
                            if (s.Length == 0) d = 0;
                            else if (!double.TryParse(s, NumberStyles.Float, Inv, out d))
                                throw new SqlFault(8114, 16, "Error converting data type nvarchar to float.");
                        }
                        else if (v is bool) d = (bool)v ? 1 : 0;
                        else if (v is DateTime) throw new SqlFault(206, 16, "Operand type clash: datetime is incompatible with float");
                        else d = Convert.ToDouble(v, Inv);
                        return t.Size == 4 ? (double)(float)d : d;
                    }
                case TypeKind.DateTime:
                    if (v is DateTime) return DateText((DateTime)v);
                    if (s != null)
                    {
                        DateTime dt;
                        s = s.Trim();
                        if (s.Length == 0) return DateText(new DateTime(1900, 1, 1));
                        if (DateTime.TryParse(s, Us, DateTimeStyles.AllowWhiteSpaces, out dt) || DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, out dt))
                        {
                            if (dt.Year < 1753) throw new SqlFault(242, 16, "The conversion of a nvarchar data type to a datetime data type resulted in an out-of-range value.");
                            return DateText(dt);
                        }
                        throw new SqlFault(241, 16, "Conversion failed when converting date and/or time from character string.");
                    }
                    // An int meeting datetime gives an operand type clash here. SQL Server instead
                    // converts it implicitly as a count of days from 1900-01-01, so 1 gives
                    // 1900-01-02.
                    throw new SqlFault(206, 16, "Operand type clash: " + v.GetType().Name + " is incompatible with datetime");
                default:
                    // Text is stored whole, whatever the column's Length. SQL Server rejects a
                    // string longer than a char or varchar column with error 8152, string or
                    // binary data would be truncated.
                    if (s != null) return s;
                    if (v is bool) return (bool)v ? "1" : "0";
                    if (v is DateTime) return ((DateTime)v).ToString("MMM d yyyy h:mmtt", Us);
                    if (v is byte[]) return v;
                    if (v is double || v is float) return Convert.ToDouble(v).ToString("R", Inv);
                    return Convert.ToString(v, Inv);
            }
        }

        /// <summary>A stored value as the CLR value written for a column of type t.</summary>
        public static object FromStore(object v, SqlType t)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            switch (t.Kind)
            {
                case TypeKind.Bit: return Convert.ToInt64(ToStore(v, t)) != 0;
                case TypeKind.Int: return Convert.ToInt64(ToStore(v, t));
                case TypeKind.Decimal: return Math.Round(v is string ? decimal.Parse((string)v, NumberStyles.Float, Inv) : Convert.ToDecimal(v, Inv), t.Scale, MidpointRounding.AwayFromZero);
                case TypeKind.Float: return Convert.ToDouble(ToStore(v, t), Inv);
                case TypeKind.DateTime:
                    return DateTime.ParseExact((string)ToStore(v, t), "yyyy-MM-dd HH:mm:ss.fff", Inv);
                default:
                    return v is byte[] ? Encoding.Unicode.GetString((byte[])v) : (string)ToStore(v, t);
            }
        }

        /// <summary>datetime text, rounded to SQL Server's 1/300 second.</summary>
        public static string DateText(DateTime dt)
        {
            long t300 = (long)Math.Round(dt.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
            var day = dt.Date.AddSeconds(t300 / 300);
            int ms = (int)Math.Round((t300 % 300) * 10 / 3.0);
            return day.ToString("yyyy-MM-dd HH:mm:ss", Inv) + "." + ms.ToString("000", Inv);
        }

        /// <summary>A stored value written as SQLite literal text.</summary>
        public static string Literal(object v)
        {
            if (v == null || v is DBNull) return "NULL";
            if (v is long) return ((long)v).ToString(Inv);
            if (v is double) { string r = ((double)v).ToString("R", Inv); return r.IndexOfAny(new[] { '.', 'E' }) < 0 ? r + ".0" : r; }
            return "'" + Convert.ToString(v, Inv).Replace("'", "''") + "'";
        }

        static SqlFault ConversionFailed(string s, string type)
        {
            return new SqlFault(245, 16, "Conversion failed when converting the nvarchar value '" + s + "' to data type " + type + ".");
        }
    }
}
