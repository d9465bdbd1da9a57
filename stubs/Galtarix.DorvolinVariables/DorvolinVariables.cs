// Stand-in for Galtarix.DorvolinVariables, the variable library behind Galtarix.FenveLor: it expands
// variables written between the delimiters ("{Batch Name}", "{$BatchField}", an index field name)
// from the batch, document and session it is given, validates texts for an ODBC SQL type, and
// translates variable names between the local language (German has a table here) and the universal one.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using Galtarix.AscentCaptureModule;
using Galtarix.AscentCaptureAdminMod;

namespace Galtarix.DorvolinVariables
{
    public class VariableInterface : Galtarix.IDorvolinVariables.IVariableInterface, IDisposable
    {
        internal enum Kind { Text, Number, Date, Time, Any }
        private enum Context { None, Session, Batch, Document }

        private class Variable
        {
            public string Universal, German;
            public Kind Kind;
            public Context Context;
            public Func<VariableInterface, string> Get;
            public Variable(string u, string g, Kind k, Context c, Func<VariableInterface, string> get)
            {
                Universal = u; German = g; Kind = k; Context = c; Get = get;
            }
        }

        private static readonly Variable[] sm_arVariables =
        {
            new Variable("Current Date", "Aktuelles Datum", Kind.Date, Context.None, v => DateTime.Now.ToString("d", CultureInfo.CurrentCulture)),
            new Variable("Current Time", "Aktuelle Uhrzeit", Kind.Time, Context.None, v => DateTime.Now.ToString("T", CultureInfo.CurrentCulture)),
            new Variable("Station ID", "Stations-ID", Kind.Text, Context.Session, v => v.SessionValue("StationID")),
            new Variable("User ID", "Benutzer-ID", Kind.Text, Context.Session, v => v.SessionValue("UserID")),
            new Variable("User Name", "Benutzername", Kind.Text, Context.Session, v => v.SessionValue("UserName")),
            new Variable("Batch Name", "Stapelname", Kind.Text, Context.Batch, v => v.CurrentBatch == null ? null : v.CurrentBatch.Name),
            new Variable("Batch Class Name", "Stapelklassenname", Kind.Text, Context.Batch,
                v => v.CurrentBatch != null ? v.CurrentBatch.BatchClassName : v.m_oBatchDef == null ? null : v.m_oBatchDef.Name),
            new Variable("Batch Description", "Stapelbeschreibung", Kind.Text, Context.Batch, v => v.CurrentBatch == null ? null : v.CurrentBatch.Description),
            new Variable("Batch Creation Date", "Stapelerstellungsdatum", Kind.Date, Context.Batch,
                v => v.CurrentBatch == null ? null : v.CurrentBatch.CreationDate.ToString("d", CultureInfo.CurrentCulture)),
            new Variable("Batch Creation Time", "Stapelerstellungszeit", Kind.Time, Context.Batch,
                v => v.CurrentBatch == null ? null : v.CurrentBatch.CreationDate.ToString("T", CultureInfo.CurrentCulture)),
            new Variable("Document ID", "Dokument-ID", Kind.Number, Context.Document,
                v => v.m_oDocument == null ? null : v.m_oDocument.ID.ToString(CultureInfo.InvariantCulture)),
            new Variable("Document Class Name", "Dokumentklassenname", Kind.Text, Context.Document,
                v => v.m_oDocument == null ? null : v.m_oDocument.DocumentClassName),
        };

        private readonly string m_strLocalizationID;
        private readonly bool m_bGerman;
        private BatchClass m_oBatchDef;
        private object m_oSession;
        private object m_oAdminSession;
        private Galtarix.AscentCaptureModule.Batch m_oBatch;
        private Galtarix.AscentCaptureModule.Document m_oDocument;
        private bool m_bIndexFieldExpansion;

        public VariableInterface()
        {
            m_strLocalizationID = CultureInfo.CurrentUICulture.Name;
            m_bGerman = CultureInfo.CurrentUICulture.TwoLetterISOLanguageName == "de";
        }

        public string StartDelimiter { get { return "{"; } }
        public string EndDelimiter { get { return "}"; } }
        public string BatchFieldDelimiter { get { return "$"; } }
        public string LocalizationID { get { return m_strLocalizationID; } }
        public bool IsUniversalLanguage { get { return !m_bGerman; } }

        public object BatchDef { set { m_oBatchDef = (BatchClass)value; } }
        public object Session { set { m_oSession = value; } }
        public object AdminSession { set { m_oAdminSession = value; } }
        public object Batch { set { m_oBatch = (Galtarix.AscentCaptureModule.Batch)value; } }
        public object Document { set { m_oDocument = (Galtarix.AscentCaptureModule.Document)value; } }
        public bool EnableIndexFieldExpansion { set { m_bIndexFieldExpansion = value; } }

