using System;
using System.IO;
using System.Windows.Forms;
using System.Collections;

namespace ArcHydroGW.ArcHydro.Import
{
    /// <summary>
    /// Definition of ETextImportWizard class that is used to coordinate 
    /// the passing of information to and from the wizard.
    /// </summary>
    class ETextImportWizard
    {
        private EWizTextOpts m_textopts;
        private string m_filename;
        private bool m_optionsbutton;
        private int m_wizimporttype;
        private System.Collections.ArrayList m_input; 
        private Ewizdialogout m_output;
        private Ewizopts m_wizopts;
        private Forms.FormTextImport2 m_p2;
        private ESRI.ArcGIS.Framework.IApplication m_application;
		private bool m_AssignHydroID;

        /// <summary>
        /// ETextImportWizard constructor
        /// </summary>
        /// <param name="filename">filename to be imported</param>
        /// <param name="optionsbutton">if an options (details) button exists</param>
        /// <param name="wizimporttype">type of input into wizard</param>
        /// <param name="input">array of accepted import explanations</param>
        /// <param name="output">import column line/delimiter information</param>
        /// <param name="wizopts">wizard border spacing information</param>
        /// <param name="p2">text import 2nd wizard page</param>
        /// <param name="a_application">IApplication object</param>
        public ETextImportWizard(
			string filename, bool optionsbutton, int wizimporttype, 
			System.Collections.ArrayList input, 
			ref Ewizdialogout output, ref Ewizopts wizopts, 
			ref Forms.FormTextImport2 p2, 
			ESRI.ArcGIS.Framework.IApplication a_application)
		{
			m_filename = filename;
			m_optionsbutton = optionsbutton;
			m_wizimporttype = wizimporttype;
			m_input = input;
			m_output = output;
			m_wizopts = wizopts;
			m_p2 = p2;
			m_application = a_application;
			m_AssignHydroID = false;
        }

        /// <summary>
        /// ETextImportWizard destructor
        /// </summary>
        ~ETextImportWizard()
        {
            if (m_application != null)
                m_application = null;
        }

