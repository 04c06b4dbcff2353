/*
 * Provides static helpers for resizing arrays and slicing strings, mostly file paths. Left and
 * Right are the basic slicers: they return the whole string for an out-of-range length instead of
 * throwing. The path helpers find the last dot or slash and then cut with these two.
 */
using System;

namespace ArcHydroGW.Utilities
{
    class StringHelper
    {
        public StringHelper()
        {

        }
        /// <summary>
        /// Creates a new array of the same element type and copies as many leading items as fit:
        /// resizing 5 items to 3 keeps the first 3, and resizing 3 to 5 leaves two default slots.
        /// </summary>
        public static Array ResizeArray(Array oldArray, int newSize)
        {

            int oldSize = oldArray.Length;
            Type elementType = oldArray.GetType().GetElementType();
            Array newArray = Array.CreateInstance(elementType, newSize);
            int preserveLength = Math.Min(oldSize, newSize);
            if (preserveLength > 0)
            {
                Array.Copy(oldArray, newArray, preserveLength);
            }
            return newArray;
        }
        /// <summary>
        /// Splits on the delimiter, drops the empty pieces and trims the result to the count kept,
        /// so "a,,b," with ',' gives a and b.
        /// </summary>
        public static string[] SmarterSplit(string a_str, char a_delimiter)
        {
            string[] str_array = a_str.Split(a_delimiter);
            string[] new_array = new string[str_array.Length]; int newsize = 0;
            int i = 0;
            string delimiterString = new String(a_delimiter, 1);
            for(i = 0; i < str_array.Length; i++)
            {
                if (str_array[i] != "" && str_array[i] != delimiterString)
                {
                    new_array[newsize] = str_array[i];
                    newsize++;
                }
            }
            string[] str_res = (string[])ResizeArray(new_array, newsize);
            return str_res;
        }

        /// <summary>
        /// Returns the first iLen characters when iLen is between 0 and the length, exclusive; an
        /// iLen of 0 gives an empty string, and a negative iLen or one at or past the length gives
        /// the whole string.
        /// </summary>
        public static string Left(string strParam, int iLen)
        {
            if ((iLen > 0) && (iLen < strParam.Length))
                return strParam.Substring(0, iLen);
            else if (iLen == 0)
                return "";
            else
                return strParam;
        }
        /// <summary>
        /// Returns the last iLen characters for iLen from 0 up to, but not including, the length,
        /// so Right("abcd", 2) gives cd; any other iLen returns the whole string.
        /// </summary>
        public static string Right(string strParam, int iLen)
        {
            if ((iLen >= 0) && (iLen < strParam.Length))
                return strParam.Substring(strParam.Length - iLen, iLen);
            else
                return strParam;
        }
        /// <summary>
        /// Counts matches by moving one character past each hit, so overlapping matches count
        /// separately: aa is found twice in aaa.
        /// </summary>
        public static int CharCount(string strSource, string strToCount)
        {
            int charCount = 0;
            int i = strSource.IndexOf(strToCount);
            while (i != -1)
            {
                charCount += 1;
                strSource = strSource.Substring(i + 1);
                i = strSource.IndexOf(strToCount);
            }
            return charCount;
        }
        /// <summary>
        /// Lowercases both strings first when IgnoreCase is set.
        /// </summary>
        public static int CharCount(string strSource, string strToCount, bool IgnoreCase)
        {
            if (IgnoreCase)
                return CharCount(strSource.ToLower(), strToCount.ToLower());
            else
                return CharCount(strSource, strToCount);
        }
        /// <summary>
        /// Returns the text after the last dot, so a.b.txt gives txt; the result is empty when
        /// there is no dot or the dot is the last character.
        /// </summary>
        public static string StripAllButExtension(string strSource)
        {
            int i;
            int strIndex;
            strIndex = -1;
            for (i = 0; i < strSource.Length; i++)
            {
                if (strSource[i] == '.')
                    strIndex = i;
            }
            if (strIndex != -1)
                return Right(strSource, strSource.Length - strIndex - 1);
            else
                return "";

        }
        /// <summary>
        /// Returns the part after the last backslash; forward slashes are checked only when there
        /// is no backslash, and a name with neither comes back unchanged.
        /// </summary>
        public static string StripPathFromFilename(string strSource)
        {
            int i;
            int j;
            int strIndex;
            strIndex = -1;
            for (i = 0; i < strSource.Length; i++)
            {
                if (strSource[i] == '\\')
                    strIndex = i;
            }
            if (strIndex == -1)
            {
                for (j = 0; j < strSource.Length; j++)
                {
                    if (strSource[j] == '/')
                        strIndex = j;
                }
                if (strIndex == -1)
                    return strSource;
            }
            return Right(strSource, strSource.Length - strIndex - 1);

        }
        public static string StripExtensionFromFilename(string strSource)
        {
            int i;
            int strExIndex; int slashIndex;
            strExIndex = -1;
            slashIndex = -1;
            for (i = 0; i < strSource.Length; i++)
            {
                if (strSource[i] == '.')
                    strExIndex = i;
            }
            for (i = 0; i < strSource.Length; i++)
            {
                if (strSource[i] == '\\')
                    slashIndex = i;
            }
            // A last dot that comes before the last backslash belongs to a folder name, as in
            // C:\a.b\file, so the string is returned unchanged; only backslashes are considered
            // here.
            if (strExIndex < slashIndex)
                return strSource;
            if (strExIndex != -1)
                return Left(strSource, strExIndex);
            else
                return strSource;


        }
        /// <summary>
        /// Returns everything up to and including the last backslash, or the last forward slash
        /// when there is no backslash; with neither, the whole string comes back rather than an
        /// empty path.
        /// </summary>
        public static string GetPathFromPathAndFilename(string strSource)
        {
            int i;
            int j;
            int strIndex;
            strIndex = -1;
            for (i = 0; i < strSource.Length; i++)
            {
                if (strSource[i] == '\\') strIndex = i;
            }
            if (strIndex == -1)
            {
                for (j = 0; j < strSource.Length; j++)
                {
                    if (strSource[j] == '/') strIndex = j;
                }
            }


            if (strIndex != -1)
                return Left(strSource, strIndex + 1);
            else
                return strSource;


        }



    }

}
