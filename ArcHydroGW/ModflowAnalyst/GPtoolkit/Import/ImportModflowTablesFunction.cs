/*
 * Geoprocessing tool that imports MODFLOW tables, written as an IGPFunction whose real work is
 * done in SharedImport. Its parameter list comes from SharedImport.ParameterInfoGet. On its first
 * call, Validate caches that list in m_Parameters, checks the values against it and then derives
 * outputs through SharedImport. Execute passes the cached list, together with 0, to
 * SharedImport.Execute. The tool's name is resolved through AHFunctionFactory, and its help file,
 * help id and metadata file are fixed strings.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Import
{

    [Guid("8f4f1053-83f1-455f-9816-3d0ffcea5ba2")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Import.ImportModflowTablesFunction")]
    public class ImportModflowTablesFunction : ESRI.ArcGIS.Geoprocessing.IGPFunction
    {
        #region Private Members

        // Geoprocessor Parameter and Utilities objects.
        private IArray m_Parameters;
        /// <summary>
        /// Created in the constructor; Validate uses it for the standard parameter checks.
        /// </summary>
        private IGPUtilities m_GPUtilities;

        // Tool Name.
        private string m_ToolName = "ImportMODFLOWTables";

        // Metedata File Name.
        private string m_metadatafile = "ImportMODFLOWTables.xml";

        // Tool HelpId.
        private int m_HelpContextID = 7330010;

        // Tool Help File Name.
        private string m_szHelpFile = "ArcHydroGW.chm";

        #endregion

        #region Constructor
        public ImportModflowTablesFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
        }
        #endregion

        #region IGPFunction Implementation
        public UID DialogCLSID
        {
            get
            {
                return null;
            }
        }
        public string DisplayName
        {
            get
            {
                return "Import MODFLOW Tables";
            }
        }
        /// <summary>
        /// m_Parameters is set only inside Validate, so Execute passes the list cached by the first
        /// Validate call on this instance, or null if Validate has not been called.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            //pass shared class
            SharedImport.Execute(paramvalues,
                trackcancel,
                envMgr,
                message,
                m_Parameters,
                0);
        }
        public IName FullName
        {
            get
            {
                // Resolves the name object by looking up m_ToolName in the tool factory.
                IGPFunctionFactory factory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)factory.GetFunctionName(m_ToolName);
            }
        }
        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }
        public int HelpContext
        {
            get
            {
                return m_HelpContextID;
            }
        }
        public string HelpFile
        {
            get
            {
                return m_szHelpFile;
            }
        }
        public bool IsLicensed()
        {
            return true;
        }
        public string MetadataFile
        {
            get
            {
                return m_metadatafile;
            }
        }
        public string Name
        {
            get
            {
                return m_ToolName;
            }
        }
        public IArray ParameterInfo
        {
            get
            {
                return SharedImport.ParameterInfoGet;
            }
        }
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            //Create the parameters the first time validate is called
            //
            if (m_Parameters == null)
            {
                // Caching happens only while the field is null, so later calls reuse the same
                // parameter array.
                m_Parameters = ParameterInfo;
            }

            IGPMessages message = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues,
                true, envMgr);

            IGPMessage msg = (IGPMessage)message;
            // If the standard checks report an error, derived outputs are not computed and those
            // messages are returned.
            if (msg.IsError())
                return message;

            //--------------
            // Derive any outputs, if there are any
            //-------------
            try
            {
                string szPath = "";

                // Any exception thrown while deriving outputs is swallowed, so the caller receives
                // the messages from InternalValidate.
                SharedImport.ValidateDerivedOutput(paramvalues, m_GPUtilities, envMgr, out szPath);

            }
            catch (Exception)
            {
            }
            return message;
        }
        #endregion

    }
}