        /// <summary>
        /// Public method that runs the import text wizard
        /// </summary>
        /// <returns></returns>
        public int RunWizard()
		{
            System.IO.FileStream stream;
			EWizTextOpts theTextOpts;           
			string pszDelimFlags;
            string sFilename;
            textimportwizargs wizards_args;
            int iRetValue = 0;
            string psreadmessage;
            string psreadmessage1;

            try
            {
                stream = new FileStream(m_filename, FileMode.Open, FileAccess.Read);
            }
            catch (Exception ex)
            {
                psreadmessage = "The process cannot access the file ";
                psreadmessage1 = "because it is being used by another process";
                // Only a file-in-use failure is reported to the user; every other open failure
                // returns 0 without a message.
                if (ex.Message.Contains(psreadmessage) && ex.Message.Contains(psreadmessage1))
                {
                    MessageBox.Show(psreadmessage + psreadmessage1, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                return 0;
            }

            if (stream == null)
            {
                MessageBox.Show("Unable to read the file", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return 0;
            }

			wizards_args = new textimportwizargs();

			//allocate memory for our textopts class. 
			theTextOpts = new EWizTextOpts();

			//Set the delimiter type to line.  When the options
			//dialog box is created, it adds the other delimiter types.
			theTextOpts.delimtype = EWizTextOpts_delimtype.olLine_ot;

			//Right now, this method get called only once.
			//We may add this later.
			theTextOpts.numlines = 0;

			//Set defaults for line/delim if stream is complicated.
			theTextOpts.delimflags = EWizTextOpts_delimflags.DELIMFLAGS_CRLF;
			theTextOpts.delimflags |= EWizTextOpts_delimflags.DELIMFLAGS_WHITESPACE;

			//determine if we are a csv file based on the 
			//filename extension
			sFilename = Utilities.StringHelper.StripAllButExtension(m_filename);
			// The extension test ignores case, so both "DATA.CSV" and "data.csv" add the CSV flag.
			sFilename = sFilename.ToLower();

			//append a flag to denote we are a csv file.
			if (sFilename == "csv")
			    theTextOpts.delimflags |= EWizTextOpts_delimflags.DELIMFLAGS_CSVFILE;

			//Get the number of lines in the file.  This will aid the 
			//[at a later date] progress bar.
			theTextOpts.NumLinesInFile(ref stream, m_filename, ref theTextOpts.numlines);
			theTextOpts.currline = 0;

			// An empty file stops the wizard before delimiter detection, and the stream is closed
			// on this path.
			if (theTextOpts.numlines == 0) 
			{
				string message = "No lines detected in file.  Aborting.";
                MessageBox.Show(message, "File Import Wizard", 
					MessageBoxButtons.OK, MessageBoxIcon.Warning);	
				stream.Close();
			    return 0;
			}

			// The full path is kept here before m_filename is reduced to its bare name, which is
			// what the wizard pages and arguments receive.
			pszDelimFlags = m_filename;  //set a copy of where to store the delim results

			//get just the char*!
			m_filename = Utilities.StringHelper.StripPathFromFilename(m_filename);
			m_filename = Utilities.StringHelper.StripExtensionFromFilename(m_filename);

			//this calls read to estimate delimiter types into pszDelimFlags
			if (theTextOpts.NumberOfImportColumns(ref stream) == 0) 
			{
				MessageBox.Show("Unable to import data", "File Import Wizard", MessageBoxButtons.OK, 
					MessageBoxIcon.Error);
				stream.Close();
				return 0;
			}

			//assign output parameters
			m_textopts = theTextOpts;
			// Page 2 gets the same stream before page 1 runs, and the stream stays open until the
			// dialog closes.
			m_p2.SetInput(m_input);
			m_p2.SetFile(m_filename, pszDelimFlags, ref stream);

			//assign wizard arguments
			wizards_args.OptionsButton = m_optionsbutton;
			wizards_args.WizImportType = m_wizimporttype;
			wizards_args.Input = m_input;
			wizards_args.Filename = m_filename;
			wizards_args.Wizard = true;
			wizards_args.Output = m_output;
			wizards_args.WizOpts = m_wizopts;
			wizards_args.Page2 = m_p2; //but don't assign theResult to p2

			//now we need to get user input for various options. We will do this with
			//a dialog box.
			Forms.FormTextImport1 d1 = new Forms.FormTextImport1(m_application);
			d1.SetData(ref stream, pszDelimFlags, ref theTextOpts, ref wizards_args);
			// Output and the HydroID choice are updated only on OK; otherwise GetOutputAndWizOpts
			// returns the values passed to the constructor and the method returns 0.
			if (d1.ShowDialog() == DialogResult.OK) 
			{
				d1.GetTextOptsAndArgs(ref theTextOpts, ref wizards_args);
				m_output = wizards_args.Output;
				m_output.TextOpts = theTextOpts;
				m_AssignHydroID = d1.AssignHydroID;
				iRetValue = 1;
			}

			if (stream != null)
			{
				stream.Dispose();
				stream.Close();
			}

			return iRetValue;
		}

        /// <summary>
        /// Public method to get wizard output
        /// </summary>
        /// <param name="a_output">wizard output object</param>
        /// <param name="a_wizopts">wizard border spacing information</param>
        /// <param name="a_assignhydroid">whether HydroIDs should be assigned</param>
		public void GetOutputAndWizOpts(ref Ewizdialogout a_output, ref Ewizopts a_wizopts, ref bool a_assignhydroid)
		{
			// The values returned reflect the most recent RunWizard that ended with OK.
			a_output = m_output;
			a_wizopts = m_wizopts;
			a_assignhydroid = m_AssignHydroID;
		}

    }
}
