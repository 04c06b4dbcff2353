/*
 * Holds the settings for one dataset to be imported as plain properties: a title, three lists
 * (mapping options, required entries, dataset) and four flags. Callers fill it through the setters
 * and reset part of it with ClearAll.
 */
using System;
using System.Collections;
namespace ArcHydroGW.ArcHydro.Import
{
	/// <summary>
	/// Class to store information about dataset that needs to be imported.
	/// </summary>
	internal class Ewizdialogin
	{
		private String m_title;
		private ArrayList m_mappingopts;
		private ArrayList m_required;
		private bool m_namefield;
		private bool m_options;
		private ArrayList m_dataset;
		private bool m_append;
		private bool m_reqopts;
		/// <summary>
		/// All four flags start false, while the title and the three lists start null, so callers
		/// must assign the lists before using them.
		/// </summary>
		public Ewizdialogin()
		{
			m_namefield = false;
			m_append = false;
			m_options = false;
			m_reqopts = false;
		}
		/// <summary>
		/// Resets only ReqOpts and empties Required and Dataset in place. Title, MappingOpts and
		/// the other flags keep their values. Both lists must already be assigned, or Clear is
		/// called on null.
		/// </summary>
		public void ClearAll()
		{
			m_reqopts = false;
			m_required.Clear();
			m_dataset.Clear();
		}
		public String Title
		{
			get { return m_title; }
			set { m_title = value; }
		}
		public ArrayList MappingOpts
		{
			get { return m_mappingopts; }
			set { m_mappingopts = value; }
		}
		public ArrayList Required
		{
			get { return m_required; }
			set { m_required = value; }
		}
		public bool NameField
		{
			get { return m_namefield; }
			set { m_namefield = value; }
		}
		public bool Options
		{
			get { return m_options; }
			set { m_options = value; }
		}
		public ArrayList Dataset
		{
			get { return m_dataset; }
			set { m_dataset = value; }
		}
		public bool Append
		{
			get { return m_append; }
			set { m_append = value; }
		}
		public bool ReqOpts
		{
			get { return m_reqopts; }
			set { m_reqopts = value; }
		}
	}
}
