/*
 * Turns selection-rule text into a tree of nodes and evaluates that tree against the records of
 * one file node. Parse tokenizes the text, then a recursive descent through ParseOr, ParseAnd and
 * ParseUnary builds the tree. NOT binds tightest, then AND, then OR, and equal operators group
 * left to right. The tree and the text are stored only once every token has been consumed, so
 * IsMatch needs a successful Parse first. Field numbers are checked against the standard's layout
 * only during evaluation, so a rule naming a field that a record type lacks parses fine and throws
 * ArgumentException from IsMatch.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace x9View
{
    /// <summary>
    /// A selection rule such as <c>25,7 &gt; 0</c> or <c>25,4 = "12345678" AND NOT (26,9 = "Y")</c>:
    /// conditions "record type,field number operator value" joined by AND, OR, NOT and brackets.
    /// A condition holds for an item when one of its records of that type satisfies it. Numbers
    /// compare as numbers, anything else as trimmed text.
    /// </summary>
    public class Rule
    {
        /// <summary>
        /// A node of the parsed rule; every node evaluates against the same record list of one
        /// node.
        /// </summary>
        private abstract class Node
        {
            public abstract bool Eval(Standard std, List<BaseRecord> records);
        }

        private class Not : Node
        {
            public Node A;
            public override bool Eval(Standard std, List<BaseRecord> r) { return !A.Eval(std, r); }
        }

        private class Bin : Node
        {
            public Node A, B;
            public bool IsAnd;
            /// <summary>
            /// &amp;&amp; and || short-circuit, so B is not evaluated, and cannot throw for a bad
            /// field, once A decides the result.
            /// </summary>
            public override bool Eval(Standard std, List<BaseRecord> r) { return IsAnd ? A.Eval(std, r) && B.Eval(std, r) : A.Eval(std, r) || B.Eval(std, r); }
        }

        private class Cond : Node
        {
            public string Type, Op, Value;
            public int Field;

            public override bool Eval(Standard std, List<BaseRecord> records)
            {
                // The range comes from the layout, not from the records. A type the standard lacks
                // gets a two-field layout, so a condition like 47,3 throws even when the node has
                // no record 47.
                if (Field < 1 || Field > std.GetRecordDef(Type).Fields.Length)
                    throw new ArgumentException("Field " + Field + " does not exist in record type " + Type + " of " + std.Description + ".");
                // Field is 1-based while the record indexer is 0-based. Records with fewer than
                // Field fields are skipped rather than failing.
                return records.Any(r => r.Type == Type && r.FieldCount >= Field && Test(r[Field - 1].Text.Trim()));
            }

            private bool Test(string text)
            {
                decimal a, b;
                // The comparison is numeric only when both sides parse. For example, "0000001250"
                // > 0 compares 1250 with 0 and holds, while "ABC" > 0 falls back to ordinal text
                // order. A quoted value that looks like a number still compares as a number.
                int c = decimal.TryParse(text, NumberStyles.Number, CultureInfo.InvariantCulture, out a) && decimal.TryParse(Value, NumberStyles.Number, CultureInfo.InvariantCulture, out b)
                    ? a.CompareTo(b) : string.CompareOrdinal(text, Value);
                switch (Op)
                {
                    case "=": case "==": return c == 0;
                    case "!=": case "<>": return c != 0;
                    case "<": return c < 0;
                    case ">": return c > 0;
                    case "<=": return c <= 0;
                    // Only >= reaches here, because ParseUnary rejects every other operator.
                    default: return c >= 0;
                }
            }
        }

        private Node m_root;
        private string m_text;
        private List<string> m_tokens;
        private int m_pos;

        /// <summary>Parses the rule text; a rule that does not parse throws FormatException.</summary>
        public void Parse(string text)
        {
            m_tokens = Tokenize(text);
            m_pos = 0;
            Node root = ParseOr();
            // Leftover tokens mean the expression ended early, for example the ")" in 25,7 > 0 ).
            if (m_pos != m_tokens.Count) throw new FormatException("Unexpected \"" + m_tokens[m_pos] + "\" in rule.");
            // These are assigned after the trailing-token check, so a failed Parse leaves the
            // previous rule in place.
            m_root = root;
            m_text = text;
        }

        public bool IsMatch(Standard standard, IEnumerable components)
        {
            if (m_root == null) throw new InvalidOperationException("No rule has been parsed.");
            // OfType drops child nodes from Components, so conditions see only this node's own
            // records and never look into its children.
            return m_root.Eval(standard, components.OfType<BaseRecord>().ToList());
        }

        public override string ToString()
        {
            return m_text;
        }

        /// <summary>
        /// Splits the text into quoted strings, operators, punctuation and words. A word stops at
        /// whitespace or any operator character, so 25,7&gt;0 yields 25 , 7 &gt; 0.
        /// </summary>
        private static List<string> Tokenize(string text)
        {
            var tokens = new List<string>();
            int i = 0;
            while (i < text.Length)
            {
                char c = text[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                var sb = new StringBuilder();
                if (c == '"')
                {
                    // Quoted strings keep a leading quote as their mark.
                    sb.Append('"');
                    for (i++; i < text.Length && text[i] != '"'; i++) sb.Append(text[i]);
                    // On success the increment steps past the closing quote. If the loop ran off
                    // the end, i equals the length and the check throws.
                    if (i++ >= text.Length) throw new FormatException("Unterminated string in rule.");
                }
                else if ("=!<>".IndexOf(c) >= 0)
                {
                    sb.Append(c);
                    // Joins a following = or > to the operator, so <=, <>, >=, == and != each
                    // become one token, while > followed by > stays two tokens.
                    if (++i < text.Length && "=>".IndexOf(text[i]) >= 0 && (c != '>' || text[i] == '=')) sb.Append(text[i++]);
                }
                else if ("(),&|".IndexOf(c) >= 0)
                {
                    sb.Append(c);
                    // && and || collapse into single & and | tokens, so the parser treats both
                    // spellings alike.
                    if (++i < text.Length && (c == '&' || c == '|') && text[i] == c) i++;
                }
                else
                {
                    while (i < text.Length && !char.IsWhiteSpace(text[i]) && "=!<>(),&|\"".IndexOf(text[i]) < 0) sb.Append(text[i++]);
                }
                tokens.Add(sb.ToString());
            }
            return tokens;
        }

        /// <summary>
        /// Returns null past the last token, which stops the OR and AND loops.
        /// </summary>
        private string Peek { get { return m_pos < m_tokens.Count ? m_tokens[m_pos] : null; } }

        private string Next()
        {
            if (m_pos >= m_tokens.Count) throw new FormatException("Unexpected end of rule.");
            return m_tokens[m_pos++];
        }

        private Node ParseOr()
        {
            Node a = ParseAnd();
            // For example, a OR b OR c builds Bin(Bin(a, b), c).
            while (Peek != null && (Peek.ToUpperInvariant() == "OR" || Peek == "|")) { m_pos++; a = new Bin { A = a, B = ParseAnd(), IsAnd = false }; }
            return a;
        }

        private Node ParseAnd()
        {
            Node a = ParseUnary();
            while (Peek != null && (Peek.ToUpperInvariant() == "AND" || Peek == "&")) { m_pos++; a = new Bin { A = a, B = ParseUnary(), IsAnd = true }; }
            return a;
        }

        private Node ParseUnary()
        {
            string t = Next();
            // Recursing into ParseUnary makes NOT apply only to the next condition, bracket or
            // NOT, so NOT NOT x is accepted.
            if (t.ToUpperInvariant() == "NOT" || t == "!") return new Not { A = ParseUnary() };
            if (t == "(")
            {
                Node a = ParseOr();
                if (Next() != ")") throw new FormatException("Missing \")\" in rule.");
                return a;
            }
            int field;
            // The record type must be exactly two digits. Next throws at the end of input, so an
            // incomplete rule like 25, fails with a FormatException.
            if (t.Length != 2 || !t.All(char.IsDigit) || Next() != "," || !int.TryParse(Next(), out field))
                throw new FormatException("A condition must start with \"record type,field number\".");
            string op = Next();
            if (!new[] { "=", "==", "!=", "<>", "<", ">", "<=", ">=" }.Contains(op)) throw new FormatException("Unknown operator \"" + op + "\" in rule.");
            string value = Next();
            // Strips the leading quote mark that Tokenize added; unquoted values are kept as they
            // are.
            return new Cond { Type = t, Field = field, Op = op, Value = value.StartsWith("\"") ? value.Substring(1) : value };
        }
    }
}
