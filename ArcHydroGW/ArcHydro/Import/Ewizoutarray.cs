/*
 * Holds one entry with a mapped label, a name, a time value and a date-time flag, all exposed
 * through plain get/set properties that accept any value without checks.
 */
namespace ArcHydroGW.ArcHydro.Import
{
    class Ewizoutarray
    {
        private string m_mapped;
        private string m_name;
        private double m_time;
        private bool m_usedatetime;

        public Ewizoutarray()
        {
            // A new instance starts with the label "<Not Mapped>", an empty name, time 0.0 and the
            // flag off.
            m_mapped = "<Not Mapped>";
            m_name = "";
            m_time = 0.0;
            m_usedatetime = false;
        }

        public string Mapped
        {
            get { return m_mapped; }
            set { m_mapped = value; }
        }

        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        public double Time
        {
            get { return m_time; }
            set { m_time = value; }
        }

        public bool UseDateTime
        {
            get { return m_usedatetime; }
            set { m_usedatetime = value; }
        }
    }
}
