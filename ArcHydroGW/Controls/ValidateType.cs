/*
 * Lists the numeric kinds a value can be validated as: integer or float.
 */
using System.Windows.Forms;

namespace ArcHydroGW.Controls
{
public enum ValidateType { Integer, Float };
}