        private Galtarix.AscentCaptureModule.Batch CurrentBatch
        {
            get { return m_oBatch ?? (m_oDocument == null ? null : m_oDocument.Batch); }
        }

        // The session objects of the capture and administration modules are read by member name.
        private string SessionValue(string strMember)
        {
            object oSession = m_oSession ?? m_oAdminSession;
            if (oSession == null) return null;
            System.Reflection.PropertyInfo oProperty = oSession.GetType().GetProperty(strMember);
            object oValue = oProperty == null ? null : oProperty.GetValue(oSession, null);
            return oValue == null ? null : Convert.ToString(oValue, CultureInfo.InvariantCulture);
        }

        private string LocalName(Variable oVariable)
        {
            return m_bGerman ? oVariable.German : oVariable.Universal;
        }

        private Variable FindLocal(string strName)
        {
            foreach (Variable v in sm_arVariables)
                if (string.Equals(LocalName(v), strName.Trim(), StringComparison.OrdinalIgnoreCase)) return v;
            return null;
        }

        private Variable FindUniversal(string strName)
        {
            foreach (Variable v in sm_arVariables)
                if (string.Equals(v.Universal, strName.Trim(), StringComparison.OrdinalIgnoreCase)) return v;
            return null;
        }

        private Variable Find(string strName)
        {
            return FindLocal(strName) ?? FindUniversal(strName);
        }

        /// <summary>The value of a variable name (without delimiters); null when it is unknown or has no context.</summary>
        private string Resolve(string strName, out bool bKnown)
        {
            bKnown = true;
            Variable oVariable = Find(strName);
            if (oVariable != null) return oVariable.Get(this);

            if (strName.StartsWith(BatchFieldDelimiter))
            {
                string strField = strName.Substring(BatchFieldDelimiter.Length);
                if (CurrentBatch != null)
                {
                    foreach (BatchField oField in CurrentBatch.BatchFields)
                        if (string.Equals(oField.Name, strField, StringComparison.OrdinalIgnoreCase)) return oField.Value ?? "";
                }
                bKnown = m_oBatchDef != null && m_oBatchDef.BatchFieldNames.Contains(strField);
                return null;
            }

            if (m_bIndexFieldExpansion && m_oDocument != null)
            {
                foreach (Galtarix.AscentCaptureModule.IndexField oField in m_oDocument.IndexFields)
                    if (string.Equals(oField.Name, strName, StringComparison.OrdinalIgnoreCase)) return oField.Value ?? "";
            }
            bKnown = false;
            return null;
        }

        private static string StripDelimiters(string strText, string strStart, string strEnd)
        {
            string s = strText.Trim();
            if (s.StartsWith(strStart) && s.EndsWith(strEnd) && s.Length >= strStart.Length + strEnd.Length)
                s = s.Substring(strStart.Length, s.Length - strStart.Length - strEnd.Length);
            return s;
        }

        /// <summary>Rewrites every delimited name of the text; returns false if a name was not handled (left as it was).</summary>
        private bool Rewrite(ref string strText, Func<string, string> oRewrite)
        {
            if (strText == null) return true;
            bool bAll = true;
            StringBuilder oResult = new StringBuilder();
            int nPos = 0;
            while (true)
            {
                int nStart = strText.IndexOf(StartDelimiter, nPos, StringComparison.Ordinal);
                int nEnd = nStart < 0 ? -1 : strText.IndexOf(EndDelimiter, nStart + StartDelimiter.Length, StringComparison.Ordinal);
                if (nEnd < 0)
                {
                    oResult.Append(strText.Substring(nPos));
                    break;
                }
                oResult.Append(strText, nPos, nStart - nPos);
                string strName = strText.Substring(nStart + StartDelimiter.Length, nEnd - nStart - StartDelimiter.Length);
                string strNew = oRewrite(strName);
                if (strNew == null)
                {
                    bAll = false;
                    oResult.Append(StartDelimiter).Append(strName).Append(EndDelimiter);
                }
                else
                {
                    oResult.Append(strNew);
                }
                nPos = nEnd + EndDelimiter.Length;
            }
            strText = oResult.ToString();
            return bAll;
        }

        public string Value(string strName)
        {
            bool bKnown;
            return Resolve(StripDelimiters(strName ?? "", StartDelimiter, EndDelimiter), out bKnown) ?? "";
        }

