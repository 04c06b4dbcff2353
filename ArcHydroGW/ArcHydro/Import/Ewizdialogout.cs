/*
 * Holds the output settings for one import wizard result. These are a list with one Ewizoutarray
 * entry per column, plus the target name, data type, output type, append and transient flags, text
 * options, filter and selected item. Every member is a plain get/set property with no validation,
 * so callers fill it in and read it back freely.
 */
using System;
using System.Collections;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.Framework;

namespace ArcHydroGW.ArcHydro.Import
{
	/// <summary>
	/// Summary description For Ewizdialogout.
	/// </summary>
	internal class Ewizdialogout
	{
		private ArrayList m_array;
		private string m_datatype;
		private bool m_append;
		private bool m_istransient;
		private string m_name;
		private EWizTextOpts m_textopts;
		private EFilterOptions m_filter;
		private int m_SelectedItem;
        private int m_OutputType;
        /// <summary>
        /// Creates exactly numcols column entries in order; zero or a negative count leaves the
        /// list empty. Name and DataType start as empty strings rather than null, Append starts
        /// false, OutputType starts at 0 and Filter starts as a new EFilterOptions.
        /// </summary>
        public Ewizdialogout(int numcols)
		{
			m_array = new ArrayList();
			for (int i =0;i<numcols;i++)
			{	
				Ewizoutarray a = new Ewizoutarray();
				m_array.Add(a);
			}
			m_append=false;
			m_name="";
			m_datatype="";
			m_filter = new EFilterOptions();
            m_OutputType = 0;
		}
		/// <summary>
		/// The setter swaps in a whole new list, so the entry count can then differ from the
		/// numcols given to the constructor.
		/// </summary>
		public ArrayList Array
		{
			get{return m_array;}
			set{m_array=value;}
		}
		public string DataType
		{
			get{return m_datatype;}
			set{m_datatype=value;}
		}
        public int OutputType
        {
            get { return m_OutputType; }
            set { m_OutputType = value; }
        }
		public bool Append
		{
			get{return m_append;}
			set{m_append=value;}
		}
		public bool Transient
		{
			get{return m_istransient;}
			set{m_istransient=value;}
		}
		public string Name
		{
			get{return m_name;}
			set{m_name=value;}
		}
		public EWizTextOpts TextOpts
		{
			get{return m_textopts;}
			set{m_textopts=value;}
		}
		public EFilterOptions Filter
		{
			get{return m_filter;}
			set{m_filter=value;}
		}
		public int SelectedItem
		{
			get{return m_SelectedItem;}
			set{m_SelectedItem=value;}
		}
	}
}
