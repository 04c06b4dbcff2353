// Stand-in for the DevAge drawing helpers that come with the SourceGrid grid control: the
// namespace a MODFLOW importer imports, with the border of a cell.
namespace DevAge.Drawing
{
    /// <summary>The border of a cell.</summary>
    public partial struct RectangleBorder
    {
    }
}