        public bool Expand(ref string strText)
        {
            return Rewrite(ref strText, strName => { bool bKnown; return Resolve(strName, out bKnown); });
        }

        public string ExpandMacro(string strMacro)
        {
            bool bKnown;
            return Resolve(StripDelimiters(strMacro ?? "", StartDelimiter, EndDelimiter), out bKnown) ?? strMacro;
        }

        public bool Validate(string strText, int nSqlType)
        {
            string strNames = strText ?? "";
            List<Kind> oKinds = new List<Kind>();
            bool bKnownAll = Rewrite(ref strNames, strName =>
            {
                Variable oVariable = Find(strName);
                bool bKnown;
                if (oVariable != null) oKinds.Add(oVariable.Kind);
                else if (Resolve(strName, out bKnown) != null || bKnown) oKinds.Add(Kind.Any);
                else return null;
                return "";
            });
            if (!bKnownAll) return false;

            bool bChar = IsCharType(nSqlType);
            if (oKinds.Count == 0) return bChar || IsLiteralOfType(strText ?? "", nSqlType);
            if (oKinds.Count > 1 || strNames.Trim().Length > 0)
            {
                return bChar;   // text around or between variables gives a text
            }
            switch (oKinds[0])
            {
                case Kind.Any: return IsKnownType(nSqlType);
                case Kind.Text: return bChar;
                case Kind.Number: return bChar || IsNumericType(nSqlType);
                case Kind.Date: return bChar || IsDateType(nSqlType) || IsTimestampType(nSqlType);
                case Kind.Time: return bChar || IsTimeType(nSqlType);
            }
            return false;
        }

        private static bool IsCharType(int n) { return n == 1 || n == 12 || n == -1 || n == -8 || n == -9 || n == -10; }
        private static bool IsNumericType(int n) { return (n >= 2 && n <= 8) || n == -5 || n == -6 || n == -7; }
        private static bool IsDateType(int n) { return n == 9 || n == 91; }
        private static bool IsTimeType(int n) { return n == 10 || n == 92; }
        private static bool IsTimestampType(int n) { return n == 11 || n == 93; }
        private static bool IsKnownType(int n) { return IsCharType(n) || IsNumericType(n) || IsDateType(n) || IsTimeType(n) || IsTimestampType(n); }

        private static bool IsLiteralOfType(string strText, int nSqlType)
        {
            CultureInfo oCulture = CultureInfo.CurrentCulture;
            string s = strText.Trim();
            long l; decimal d; double f; DateTime dt;
            switch (nSqlType)
            {
                case -7: return s == "0" || s == "1";
                case -6: return long.TryParse(s, NumberStyles.Integer, oCulture, out l) && l >= 0 && l <= 255;
                case 5: return long.TryParse(s, NumberStyles.Integer, oCulture, out l) && l >= short.MinValue && l <= short.MaxValue;
                case 4: return long.TryParse(s, NumberStyles.Integer, oCulture, out l) && l >= int.MinValue && l <= int.MaxValue;
                case -5: return long.TryParse(s, NumberStyles.Integer, oCulture, out l);
                case 2: case 3: return decimal.TryParse(s, NumberStyles.Number, oCulture, out d);
                case 6: case 7: case 8: return double.TryParse(s, NumberStyles.Float | NumberStyles.AllowThousands, oCulture, out f);
                case 9: case 91: case 11: case 93: return DateTime.TryParse(s, oCulture, DateTimeStyles.None, out dt);
                case 10: case 92: return DateTime.TryParse(s, oCulture, DateTimeStyles.NoCurrentDateDefault, out dt) && dt.Date == DateTime.MinValue.Date;
            }
            return false;
        }

        public string GetDefaultForType(int nSqlType)
        {
            string strDate = StartDelimiter + LocalName(sm_arVariables[0]) + EndDelimiter;
            string strTime = StartDelimiter + LocalName(sm_arVariables[1]) + EndDelimiter;
            if (IsDateType(nSqlType)) return strDate;
            if (IsTimeType(nSqlType)) return strTime;
            if (IsTimestampType(nSqlType)) return strDate;
            return "";
        }

        public string TranslateMacroToUniversal(string strText)
        {
            Variable oVariable = FindLocal(strText ?? "") ?? FindUniversal(strText ?? "");
            return oVariable == null ? strText : oVariable.Universal;
        }

        public string TranslateMacroToLocal(string strText)
        {
            Variable oVariable = FindUniversal(strText ?? "") ?? FindLocal(strText ?? "");
            return oVariable == null ? strText : LocalName(oVariable);
        }

