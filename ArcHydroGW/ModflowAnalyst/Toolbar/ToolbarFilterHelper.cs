using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.DisplayUI;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.DataManagementTools;
using ArcHydroGW;



namespace ArcHydroGW.ModflowAnalyst.Toolbar
{
    /// <summary>
    /// Finds fields in feature classes whose field names may carry a table prefix.
    /// </summary>
    class ToolbarFilterHelper
    {
        /// <summary>
        /// Returns the field index, or -1. szFoundName receives the actual field name, or an empty
        /// string when nothing is found.
        /// </summary>
        public static int FindFilterField(IFeatureClass pFC, String szFieldName, out String szFoundName)
        {
            szFoundName = "";
            // An exact match from FindField wins over any prefixed name.
            int nFieldIdx = pFC.FindField(szFieldName);
            if (-1 != nFieldIdx)
            {
                szFoundName = szFieldName;
                return nFieldIdx;
            }

            int nField;

            //If we're still here, then we can't find it on the first pass, so 
            //look for it with a prefix like "xxx_" or "xxx."
            String szUnderscoreName = "_" + szFieldName;
            String szDotName = "." + szFieldName;

            // The first field in field order whose name ends with "_" or "." plus the name,
            // ignoring case, is returned. For example, "tbl_HydroID" or "tbl.hydroid" both match
            // "HydroID".
            for (nField = 0; nField < pFC.Fields.FieldCount; nField++)
            {
                IField pField = pFC.Fields.get_Field(nField);
                String szTempName = pField.Name;

                if (true == szTempName.EndsWith(szUnderscoreName, StringComparison.InvariantCultureIgnoreCase))
                {
                    //found it
                    szFoundName = szTempName;
                    return nField;
                }

                if (true == szTempName.EndsWith(szDotName, StringComparison.InvariantCultureIgnoreCase))
                {
                    //found it
                    szFoundName = szTempName;
                    return nField;
                }
            }

            //didn't find it. Return -1
            return -1;

        }
        //This cycles through a listing of fields, looking for each to see if it's valid, and returns
        //the valid name and the number if it is
        public static int FindWhichFilterField(IFeatureClass pFC, String[] szFieldNames, out String szFoundName)
        {
            foreach (String szFieldName in szFieldNames)
            {
                //try that field name
                int nFieldNumber = FindFilterField(pFC, szFieldName, out szFoundName);
                if (-1 != nFieldNumber)
                {
                    return nFieldNumber;
                }
            }
            szFoundName = "";
            return -1;
        }
    }
}
