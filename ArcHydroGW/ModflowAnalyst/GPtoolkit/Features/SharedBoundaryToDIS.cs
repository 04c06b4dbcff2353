using System;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{
    /// <summary>
    /// The MODFLOW time and length unit codes that Boundary to DIS and Boundary to DIS Refine
    /// Points write to the DISVars table: ITMUNI 0 undefined, 1 seconds, 2 minutes, 3 hours,
    /// 4 days, 5 years; LENUNI 0 undefined, 1 feet, 2 meters, 3 centimeters.
    /// </summary>
    public class SharedBoundaryToDIS
    {
        private static readonly string[] m_ITMUNINames = { "undefined", "seconds", "minutes", "hours", "days", "years" };
        private static readonly string[] m_LENUNINames = { "undefined", "feet", "meters", "centimeters" };

        /// <summary>The ITMUNI code of a unit name ("days" gives 4); 0 when the name is unknown.</summary>
        public int GetITMUNIFromString(string name)
        {
            return CodeFromName(m_ITMUNINames, name);
        }

        /// <summary>The LENUNI code of a unit name ("meters" gives 2); 0 when the name is unknown.</summary>
        public int GetLENUNIFromString(string name)
        {
            return CodeFromName(m_LENUNINames, name);
        }

        /// <summary>The ITMUNI codes with their unit names, as a parameter's choices.</summary>
        public IGPCodedValueDomain GetITMUNICodedValueDomain()
        {
            return CodedValueDomain(m_ITMUNINames);
        }

        /// <summary>The LENUNI codes with their unit names, as a parameter's choices.</summary>
        public IGPCodedValueDomain GetLENUNICodedValueDomain()
        {
            return CodedValueDomain(m_LENUNINames);
        }

        private static int CodeFromName(string[] names, string name)
        {
            for (int code = 0; code < names.Length; code++)
            {
                if (string.Equals(names[code], name.Trim(), StringComparison.OrdinalIgnoreCase))
                    return code;
            }
            return 0;
        }

        private static IGPCodedValueDomain CodedValueDomain(string[] names)
        {
            IGPCodedValueDomain domain = new GPCodedValueDomainClass();
            for (int code = 0; code < names.Length; code++)
            {
                IGPLong value = new GPLongClass();
                value.Value = code;
                domain.AddCode((IGPValue)value, names[code]);
            }
            return domain;
        }
    }
}
