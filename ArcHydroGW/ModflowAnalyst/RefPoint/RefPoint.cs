/*
 * Holds a reference point's location, size, bias, limit, type and object id. The comparison
 * operators order points by location alone. Copy overwrites every field from another instance.
 */
using System;

namespace ArcHydroGW.ModflowAnalyst.RefPoint
{
  class RefPoint
  {
    private double m_loc;
    private double m_size;
    private double m_bias;
    private double m_limit;
    private int m_type;
    private int m_oid;

    public RefPoint()
    {
      m_loc = 0;
      m_size = 10;
      m_bias = 1.1;
      m_limit = 20;
      m_type = 1;
      // An object id of -1 marks a point that has no assigned id.
      m_oid = -1;
    }

    /// <summary>
    /// Only Loc is compared, so two points with equal locations are neither less nor greater than
    /// each other. A null operand throws NullReferenceException.
    /// </summary>
    public static bool operator <(RefPoint a, RefPoint b) {
      return a.m_loc < b.m_loc;
    }

    public static bool operator >(RefPoint a, RefPoint b) {
      return a.m_loc > b.m_loc;
    }

    /// <summary>
    /// Copy reads the source through its properties, so passing null throws.
    /// </summary>
    public void Copy(RefPoint a)
    {
      m_loc = a.Loc;
      m_size = a.Size;
      m_bias = a.Bias;
      m_limit = a.Limit;
      m_type = a.Type;
      m_oid = a.OID;
    }

    public double Loc
    {
      get { return m_loc; }
      set { m_loc = value; }
    }
    public double Size
    {
      get { return m_size; }
      set { m_size = value; }
    }
    public double Bias
    {
      get { return m_bias; }
      set { m_bias = value; }
    }
    public double Limit
    {
      get { return m_limit; }
      set { m_limit = value; }
    }
    public int Type
    {
      get { return m_type; }
      set { m_type = value; }
    }
    public int OID
    {
      get { return m_oid; }
      set { m_oid = value; }
    }
  }
}
