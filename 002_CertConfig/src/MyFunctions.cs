/*
 * Static helpers for message boxes, VB-style error raising, path and URL strings, character-class
 * tests, and lenient parsing of bools, dates and positive numbers. Path helpers turn forward
 * slashes into backslashes and split on the last separator. FilePrefixOnly and FileExtensionOnly
 * build on FileNameOnly, and AppPath builds on FilePathOnly. The character tests compare
 * one-character strings by binary comparison, so only the ASCII ranges 0-9, A-Z and a-z count as
 * digits or letters.
 */
using System;
using System.Data;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace CertConfig
{
	public partial class MyFunctions
	{
		public MyFunctions()
		{
		}
		
		/// <summary>
		/// MsgBox blocks until the user closes the box; ShowInfo differs only in its icon style.
		/// </summary>
		public static void ShowError(string strError, string strTitle)
		{
			Interaction.MsgBox(strError, MsgBoxStyle.Critical, strTitle);
		}

        public static void ShowInfo(string strInfo, string strTitle)
        {
            Interaction.MsgBox(strInfo, MsgBoxStyle.Information, strTitle);
        }

        /// <summary>
        /// Location is the full path of the assembly file. FilePathOnly cuts it after the last
        /// backslash, so the result ends with a separator.
        /// </summary>
        public static string AppPath()
        {
            return FilePathOnly(System.Reflection.Assembly.GetExecutingAssembly().Location);
        }

        /// <summary>
        /// A null on either side gives false, even when both are null, while two empty arrays give
        /// true. Otherwise the lengths must match and bytes are compared in order up to the first
        /// difference: {1,2} against {1,3} fails at index 1.
        /// </summary>
        public static bool BinaryDataIsSame(byte[] bData1, byte[] bData2)
        {
            bool returnValue = false;
            if (bData1 == null | bData2 == null)
            {
                return returnValue;
            }

            if (bData1.Length != bData2.Length)
            {
                return returnValue;
            }

            long i = 0;
            for (i = 0; i <= (bData1.Length - 1); i++)
            {
                if (bData1[i] != bData2[i])
                {
                    return returnValue;
                }
            }

            return true;
        }

        /// <summary>
        /// FileMode.Create replaces any existing file. Any exception, including one from a null
        /// bData, is caught and turned into a message that RaiseError throws after the catch, so
        /// callers get a VB error naming the path.
        /// </summary>
        public static void WriteBinaryFile(string strPath, byte[] bData)
        {
            string strError = "";

            try
            {
                using (FileStream fs = new FileStream(strPath, FileMode.Create))
                {
                    fs.Write(bData, 0, bData.Length);
                }
            }
            catch (Exception ex)
            {
                strError = "Error writing data to file '" + strPath + "': " + ex.Message;
            }

            if (Operators.CompareString(strError, "", false) != 0)
            {
                RaiseError("WriteBinaryFile", strError);
            }
        }

        /// <summary>
        /// Err().Raise throws, so this never returns normally. The number is vbObjectError + 513,
        /// and the description is prefixed with the source name.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
        public static void RaiseError(string strSource, string strDescription)
        {
            Information.Err().Raise(Constants.vbObjectError + 513, strSource, "(Error in: " + strSource + "),  " + strDescription);
        }

        /// <summary>
        /// Same error number; the source becomes Class.Function and the description is passed
        /// unchanged.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
        public static void RaiseError(string strFunction, string strDescription, string strClass)
        {
            Information.Err().Raise(Constants.vbObjectError + 513, strClass + "." + strFunction, strDescription);
        }

        /// <summary>
        /// Each character is tested with 1-based Mid, and only ASCII digits pass: 123 is true,
        /// while -5, 1.5 and 12a are false. Empty or null input, which VB comparison treats as
        /// empty, gives false.
        /// </summary>
        public static bool IsNumeric(string str)
        {
            if (Operators.CompareString(str, "", false) == 0)
            {
                return false;
            }

            bool returnValue;
            long i;
            string c;

            for (i = 1; i <= Strings.Len(str); i++)
            {
                c = Strings.Mid(str, (int)i, 1);

                if (Operators.CompareString(c, "0", false) < 0 | Operators.CompareString(c, "9", false) > 0)
                {
                    return false;
                }
            }
            returnValue = true;

            return returnValue;
        }

        /// <summary>
        /// Both counts are reset first, so an empty string returns false with zero counts. Extra
        /// characters go into a Hashtable, skipping duplicates, and are matched as whole strings,
        /// so a two-character entry never matches. With extras {"-"}, ab-1 gives true, letters 2,
        /// digits 1. On the first invalid character it returns false with the counts reached so
        /// far.
        /// </summary>
        public static bool IsAlphaNumeric(string str, [Optional, DefaultParameterValue(null)] string[] arrOtherValidChars, [Optional, DefaultParameterValue(0)] ref int intCharCount, [Optional, DefaultParameterValue(0)] ref int intNumberCount)
        {
            bool returnValue;
            long i;
            string c;
            System.Collections.Hashtable colOtherChars = new System.Collections.Hashtable();

            intCharCount = 0;
            intNumberCount = 0;

            if (arrOtherValidChars != null)
            {
                for (i = 0; i <= Information.UBound(arrOtherValidChars); i++)
                {
                    c = arrOtherValidChars[(int)i];
                    if (!colOtherChars.ContainsKey(c))
                    {
                        colOtherChars.Add(c, c);
                    }
                }
            }

            if (Operators.CompareString(str, "", false) == 0)
            {
                return false;
            }

            for (i = 1; i <= Strings.Len(str); i++)
            {
                c = Strings.Mid(str, (int)i, 1);
                if (Operators.CompareString(c, "0", false) >= 0 & (Operators.CompareString(c, "9", false) <= 0))
                {
                    intNumberCount += 1;
                }
                else if ((Operators.CompareString(c, "A", false) >= 0 & Operators.CompareString(c, "Z", false) <= 0) | (Operators.CompareString(c, "a", false) >= 0 & Operators.CompareString(c, "z", false) <= 0))
                {
                    intCharCount += 1;
                }

                else if (!colOtherChars.ContainsKey(c))
                {
                    return false;
                }
            }

            returnValue = true;

            return returnValue;
        }

        /// <summary>
        /// Only A-Z and a-z pass; digits, spaces, accented letters and an empty string give false.
        /// </summary>
        public static bool IsAlphabetic(string str)
        {
            if (Operators.CompareString(str, "", false) == 0)
            {
                return false;
            }

            bool returnValue;
            long i;
            string c;

            for (i = 1; i <= Strings.Len(str); i++)
            {
                c = Strings.Mid(str, (int)i, 1);

                if (!((Operators.CompareString(c, "A", false) >= 0 & Operators.CompareString(c, "Z", false) <= 0) | (Operators.CompareString(c, "a", false) >= 0 & Operators.CompareString(c, "z", false) <= 0)))
                {
                    return false;
                }
            }
            returnValue = true;

            return returnValue;
        }

        /// <summary>
        /// True when the DataSet exists and has at least one table, even an empty one. ds is passed
        /// by ref but never changed.
        /// </summary>
        public static bool HasTable(ref DataSet ds)
        {
            bool returnValue;

            if (ds != null && ds.Tables.Count > 0)
            {
                returnValue = true;
            }
            else
            {
                returnValue = false;
            }

            return returnValue;
        }

        /// <summary>
        /// After backslashes become slashes, isPath is always true, so the tests ask whether the
        /// text starts with a slash, and otherwise whether it has no colon. /docs/a gives true;
        /// \\server\share becomes //server/share and gives false; any text without a leading slash
        /// but with a colon gives false. Other text gives true, and fIsFileNameOnly is set when it
        /// has no separator, as with file.txt or an empty string.
        /// </summary>
        public static bool IsUrl(string strPath, [Optional, DefaultParameterValue(false)] ref bool fIsFileNameOnly)
        {
            bool fResult = false;
            fIsFileNameOnly = false;

            strPath = Strings.Replace(strPath, "\\", "/");
            bool isPath = true;

            if (isPath == (Operators.CompareString(Strings.Left(strPath, 1), "/", false) == 0))
            {
                if (Operators.CompareString(Strings.Left(strPath, 2), "//", false) != 0)
                {
                    fResult = true;
                }
            }
            else if (isPath != Conversions.ToBoolean(Strings.InStr(1, strPath, ":") > 0))
            {
                fResult = true;

                if (Operators.CompareString(FilePathOnly(strPath), "", false) == 0)
                {
                    fIsFileNameOnly = true;
                }
            }

            return fResult;
        }

        /// <summary>
        /// Converts slashes to backslashes and ensures a trailing backslash: C:/a gives C:\a\, and
        /// empty stays empty.
        /// </summary>
        public static string GetValidPathString(string strPath)
        {
            if (Operators.CompareString(strPath, "", false) == 0)
            {
                return "";
            }

            strPath = Strings.Replace(strPath, "/", "\\");

            if (Operators.CompareString(Strings.Right(strPath, 1), "\\", false) != 0)
            {
                strPath = strPath + "\\";
            }

            return strPath;
        }

        /// <summary>
        /// Mirror of GetValidPathString: a\b becomes a/b/.
        /// </summary>
        public static string GetValidUrlString(string strUrl)
        {
            if (Operators.CompareString(strUrl, "", false) == 0)
            {
                return "";
            }

            strUrl = Strings.Replace(strUrl, "\\", "/");

            if (Operators.CompareString(Strings.Right(strUrl, 1), "/", false) != 0)
            {
                strUrl = strUrl + "/";
            }

            return strUrl;
        }

        /// <summary>
        /// a/b/c.txt gives c.txt; a path ending in a separator gives an empty string, and text
        /// without a separator comes back whole.
        /// </summary>
        public static string FileNameOnly(string strPath)
        {
            strPath = Strings.Replace(strPath, "/", "\\");
            int pos = Strings.InStrRev(strPath, "\\");

            if (pos == 0)
            {
                return strPath;
            }

            return Strings.Right(strPath, Strings.Len(strPath) - pos);
        }

        /// <summary>
        /// Only dots in the file name count, not in folders: archive.tar.gz gives archive.tar, and
        /// .cfg gives an empty string.
        /// </summary>
        public static string FilePrefixOnly(string strPath)
        {
            strPath = FileNameOnly(strPath);
            int pos = Strings.InStrRev(strPath, ".");
            if (pos == 0)
            {
                return strPath;
            }

            else return Strings.Left(strPath, pos - 1);
        }

        /// <summary>
        /// a.b.c gives c; name. and a name without a dot both give an empty string.
        /// </summary>
        public static string FileExtensionOnly(string strFile)
        {
            strFile = FileNameOnly(strFile);
            int pos = Strings.InStrRev(strFile, ".");

            if (pos == 0)
            {
                return "";
            }

            return Strings.Right(strFile, Strings.Len(strFile) - pos);
        }

        /// <summary>
        /// C:\App\x.exe gives C:\App\. A bare file name gives an empty string because InStrRev
        /// returns 0.
        /// </summary>
        public static string FilePathOnly(string strPath)
        {
            strPath = Strings.Replace(strPath, "/", "\\");
            int pos = Strings.InStrRev(strPath, "\\");

            return Strings.Left(strPath, pos);
        }

        /// <summary>
        /// Null returns false and leaves lngValue alone. Otherwise lngValue is set to -1 first, so
        /// a failed conversion or a value of zero or below leaves -1.
        /// </summary>
        public static bool GetPositiveLong(object vntValue, ref long lngValue)
        {

            if (vntValue == null)
            {
                return false;
            }

            lngValue = -1;

            bool returnValue = false;

            long testNumber = 0;
            if (GetLong(RuntimeHelpers.GetObjectValue(vntValue), ref testNumber) && testNumber > 0)
            {
                lngValue = testNumber;
                returnValue = true;
            }

            return returnValue;
        }

        /// <summary>
        /// Input is trimmed and lower-cased, so " YES " is accepted. Any other word, including 1
        /// and 0, returns false and leaves fValue unchanged.
        /// </summary>
        public static bool GetBool(string strValue, ref bool fValue)
        {
            strValue = Strings.Trim(Strings.LCase(strValue));

            bool returnValue = false;

            switch (strValue ?? "")
            {
                case "t":
                case "true":
                case "y":
                case "yes":
                    {
                        fValue = true;
                        returnValue = true;
                        break;
                    }
                case "f":
                case "false":
                case "n":
                case "no":
                    {
                        fValue = false;
                        returnValue = true;
                        break;
                    }
            }
            return returnValue;
        }

        /// <summary>
        /// ToDate is reached only for text IsDate accepts; on failure dtDate keeps its old value.
        /// </summary>
        public static bool GetDate(string strValue, ref DateTime dtDate)
        {
            bool returnValue;

            if (Information.IsDate(strValue))
            {
                dtDate = Conversions.ToDate(strValue);
                returnValue = true;
            }
            else
            {
                returnValue = false;
            }

            return returnValue;
        }

        /// <summary>
        /// Backslashes are doubled first so the escapes added afterwards are not doubled again.
        /// Quotes are then escaped and CRLF becomes the literal text \r\n, so it's becomes it\'s. A
        /// lone CR or LF is left as it is.
        /// </summary>
        public static object GetJSString(object str)
        {
            str = Strings.Replace(Conversions.ToString(str), "\\", "\\\\");
            str = Strings.Replace(Conversions.ToString(str), "'", "\\'");
            str = Strings.Replace(Conversions.ToString(str), "\"", "\\\"");
            str = Strings.Replace(Conversions.ToString(str), "\r\n", "\\r\\n");

            return RuntimeHelpers.GetObjectValue(str);
        }
	}
}
