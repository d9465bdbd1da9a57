/*
 * Two halves share the class: per-variable state with three field events, and static value rules.
 * The host raises an event through its Raise method, which builds or receives the args object and
 * hands it to whatever delegate is stored; formatting and pre-processing results come back through
 * that args object. Each Validate/Format pair for a type goes through one private parser under the
 * thread's current culture, so a value that validates also formats. A Format method replaces the
 * value through ref only when parsing succeeds; on failure the value stays as entered.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Galtarix.AscentCaptureModule;

namespace Galtarix.AscentCapture.Scripting
{
    /// <summary>
    /// An index field as a script sees it: a validation script declares one variable of this type per
    /// index field (marked with IndexFieldVariableAttribute), a field-type script derives from it.
    /// NetScript sets the private fields and calls the Raise/Override methods by reflection; it finds
    /// the handler fields by their delegate type and the events by the field names, so each event keeps
    /// its own field of the same name (C# field-like events).
    /// The static Format/Validate methods hold the value rules of the SQL data types (NetScriptUtility).
    /// Empty values pass every rule; a Format method writes the value back in its display form.
    /// </summary>
    public class FieldScript
    {
        /// <summary>
        /// Only read in this class; null until it is set from outside.
        /// </summary>
        private IndexField m_oIndexField;
        /// <summary>
        /// Stays ApplicationEnum.Unknown (0) until it is set from outside the class.
        /// </summary>
        private ApplicationEnum m_eApplication;

        public event FormatFieldEventHandler FieldFormatting;
        public event PreFieldEventHandler FieldPreProcessing;
        public event PostFieldEventHandler FieldPostProcessing;

        /// <summary>The index field behind this variable.</summary>
        public IndexField IndexField
        {
            get { return m_oIndexField; }
        }

        /// <summary>The capture module that runs the script.</summary>
        public ApplicationEnum Application
        {
            get { return m_eApplication; }
        }

        #region Events (called by NetScript)

        /// <summary>
        /// The caller keeps its own reference to oArgs, so a DisplayValue a handler writes is
        /// visible to it after this returns; with no handler the args stay as passed.
        /// </summary>
        internal void RaiseFieldFormattingEvent(FormatFieldEventArgs oArgs)
        {
            if (FieldFormatting != null) FieldFormatting(this, oArgs);
        }

        /// <summary>
        /// Returns the args so the host can read the SkipMode a handler chose; with no handler it
        /// stays NoSkip.
        /// </summary>
        internal PreFieldEventArgs RaiseFieldPreProcessingEvent(IndexField oIndexField)
        {
            PreFieldEventArgs oArgs = new PreFieldEventArgs(oIndexField);
            if (FieldPreProcessing != null) FieldPreProcessing(this, oArgs);
            return oArgs;
        }

        internal void RaiseFieldPostProcessingEvent(IndexField oIndexField, string strValue)
        {
            if (FieldPostProcessing != null) FieldPostProcessing(this, new PostFieldEventArgs(oIndexField, strValue));
        }

        // The validation script's <Field>_<Event> method takes the place of the event's handlers.
        internal void OverrideFieldFormattingEventHandler(FormatFieldEventHandler oHandler)
        {
            // Plain assignment on the backing delegate drops every handler added with +=; passing
            // null leaves the event with no handler, so the matching Raise method then does
            // nothing.
            FieldFormatting = oHandler;
        }

        internal void OverrideFieldPreProcessingEventHandler(PreFieldEventHandler oHandler)
        {
            FieldPreProcessing = oHandler;
        }

        internal void OverrideFieldPostProcessingEventHandler(PostFieldEventHandler oHandler)
        {
            FieldPostProcessing = oHandler;
        }

        #endregion

        #region Value rules (called by NetScriptUtility)

        /// <summary>
        /// Read on every call, so accepted separators and output formats follow the calling
        /// thread's culture at that moment, and a Format method writes in the same culture it
        /// parsed with.
        /// </summary>
        private static CultureInfo Culture
        {
            get { return CultureInfo.CurrentCulture; }
        }

        /// <summary>
        /// Null or whitespace-only counts as empty; every Validate and Format method except
        /// ValidateVarChar returns true for it before parsing, and Format leaves it unchanged.
        /// </summary>
        private static bool IsEmpty(string strValue)
        {
            return strValue == null || strValue.Trim().Length == 0;
        }

        private static bool ParseDecimal(string strValue, int nPrecision, int nScale, out decimal dValue)
        {
            dValue = 0;
            // Rejects impossible DECIMAL(precision, scale) shapes, such as scale above precision
            // or precision above 38, before the text is read.
            if (nPrecision < 1 || nScale < 0 || nScale > nPrecision || nPrecision > 38)
            {
                return false;
            }
            // NumberStyles.Number allows a sign, decimal point and group separators but no
            // exponent; text beyond decimal's range fails here.
            if (!decimal.TryParse(strValue.Trim(), NumberStyles.Number, Culture, out dValue))
            {
                return false;
            }
            // Math.Round on decimal takes at most 28 places and throws above that, hence Math.Min.
            // Rounding comes before the digit check: with precision 5 and scale 2, "123.456"
            // becomes 123.46 and passes, while "999.995" becomes 1000.00, whose integer part is
            // not below 10^3, so it fails.
            dValue = Math.Round(dValue, Math.Min(nScale, 28), MidpointRounding.AwayFromZero);
            // at most (precision - scale) digits before the decimal point
            int nIntegerDigits = nPrecision - nScale;
            // The >= 29 test short-circuits because decimal's largest value is below 10^29, so
            // every value fits and Pow10 is never asked for 10^29, which would overflow decimal.
            return nIntegerDigits >= 29 || Math.Abs(decimal.Truncate(dValue)) < Pow10(nIntegerDigits);
        }

        /// <summary>
        /// Repeated multiplication keeps the result exact; n of 0 gives 1.
        /// </summary>
        private static decimal Pow10(int n)
        {
            decimal d = 1;
            for (int i = 0; i < n; i++) d *= 10;
            return d;
        }

        private static bool ParseDouble(string strValue, out double dValue)
        {
            // Float allows exponents such as "1e5" and AllowThousands adds group separators; NaN
            // and infinity are refused even when the culture's symbols for them parse.
            return double.TryParse(strValue.Trim(), NumberStyles.Float | NumberStyles.AllowThousands, Culture, out dValue)
                   && !double.IsNaN(dValue) && !double.IsInfinity(dValue);
        }

        private static bool ParseReal(string strValue, out float fValue)
        {
            double dValue;
            fValue = 0;
            // The range test runs on the double, so "1e39" fails instead of becoming float
            // infinity; values in range are rounded to the nearest float.
            if (!ParseDouble(strValue, out dValue) || Math.Abs(dValue) > float.MaxValue)
            {
                return false;
            }
            fValue = (float)dValue;
            return true;
        }

        private static bool ParseDate(string strValue, out DateTime dtValue)
        {
            // Any date or date-time form the culture recognises is accepted; FormatDate then drops
            // the time part.
            return DateTime.TryParse(strValue.Trim(), Culture, DateTimeStyles.AllowWhiteSpaces, out dtValue);
        }

        private static bool ParseTime(string strValue, out DateTime dtValue)
        {
            // Tries the culture's long and short time patterns, then the 24-hour forms "H:mm" and
            // "H:mm:ss", so "14:30" parses even in a culture that writes 12-hour times; the input
            // must match one pattern completely.
            List<string> oPatterns = new List<string>(Culture.DateTimeFormat.GetAllDateTimePatterns('T'));
            oPatterns.AddRange(Culture.DateTimeFormat.GetAllDateTimePatterns('t'));
            oPatterns.AddRange(new string[] { "H:mm", "H:mm:ss" });
            return DateTime.TryParseExact(strValue.Trim(), oPatterns.ToArray(), Culture, DateTimeStyles.AllowWhiteSpaces, out dtValue);
        }

        internal static bool ValidateDecimal(ref string strValue, int nPrecision, int nScale)
        {
            decimal dValue;
            return IsEmpty(strValue) || ParseDecimal(strValue, nPrecision, nScale, out dValue);
        }

        internal static bool FormatDecimal(ref string strValue, int nPrecision, int nScale)
        {
            decimal dValue;
            if (IsEmpty(strValue)) return true;
            if (!ParseDecimal(strValue, nPrecision, nScale, out dValue)) return false;
            // Writes exactly nScale places after ParseDecimal's rounding: with scale 2, "7"
            // becomes "7.00" where '.' is the decimal separator.
            strValue = dValue.ToString("F" + nScale, Culture);
            return true;
        }

        internal static bool ValidateDouble(ref string strValue)
        {
            double dValue;
            return IsEmpty(strValue) || ParseDouble(strValue, out dValue);
        }

        internal static bool FormatDouble(ref string strValue)
        {
            double dValue;
            if (IsEmpty(strValue)) return true;
            if (!ParseDouble(strValue, out dValue)) return false;
            // "R" writes a round-trip form, so parsing the written text again in the same culture
            // gives the same double.
            strValue = dValue.ToString("R", Culture);
            return true;
        }

        internal static bool ValidateReal(ref string strValue)
        {
            float fValue;
            return IsEmpty(strValue) || ParseReal(strValue, out fValue);
        }

        internal static bool FormatReal(ref string strValue)
        {
            float fValue;
            if (IsEmpty(strValue)) return true;
            if (!ParseReal(strValue, out fValue)) return false;
            // The float is formatted, not the double, so digits beyond float precision are dropped
            // from the written value.
            strValue = fValue.ToString("R", Culture);
            return true;
        }

        internal static bool ValidateInteger(ref string strValue)
        {
            int nValue;
            // Decimal points and exponents fail, and values outside int's range fail instead of
            // wrapping.
            return IsEmpty(strValue) || int.TryParse(strValue.Trim(), NumberStyles.Integer | NumberStyles.AllowThousands, Culture, out nValue);
        }

        internal static bool FormatInteger(ref string strValue)
        {
            int nValue;
            if (IsEmpty(strValue)) return true;
            if (!int.TryParse(strValue.Trim(), NumberStyles.Integer | NumberStyles.AllowThousands, Culture, out nValue)) return false;
            // Group separators are dropped: "1,234" in a culture that groups with ',' is written
            // back as "1234".
            strValue = nValue.ToString(Culture);
            return true;
        }

        internal static bool ValidateSmallInteger(ref string strValue)
        {
            short nValue;
            // Same rule as ValidateInteger but within short's range, -32768 to 32767.
            return IsEmpty(strValue) || short.TryParse(strValue.Trim(), NumberStyles.Integer | NumberStyles.AllowThousands, Culture, out nValue);
        }

        internal static bool FormatSmallInteger(ref string strValue)
        {
            short nValue;
            if (IsEmpty(strValue)) return true;
            if (!short.TryParse(strValue.Trim(), NumberStyles.Integer | NumberStyles.AllowThousands, Culture, out nValue)) return false;
            strValue = nValue.ToString(Culture);
            return true;
        }

        internal static bool ValidateDate(ref string strValue)
        {
            DateTime dtValue;
            return IsEmpty(strValue) || ParseDate(strValue, out dtValue);
        }

        internal static bool FormatDate(ref string strValue)
        {
            DateTime dtValue;
            if (IsEmpty(strValue)) return true;
            if (!ParseDate(strValue, out dtValue)) return false;
            // Uses the culture's short date pattern, so any parsed time of day is lost.
            strValue = dtValue.ToString("d", Culture);
            return true;
        }

        internal static bool ValidateTime(ref string strValue)
        {
            DateTime dtValue;
            return IsEmpty(strValue) || ParseTime(strValue, out dtValue);
        }

        internal static bool FormatTime(ref string strValue)
        {
            DateTime dtValue;
            if (IsEmpty(strValue)) return true;
            if (!ParseTime(strValue, out dtValue)) return false;
            // Uses the culture's long time pattern; the date part of the parsed DateTime is not
            // written.
            strValue = dtValue.ToString("T", Culture);
            return true;
        }

        internal static bool ValidateVarChar(ref string strValue, int nMaxLength)
        {
            // Unlike the other rules, whitespace-only text is not treated as empty: length is
            // measured untrimmed, so spaces count toward nMaxLength, and the ref value is never
            // changed.
            return strValue == null || strValue.Length <= nMaxLength;
        }

        #endregion
    }
}
