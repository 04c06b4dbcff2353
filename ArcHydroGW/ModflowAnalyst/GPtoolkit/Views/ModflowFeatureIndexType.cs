namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Views
{
    /// <summary>
    /// The key that ties MODFLOW features to a MODFLOW table: IJ numbers the cells of one layer
    /// (Cell2D, Node2D), IJK the cells of all layers (Cell3D, Node3D and the package tables). The
    /// names are the key fields' names.
    /// </summary>
    public enum MODFLOW_FEATURE_INDEX_TYPE
    {
        IJ,
        IJK
    }
}
