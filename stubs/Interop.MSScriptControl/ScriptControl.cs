// Stand-in for the Microsoft Script Control (COM server MSScriptControl.ScriptControl): evaluates the
// VBScript that DranoTo's conditions use: assignments "name=expression" through AddCode, and
// expressions through Eval with numbers, "strings", True/False, variables, CDate(...), parentheses,
// ^ * / \ Mod + - &, comparisons = <> < > <= >=, Not, And, Or, Xor (VBScript's precedence).
using System;
using System.Collections.Generic;
using System.Globalization;

namespace MSScriptControl
{
    public class ScriptControl
    {
        readonly Dictionary<string, object> m_variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Language is stored but never read: every call is parsed as the VBScript subset above,
        /// whereas the real control chooses its script engine (VBScript or JScript) from this
        /// property.
        /// </summary>
        public string Language { get; set; }

        /// <summary>Runs statements, one a line or separated by ':'; each is an assignment "name = expression".</summary>
        public void AddCode(string code)
        {
            foreach (string statement in code.Split(new[] { '\n', '\r', ':' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int eq = statement.IndexOf('=');
                // Only assignments are accepted. Any other statement that the real control would
                // run, such as Dim, If or Sub, throws here.
                if (eq <= 0) throw new ArgumentException("Expected statement: " + statement);
                string name = statement.Substring(0, eq).Trim();
                m_variables[name] = Eval(statement.Substring(eq + 1));
            }
        }

        /// <summary>
        /// Script errors surface as FormatException, ArgumentException or the framework's parse
        /// exceptions, where the real control raises a COMException carrying the script error.
        /// </summary>
        public object Eval(string expression)
        {
            Parser parser = new Parser(expression, m_variables);
            object value = parser.ParseOr();
            parser.ExpectEnd();
            return value;
        }

        public void Reset()
        {
            m_variables.Clear();
        }

        class Parser
        {
            readonly string m_text;
            readonly Dictionary<string, object> m_variables;
            int m_pos;

            public Parser(string text, Dictionary<string, object> variables)
            {
                m_text = text ?? "";
                m_variables = variables;
            }

            public void ExpectEnd()
            {
                SkipSpaces();
                if (m_pos < m_text.Length) throw new FormatException("Unexpected '" + m_text.Substring(m_pos) + "'");
            }

            void SkipSpaces()
            {
                while (m_pos < m_text.Length && char.IsWhiteSpace(m_text[m_pos])) m_pos++;
            }

            bool TakeWord(string word)
            {
                SkipSpaces();
                if (string.Compare(m_text, m_pos, word, 0, word.Length, StringComparison.OrdinalIgnoreCase) != 0) return false;
                int end = m_pos + word.Length;
                if (end < m_text.Length && (char.IsLetterOrDigit(m_text[end]) || m_text[end] == '_')) return false;
                m_pos = end;
                return true;
            }

            bool TakeSymbol(string symbol)
            {
                SkipSpaces();
                if (string.CompareOrdinal(m_text, m_pos, symbol, 0, symbol.Length) != 0) return false;
                m_pos += symbol.Length;
                return true;
            }

            public object ParseOr()
            {
                object left = ParseAnd();
                while (true)
                {
                    // And, Or and Xor here convert both operands to Booleans, while VBScript
                    // applies them bitwise to numbers: 3 And 5 gives 1 there but True here. Or and
                    // Xor also share one level here, while VBScript ranks Xor below Or.
                    if (TakeWord("Or")) left = ToBool(left) | ToBool(ParseAnd());
                    else if (TakeWord("Xor")) left = ToBool(left) ^ ToBool(ParseAnd());
                    else return left;
                }
            }

            object ParseAnd()
            {
                object left = ParseNot();
                while (TakeWord("And")) left = ToBool(left) & ToBool(ParseNot());
                return left;
            }

            object ParseNot()
            {
                // Not always yields a Boolean here, while VBScript's Not on a number is bitwise,
                // so Not 0 is -1 there.
                if (TakeWord("Not")) return !ToBool(ParseNot());
                return ParseComparison();
            }

            object ParseComparison()
            {
                object left = ParseConcat();
                while (true)
                {
                    string op = null;
                    foreach (string candidate in new[] { "<>", "<=", ">=", "=", "<", ">" })
                        if (TakeSymbol(candidate)) { op = candidate; break; }
                    if (op == null) return left;
                    int c = Compare(left, ParseConcat());
                    switch (op)
                    {
                        case "=": left = c == 0; break;
                        case "<>": left = c != 0; break;
                        case "<": left = c < 0; break;
                        case ">": left = c > 0; break;
                        case "<=": left = c <= 0; break;
                        default: left = c >= 0; break;
                    }
                }
            }

            object ParseConcat()
            {
                object left = ParseAdditive();
                while (TakeSymbol("&")) left = ToText(left) + ToText(ParseAdditive());
                return left;
            }

            object ParseAdditive()
            {
                object left = ParseMod();
                while (true)
                {
                    if (TakeSymbol("+"))
                    {
                        object right = ParseMod();
                        left = left is string && right is string ? (object)((string)left + (string)right) : ToNumber(left) + ToNumber(right);
                    }
                    else if (TakeSymbol("-")) left = ToNumber(left) - ToNumber(ParseMod());
                    else return left;
                }
            }

            object ParseMod()
            {
                object left = ParseIntDivide();
                while (TakeWord("Mod")) left = Math.Round(ToNumber(left)) % Math.Round(ToNumber(ParseIntDivide()));
                return left;
            }

            object ParseIntDivide()
            {
                object left = ParseMultiplicative();
                while (TakeSymbol("\\")) left = Math.Truncate(Math.Round(ToNumber(left)) / Math.Round(ToNumber(ParseMultiplicative())));
                return left;
            }

            object ParseMultiplicative()
            {
                object left = ParseUnary();
                while (true)
                {
                    if (TakeSymbol("*")) left = ToNumber(left) * ToNumber(ParseUnary());
                    else if (TakeSymbol("/")) left = ToNumber(left) / ToNumber(ParseUnary());
                    else return left;
                }
            }

            object ParseUnary()
            {
                if (TakeSymbol("-")) return -ToNumber(ParseUnary());
                if (TakeSymbol("+")) return ToNumber(ParseUnary());
                return ParsePower();
            }

            object ParsePower()
            {
                object left = ParsePrimary();
                while (TakeSymbol("^")) left = Math.Pow(ToNumber(left), ToNumber(ParsePrimary()));
                return left;
            }

            object ParsePrimary()
            {
                SkipSpaces();
                if (m_pos >= m_text.Length) throw new FormatException("Expression ends too early");
                char ch = m_text[m_pos];
                if (ch == '(')
                {
                    m_pos++;
                    object inner = ParseOr();
                    if (!TakeSymbol(")")) throw new FormatException("Expected ')'");
                    return inner;
                }
                if (ch == '"')
                {
                    System.Text.StringBuilder sb = new System.Text.StringBuilder();
                    m_pos++;
                    while (true)
                    {
                        if (m_pos >= m_text.Length) throw new FormatException("Unterminated string");
                        if (m_text[m_pos] == '"')
                        {
                            if (m_pos + 1 < m_text.Length && m_text[m_pos + 1] == '"') { sb.Append('"'); m_pos += 2; continue; }
                            m_pos++;
                            return sb.ToString();
                        }
                        sb.Append(m_text[m_pos++]);
                    }
                }
                if (char.IsDigit(ch) || ch == '.')
                {
                    int start = m_pos;
                    while (m_pos < m_text.Length && (char.IsDigit(m_text[m_pos]) || m_text[m_pos] == '.')) m_pos++;
                    if (m_pos < m_text.Length && (m_text[m_pos] == 'E' || m_text[m_pos] == 'e'))
                    {
                        m_pos++;
                        if (m_pos < m_text.Length && (m_text[m_pos] == '+' || m_text[m_pos] == '-')) m_pos++;
                        while (m_pos < m_text.Length && char.IsDigit(m_text[m_pos])) m_pos++;
                    }
                    // Every literal becomes a double, while VBScript types small whole literals as
                    // Integer, so Eval("1+1") returns 2.0 here.
                    return double.Parse(m_text.Substring(start, m_pos - start), CultureInfo.InvariantCulture);
                }
                if (char.IsLetter(ch) || ch == '_')
                {
                    int start = m_pos;
                    while (m_pos < m_text.Length && (char.IsLetterOrDigit(m_text[m_pos]) || m_text[m_pos] == '_')) m_pos++;
                    string name = m_text.Substring(start, m_pos - start);
                    if (name.Equals("True", StringComparison.OrdinalIgnoreCase)) return true;
                    if (name.Equals("False", StringComparison.OrdinalIgnoreCase)) return false;
                    if (name.Equals("CDate", StringComparison.OrdinalIgnoreCase))
                    {
                        if (!TakeSymbol("(")) throw new FormatException("Expected '(' after CDate");
                        object arg = ParseOr();
                        if (!TakeSymbol(")")) throw new FormatException("Expected ')'");
                        return arg is DateTime ? arg : DateTime.Parse(ToText(arg), CultureInfo.CurrentCulture);
                    }
                    object value;
                    // VBScript's variables are Empty until assigned.
                    return m_variables.TryGetValue(name, out value) ? value : null;
                }
                throw new FormatException("Unexpected '" + ch + "'");
            }

            static bool ToBool(object value)
            {
                if (value is bool) return (bool)value;
                if (value == null) return false;
                // Only "True" and "False" text converts here. VBScript also accepts numeric text,
                // so "1" counts as True there but throws here.
                if (value is string) return bool.Parse((string)value);
                return ToNumber(value) != 0;
            }

            static double ToNumber(object value)
            {
                if (value == null) return 0;
                if (value is bool) return (bool)value ? -1 : 0;
                if (value is DateTime) return ((DateTime)value).ToOADate();
                if (value is string) return double.Parse((string)value, CultureInfo.InvariantCulture);
                return Convert.ToDouble(value, CultureInfo.InvariantCulture);
            }

            static string ToText(object value)
            {
                if (value == null) return "";
                if (value is bool) return (bool)value ? "True" : "False";
                return Convert.ToString(value, CultureInfo.InvariantCulture);
            }

            /// <summary>Text against text compares as text; otherwise as numbers (or dates).</summary>
            static int Compare(object left, object right)
            {
                if ((left is string || left == null) && (right is string || right == null))
                    return string.CompareOrdinal(ToText(left), ToText(right));
                return ToNumber(left).CompareTo(ToNumber(right));
            }
        }
    }
}
