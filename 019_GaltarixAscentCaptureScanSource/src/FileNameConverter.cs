using System;
using System.Globalization;
using System.Text;

namespace Galtarix.AscentCapture.ScanSource
{
	//********************************************************************************************************************
	// PURPOSE: Converts source and profile names to names that are safe in a file path and back. A character that is
	// not printable ASCII or not allowed in a file name becomes "%" and its four hex digits; a "%" that already starts
	// such a sequence is kept, so a name that is already valid stays unchanged.
	//********************************************************************************************************************
	public static class FileNameConverter
	{
		private const char cm_cEscape = '%';
		private const string cm_strInvalidChars = "\\/:*?\"<>|";

		public static string ValidName(string strName)
		{
			if (string.IsNullOrEmpty(strName))
				return strName;

			StringBuilder oValid = new StringBuilder(strName.Length);
			foreach (char c in strName)
			{
				if (c < 0x20 || c > 0x7E || cm_strInvalidChars.IndexOf(c) >= 0)
					oValid.Append(cm_cEscape).Append(((int)c).ToString("X4"));
				else
					oValid.Append(c);
			}
			return oValid.ToString();
		}

		public static string OriginalName(string strName)
		{
			if (string.IsNullOrEmpty(strName))
				return strName;

			StringBuilder oOriginal = new StringBuilder(strName.Length);
			for (int i = 0; i < strName.Length; i++)
			{
				int nCode;
				if (strName[i] == cm_cEscape && i + 4 < strName.Length
					&& int.TryParse(strName.Substring(i + 1, 4), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, out nCode))
				{
					oOriginal.Append((char)nCode);
					i += 4;
				}
				else
				{
					oOriginal.Append(strName[i]);
				}
			}
			return oOriginal.ToString();
		}
	}
}