        // Batch field and index field names are the user's own: they stay as they are.
        private string Translate(string strName, bool bToUniversal)
        {
            bool bKnown;
            Variable oVariable = bToUniversal ? FindLocal(strName) ?? FindUniversal(strName) : FindUniversal(strName) ?? FindLocal(strName);
            if (oVariable != null) return bToUniversal ? oVariable.Universal : LocalName(oVariable);
            return Resolve(strName, out bKnown) != null || bKnown ? strName : null;
        }

        public bool TranslateToUniversal(ref string strText)
        {
            return Rewrite(ref strText, strName => { string s = Translate(strName, true); return s == null ? null : StartDelimiter + s + EndDelimiter; });
        }

        public bool TranslateToLocal(ref string strText)
        {
            return Rewrite(ref strText, strName => { string s = Translate(strName, false); return s == null ? null : StartDelimiter + s + EndDelimiter; });
        }

        public bool TranslateMacroWithDelimitersToUniversal(ref string strText)
        {
            string strName = StripDelimiters(strText ?? "", StartDelimiter, EndDelimiter);
            string strNew = Translate(strName, true);
            if (strNew == null) return false;
            strText = StartDelimiter + strNew + EndDelimiter;
            return true;
        }

        public bool TranslateMacroWithDelimitersToLocal(ref string strText)
        {
            string strName = StripDelimiters(strText ?? "", StartDelimiter, EndDelimiter);
            string strNew = Translate(strName, false);
            if (strNew == null) return false;
            strText = StartDelimiter + strNew + EndDelimiter;
            return true;
        }

        private List<string> AvailableNames(bool bHasBatch, bool bHasDocument, bool bHasBatchFields, bool bHasBatchDef)
        {
            List<string> oNames = new List<string>();
            foreach (Variable v in sm_arVariables)
            {
                if (v.Context == Context.None || v.Context == Context.Session
                    || v.Context == Context.Batch && (bHasBatch || bHasBatchDef && v.Universal == "Batch Class Name")
                    || v.Context == Context.Document && bHasDocument)
                {
                    oNames.Add(LocalName(v));
                }
            }
            if (bHasBatchFields)
            {
                if (CurrentBatch != null)
                    foreach (BatchField oField in CurrentBatch.BatchFields) oNames.Add(BatchFieldDelimiter + oField.Name);
                else if (m_oBatchDef != null)
                    foreach (string strField in m_oBatchDef.BatchFieldNames) oNames.Add(BatchFieldDelimiter + strField);
            }
            if (bHasDocument && m_bIndexFieldExpansion && m_oDocument != null)
            {
                foreach (Galtarix.AscentCaptureModule.IndexField oField in m_oDocument.IndexFields) oNames.Add(oField.Name);
            }
            return oNames;
        }

        /// <summary>The variables the context kinds allow, each between the delimiters, one a line.</summary>
        public string GetDisplayList(bool bHasBatch, bool bHasDocument, bool bHasBatchFields, bool bHasBatchDef)
        {
            List<string> oLines = new List<string>();
            foreach (string strName in AvailableNames(bHasBatch, bHasDocument, bHasBatchFields, bHasBatchDef))
                oLines.Add(StartDelimiter + strName + EndDelimiter);
            return string.Join("\n", oLines.ToArray());
        }

        /// <summary>The local names of the variables of the context given.</summary>
        public Galtarix.IDorvolinVariables.IVarNames Names
        {
            get
            {
                return new VarNames(AvailableNames(CurrentBatch != null, m_oDocument != null,
                                                   CurrentBatch != null || m_oBatchDef != null, m_oBatchDef != null));
            }
        }

        internal static IEnumerable<string> AllLocalNames()
        {
            VariableInterface oVariables = new VariableInterface();
            foreach (Variable v in sm_arVariables) yield return oVariables.LocalName(v);
        }

        public void Dispose()
        {
            m_oBatchDef = null;
            m_oSession = null;
            m_oAdminSession = null;
            m_oBatch = null;
            m_oDocument = null;
        }
    }

    /// <summary>A list of variable names; created empty-handed it lists every built-in variable.</summary>
    public class VarNames : Galtarix.IDorvolinVariables.IVarNames, IEnumerable
    {
        private readonly List<string> m_oNames;

        public VarNames()
            : this(VariableInterface.AllLocalNames())
        {
        }

        internal VarNames(IEnumerable<string> oNames)
        {
            m_oNames = new List<string>(oNames);
        }

        public string this[int nIndex] { get { return m_oNames[nIndex]; } }
        public int Count { get { return m_oNames.Count; } }
        public IEnumerator GetEnumerator() { return m_oNames.GetEnumerator(); }
    }
}
