/*
 * Holds the settings shared between the steps of a text import wizard: an options flag, an import
 * type code, an input list, a file name, a wizard flag, output and option values, and the second
 * page form. It has no logic of its own. Every property reads and writes its backing field
 * directly, so all callers holding one instance see each other's changes.
 */
using System.Collections;
using ESRI.ArcGIS.esriSystem;
using ArcHydroGW.ArcHydro.TimeSeries;
using ArcHydroGW.ArcHydro.Forms;
using System.Windows.Forms;

namespace ArcHydroGW.ArcHydro.Import
{
	internal class textimportwizargs
	{
        #region Private Properties
        private bool m_optionsbutton;
        private int m_wizimporttype;
        private ArrayList m_input;
        private string m_filename;
        private bool m_wizard;
        private Ewizdialogout m_output;
        private Ewizopts m_wizopts;
        private FormTextImport2 m_p2; 
        #endregion

        #region Constructor
        /// <summary>
        /// Sets only the two flags, the type code and the file name. Input, Output, WizOpts and
        /// Page2 keep their default values, so Input and Page2 are null until a caller assigns
        /// them.
        /// </summary>
        public textimportwizargs()
		{
            m_optionsbutton = false;
            m_wizimporttype = 0;
            // Filename starts as an empty string rather than null, so reading its Length right
            // after construction does not throw.
            m_filename = "";
            m_wizard = false;
        }

        #endregion

        #region Properties
        public bool OptionsButton
        {
            get { return this.m_optionsbutton; }
            set { this.m_optionsbutton = value; }
        }
        public int WizImportType
        {
            get { return m_wizimporttype; }
            set { m_wizimporttype = value; }
        }
        public ArrayList Input
        {
            get { return m_input; }
            set { m_input = value; }
        }
        public string Filename
        {
            get { return m_filename; }
            set { m_filename = value; }
        }
        public bool Wizard
        {
            get { return m_wizard; }
            set { m_wizard = value; }
        }
        public Ewizdialogout Output
        {
            get { return m_output; }
            set { m_output = value; }
        }
        public Ewizopts WizOpts
        {
            get { return m_wizopts; }
            set { m_wizopts = value; }
        }
        public FormTextImport2 Page2
        {
            get { return m_p2; }
            set { m_p2 = value; }
        }


        #endregion
    }
}
