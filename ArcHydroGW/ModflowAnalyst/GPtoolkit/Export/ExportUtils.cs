using System;
using ESRI;
using ESRI.ArcGIS;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using System.IO;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportUtils")]
    [Guid("24e5c9f1-27b2-4f3d-aafb-4ed0b25f98d5")]
    public class ExportUtils
    {
        /// <summary>
        /// Returns one field index per entry in the semicolon list, in list order; an empty list
        /// gives none. FindField gives -1 for a name the table lacks, so callers must check for it.
        /// For example, "'A';'B'" yields two indices.
        /// </summary>
        public static int[] GetAuxFields(ITable pTable, string szAuxFields, ref int numFields)
        {
            int i, nFind;
            int[] auxFields = new int[0];
            numFields = 0;
            
            try
            {
                // trim leading and trailing quotes and split the list
                string[] fields = Array.FindAll(SplitAndTrimStrings(szAuxFields), f => f.Length > 0);
                numFields = fields.Length;
                auxFields = new int[numFields];
                for (i = 0; i < numFields; i++)
                {
                    nFind = pTable.FindField((string)fields[i]);
                    auxFields[i] = nFind;
                }
            }
            catch (Exception)
            {
            }

            return auxFields;
        }

        /// <summary>
        /// Returns true when the path is free to write, deleting an existing file only if the
        /// environment allows output overwrite. Otherwise it reports an error and returns false,
        /// leaving the file in place.
        /// </summary>
        public static bool DeleteExistingTextFile(IGPEnvironmentManager a_envMgr, string a_file, IGPMessages a_message)
        {

            if (File.Exists(a_file))
            {
                IGeoProcessorSettings pGPSettings = (IGeoProcessorSettings)a_envMgr;
                if (pGPSettings.OverwriteOutput)
                {
                    File.Delete(a_file);
                }
                else
                {
                    a_message.AddError(2, "File already exists and current settings prevent overwrite.");
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Splits on ';' and strips single quotes from both ends of each piece. Spaces are kept,
        /// and an empty string yields one empty entry. For example, "'a b';'c'" becomes "a b" and
        /// "c".
        /// </summary>
        public static string[] SplitAndTrimStrings(string a_comments)
        {
            string[] allStrings;
            char[] delimiters;
            allStrings = a_comments.Split(';');

            delimiters = "\'".ToCharArray();

            for (int i = 0; i < allStrings.GetLength(0); i++)
            {
                string x = allStrings[i].Trim(delimiters);
                allStrings[i] = x;
            }

            return allStrings;
        }
    }
}
