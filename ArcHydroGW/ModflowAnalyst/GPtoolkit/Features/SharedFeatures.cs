/*
 * Finds where named fields sit in the tables and feature classes of a MODFLOW grid model, then
 * reads grid dimensions, row and column widths and the grid origin through those positions. Each
 * field-index method asks the ApLayers set for a layer by tag. When the layer is found, its
 * ApFields turn each field tag into the field's actual name; otherwise fixed default names are
 * used, and either name goes to FindField. The resulting indices, -1 when not found, feed
 * GetDISVarsValues, GetDELRCValues and GetBoundaryInfo, which read row values by them. Exceptions
 * are caught and dropped throughout, so callers see failure only as -1 indices, default outputs or
 * the Boolean result.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;

using ApFramework9;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures")]
    [Guid("7e214174-dc43-490c-ba0c-86709a7f20b2")]
    [ClassInterface(ClassInterfaceType.None)]
    public partial class SharedFeatures
    {
        #region Functions
        /// <summary>Get DIS Variables Field Index</summary>
        public static void GetDISVarsFieldIdx(ApLayers apLayers,
                                              ITable pDISVarsTable,
                                              out int nlay,
                                              out int nrow,
                                              out int ncol)
        {
            // Every index starts at -1, the value FindField itself returns for a missing field, so
            // a caller checks one sentinel whether the layer lookup failed, the field was absent
            // or an exception cut the method short.
            nlay = -1;
            nrow = -1;
            ncol = -1;

            // Any exception below is caught and dropped; since all three FindField calls come
            // after the three name lookups, a throw while reading a tag's name leaves all three
            // outputs at -1 rather than a mix.
            try {
                ApLayer pApLayer = null;

                // A null ApLayers set is allowed and simply routes to the default-name branch
                // below.
                if (apLayers != null) {
                    pApLayer = apLayers.GetApLayerByTagName("DISVARS");
                }

                if (pApLayer != null) {
                    // The tag is only a key; what FindField receives is the mapped field's Name,
                    // so the real column name can differ from the tag.
                    ApFields apFields = pApLayer.Fields;
                    ApField apField;

                    apField = apFields.GetApFieldByTagName("NLAY");
                    string inlay = apField.Name;
                    apField = apFields.GetApFieldByTagName("NROW");
                    string inrow = apField.Name;
                    apField = apFields.GetApFieldByTagName("NCOL");
                    string incol = apField.Name;

                    // FindField returns the column's position in the table's field collection, or
                    // -1 if no field has that name.
                    nlay = pDISVarsTable.FindField(inlay);
                    nrow = pDISVarsTable.FindField(inrow);
                    ncol = pDISVarsTable.FindField(incol);
                }
                else {
                    // Without a DISVARS layer the fields are found by these literal names instead.
                    nlay = pDISVarsTable.FindField("NLAY");
                    nrow = pDISVarsTable.FindField("NROW");
                    ncol = pDISVarsTable.FindField("NCOL");
                }
            }
            catch (Exception exc) {}
        }

        /// <summary>Get DELRC Field Index</summary>
        public static void GetDELRCFieldIdx(ApLayers apLayers,
                                            ITable pDELRCTable,
                                            out int dir,
                                            out int num,
                                            out int wid)
        {
            // Same -1 sentinel as above; these three indices are the ones GetDELRCValues takes as
            // idx_dir, idx_num and idx_wid.
            dir = -1;
            num = -1;
            wid = -1;

            try {
                ApLayer pApLayer = null;

                if (apLayers != null) {
                    pApLayer = apLayers.GetApLayerByTagName("DELRC");
                }

                if (pApLayer != null) {
                    ApFields apFields = pApLayer.Fields;
                    ApField apField;

                    apField = apFields.GetApFieldByTagName("DIRECTION");
                    string idir = apField.Name;
                    apField = apFields.GetApFieldByTagName("NUM");
                    string inum = apField.Name;
                    apField = apFields.GetApFieldByTagName("WIDTH");
                    string iwid = apField.Name;

                    // The tag-derived names are resolved only after all three lookups succeed, so
                    // a failed tag lookup leaves every output at -1.
                    dir = pDELRCTable.FindField(idir);
                    num = pDELRCTable.FindField(inum);
                    wid = pDELRCTable.FindField(iwid);
                }
                else {
                    // Fallback names used when apLayers is null or holds no DELRC layer.
                    dir = pDELRCTable.FindField("Direction");
                    num = pDELRCTable.FindField("Num");
                    wid = pDELRCTable.FindField("Width");
                }
            }
            catch (Exception exc) {}
        }

        /// <summary>Get Boundary Field Index</summary>
        public static void GetBoundaryFieldIdx(ApLayers apLayers,
                                              IFeatureClass pBoundaryFC,
                                              out int originx,
                                              out int originy,
                                              out int angle)
        {
            // These indices are found on the feature class and are the ones GetBoundaryInfo uses
            // to read the grid origin and rotation.
            originx = -1;
            originy = -1;
            angle = -1;

            try {
                ApLayer pApLayer = null;

                if (apLayers != null) {
                    pApLayer = apLayers.GetApLayerByTagName("BOUNDARY");
                }

                if (pApLayer != null) {
                    ApFields apFields = pApLayer.Fields;
                    ApField apField;

                    apField	= apFields.GetApFieldByTagName("ORIGINX")	;
                    string iox = apField.Name;
                    apField = apFields.GetApFieldByTagName("ORIGINY")	;
                    string ioy = apField.Name;
                    apField = apFields.GetApFieldByTagName("ANGLE")		;
                    string iag = apField.Name;

                    originx = pBoundaryFC.FindField(iox);
                    originy = pBoundaryFC.FindField(ioy);
                    angle = pBoundaryFC.FindField(iag);
                }
                else {
                    // Fallback names used when no BOUNDARY layer is available.
                    originx = pBoundaryFC.FindField("OriginX");
                    originy = pBoundaryFC.FindField("OriginY");
                    angle = pBoundaryFC.FindField("Angle");
                }
            }
            catch (Exception exc) {}
        }

        /// <summary>
        /// Finds the cell key (IJK) and top elevation columns of the TopElev table, by the TOPELEV
        /// layer's tagged names when that layer exists and by IJK and TopElev otherwise; both stay
        /// -1 on failure.
        /// </summary>
        public static void GetTopElevFieldIdx(ApLayers apLayers,
                                              ITable pTopElevTable,
                                              out int ijk,
                                              out int topelev)
        {
            ijk = -1;
            topelev = -1;

            try {
                ApLayer pApLayer = null;

                if (apLayers != null) {
                    pApLayer = apLayers.GetApLayerByTagName("TOPELEV");
                }
                if (pApLayer != null) {
                    ApFields apFields = pApLayer.Fields;
                    ApField apField;

                    apField = apFields.GetApFieldByTagName("IJK");
                    string iijk = apField.Name;
                    apField = apFields.GetApFieldByTagName("TOPELEV");
                    string itopele = apField.Name;

                    ijk = pTopElevTable.FindField(iijk);
                    topelev = pTopElevTable.FindField(itopele);
                }
                else {
                    ijk = pTopElevTable.FindField("IJK");
                    topelev = pTopElevTable.FindField("TopElev");
                }

            }
            catch (Exception exc) {}
        }

        /// <summary>
        /// Finds the IJK, bottom elevation and BotmElevCBD columns of the BotmElev table through
        /// the BOTMELEV layer's tags when available; the BOTMELEVCBD tag is read last, so a throw
        /// there still leaves all three at -1.
        /// </summary>
        public static void GetBotmElevFieldIdx(ApLayers apLayers,
                                              ITable pBotmElevTable,
                                              out int ijk,
                                              out int botmelev,
                                              out int botmelevcbd)
        {
            ijk = -1;
            botmelev = -1;
            botmelevcbd = -1;

            try {
                ApLayer pApLayer = null;

                if (apLayers != null) {
                    pApLayer = apLayers.GetApLayerByTagName("BOTMELEV");
                }

                if (pApLayer != null) {
                    ApFields apFields = pApLayer.Fields;
                    ApField apField;

                    apField = apFields.GetApFieldByTagName("IJK");
                    string iijk = apField.Name;
                    apField = apFields.GetApFieldByTagName("BOTMELEV");
                    string ibotmelev = apField.Name;
                    apField = apFields.GetApFieldByTagName("BOTMELEVCBD");
                    string ibotmelevcbd = apField.Name;

                    ijk = pBotmElevTable.FindField(iijk);
                    botmelev = pBotmElevTable.FindField(ibotmelev);
                    botmelevcbd = pBotmElevTable.FindField(ibotmelevcbd);
                }
                else {
                    ijk = pBotmElevTable.FindField("IJK");
                    botmelev = pBotmElevTable.FindField("BotmElev");
                    botmelevcbd = pBotmElevTable.FindField("BotmElevCBD");
                }
            }
            catch (Exception exc) {}
        }

        /// <summary>
        /// Finds the five per-layer columns of the DISLayers table, namely layer number, LAYCBD and
        /// three AM_ columns, resolved through the DISLAYERS layer's tags or through fixed names.
        /// </summary>
        public static void GetDISLayersFieldIdx(ApLayers apLayers,
                                                ITable pDISLayersTable,
                                                out int layer,
                                                out int laycbd,
                                                out int am_topeelv,
                                                out int am_botmelev,
                                                out int am_botmelevcbd)
        {
            layer = -1;
            laycbd = -1;
            am_topeelv = -1;
            am_botmelev = -1;
            am_botmelevcbd = -1;

            try {
                ApLayer pApLayer = null;

                if (apLayers != null) {
                    pApLayer = apLayers.GetApLayerByTagName("DISLAYERS");
                }

                if (pApLayer != null) {
                    ApFields apFields = pApLayer.Fields;
                    ApField apField;

                    apField = apFields.GetApFieldByTagName("LAYER");
                    string ilayer = apField.Name;
                    apField = apFields.GetApFieldByTagName("LAYCBD");
                    string ilaycbd = apField.Name;
                    apField = apFields.GetApFieldByTagName("AM_TOPELEV");
                    string iam_topelev = apField.Name;
                    apField = apFields.GetApFieldByTagName("AM_BOTMELEV");
                    string iam_botmelev = apField.Name;
                    apField = apFields.GetApFieldByTagName("AM_BOTMELEVCBD");
                    string iam_botmelevcbd = apField.Name;

                    // Five separate FindField calls; a field missing from the table gives -1 for
                    // that one output only, while the others are still found.
                    layer = pDISLayersTable.FindField(ilayer);
                    laycbd = pDISLayersTable.FindField(ilaycbd);
                    am_topeelv = pDISLayersTable.FindField(iam_topelev);
                    am_botmelev = pDISLayersTable.FindField(iam_botmelev);
                    am_botmelevcbd = pDISLayersTable.FindField(iam_botmelevcbd);
                }
                else {
                    // Fallback names for a table with no DISLAYERS layer.
                    layer = pDISLayersTable.FindField("Layer");
                    laycbd = pDISLayersTable.FindField("LAYCBD");
                    am_topeelv = pDISLayersTable.FindField("AM_TopElev");
                    am_botmelev = pDISLayersTable.FindField("AM_BotmElev");
                    am_botmelevcbd = pDISLayersTable.FindField("AM_BotmElevCBD");
                }

            }
            catch (Exception exc) {}
        }

        /// <summary>
        /// Finds the IJK, IBOUND and STRT columns of the Basic table through the BASIC layer's
        /// tags, or by those same names when no such layer is found.
        /// </summary>
        public static void GetBasicFieldIdx(ApLayers apLayers,
                                            ITable pBasicTable,
                                            out int ijk,
                                            out int ibound,
                                            out int strt)
        {
            ijk = -1;
            ibound = -1;
            strt = -1;

            try {
                ApLayer pApLayer = null;

                if (apLayers != null) {
                    pApLayer = apLayers.GetApLayerByTagName("BASIC");
                }

                if (pApLayer != null) {
                    ApFields apFields = pApLayer.Fields;
                    ApField apField;

                    apField = apFields.GetApFieldByTagName("IJK");
                    string iijk = apField.Name;
                    apField = apFields.GetApFieldByTagName("IBOUND");
                    string iibound = apField.Name;
                    apField = apFields.GetApFieldByTagName("STRT");
                    string istrt = apField.Name;
                    
                    ijk = pBasicTable.FindField(iijk);
                    ibound = pBasicTable.FindField(iibound);
                    strt = pBasicTable.FindField(istrt);
                }
                else {
                    // Here the fallback names equal the tags, so only a layer whose tags map to
                    // other names changes the result.
                    ijk = pBasicTable.FindField("IJK");
                    ibound = pBasicTable.FindField("IBOUND");
                    strt = pBasicTable.FindField("STRT");
                }
            }
            catch (Exception exc) {}
        }

        /// <summary>
        /// Finds the layer number and the AM_IBOUND and AM_STRT columns of the BasicArrayMult
        /// table, through the BASICARRAYMULT layer's tags or through fixed names, with -1 for any
        /// not found.
        /// </summary>
        public static void GetBasicArrayMultFieldIdx(ApLayers apLayers,
                                                     ITable pBasicArrayMultTable,
                                                     out int layer,
                                                     out int am_ibound,
                                                     out int am_strt)
        {
            layer =  -1;
            am_ibound = -1;
            am_strt = -1;

            try {
                ApLayer pApLayer = null;

                if (apLayers != null) {
                    pApLayer = apLayers.GetApLayerByTagName("BASICARRAYMULT");
                }

                if (pApLayer != null) {
                    ApFields apFields = pApLayer.Fields;
                    ApField apField;

                    apField = apFields.GetApFieldByTagName("LAYER");
                    string ilayer = apField.Name;
                    apField = apFields.GetApFieldByTagName("AM_IBOUND");
                    string iam_ibound = apField.Name;
                    apField = apFields.GetApFieldByTagName("AM_STRT");
                    string iam_strt = apField.Name;


                    layer = pBasicArrayMultTable.FindField(ilayer);
                    am_ibound = pBasicArrayMultTable.FindField(iam_ibound);
                    am_strt = pBasicArrayMultTable.FindField(iam_strt);
                }
                else {
                    layer = pBasicArrayMultTable.FindField("Layer");
                    am_ibound = pBasicArrayMultTable.FindField("AM_IBOUND");
                    am_strt = pBasicArrayMultTable.FindField("AM_STRT");
                }

            }
            catch (Exception exc) {}
        }

        /// <summary>
        /// Time fields of the DISVars table: the time unit (ITMUNI), the unit of years
        /// (YEARTIMEUNITS, a field the table may lack) and the reference time (REFTIME).
        /// </summary>
        public static void GetDISVarsFieldIdx3(ApLayers apLayers, ITable pDISVarsTable,
            out int itmuni, out int yeartimeunits, out int reftime)
        {
            // GetTaggedFieldIdx's array is read in the order the tags are passed, so idx[0]
            // through idx[2] line up with ITMUNI, YEARTIMEUNITS and REFTIME; reordering the tags
            // means reordering these assignments too.
            int[] idx = GetTaggedFieldIdx(apLayers, "DISVARS", pDISVarsTable, "ITMUNI", "YEARTIMEUNITS", "REFTIME");
            itmuni = idx[0]; yeartimeunits = idx[1]; reftime = idx[2];
        }

        /// <summary>
        /// Fields of the OutputTime table: stress period (SPNUM), time step (TSNUM), whether the
        /// last output is ignored (IGNORELASTOUTPUT, a field the table may lack), the time from
        /// the start of the run (TOTALTIME), the time within the stress period (PERIODTIME) and
        /// the absolute time (ABSOLUTETIME).
        /// </summary>
        public static void GetOutputTimeFieldIdx(ApLayers apLayers, ITable pOutputTimeTable,
            out int spnum, out int tsnum, out int ignorelastoutput, out int totaltime,
            out int periodtime, out int absolutetime)
        {
            // Six tags give six indices that are unpacked in the same order, so, for example,
            // idx[2] is the IGNORELASTOUTPUT position and idx[5] the ABSOLUTETIME one.
            int[] idx = GetTaggedFieldIdx(apLayers, "OUTPUTTIME", pOutputTimeTable, "SPNUM", "TSNUM", "IGNORELASTOUTPUT", "TOTALTIME", "PERIODTIME", "ABSOLUTETIME");
            spnum = idx[0]; tsnum = idx[1]; ignorelastoutput = idx[2]; totaltime = idx[3];
            periodtime = idx[4]; absolutetime = idx[5];
        }

        /// <summary>
        /// Fields of the Cell2D feature class: its object ID field and the cell number (IJ).
        /// </summary>
        public static void GetCell2DFieldIdx(ApLayers apLayers, IFeatureClass pCell2DFC,
            out int objectid, out int ij)
        {
            // The object ID field is found by the feature class's own OIDFieldName rather than
            // through a tag, so it does not depend on the CELL2D layer.
            objectid = pCell2DFC.FindField(pCell2DFC.OIDFieldName);
            // Only one tag is passed, so only element 0 of the returned array is read.
            ij = GetTaggedFieldIdx(apLayers, "CELL2D", pCell2DFC, "IJ")[0];
        }

        /// <summary>
        /// Fields of the CellIndex table: row (I), column (J), layer (K), the cell number within
        /// a layer (IJ) and within the grid (IJK).
        /// </summary>
        public static void GetCellIndexFieldIdx(ApLayers apLayers, ITable pCellIndexTable,
            out int i, out int j, out int k, out int ij, out int ijk)
        {
            // Five tags in I, J, K, IJ, IJK order; the indices are unpacked in exactly that order.
            int[] idx = GetTaggedFieldIdx(apLayers, "CELLINDEX", pCellIndexTable, "I", "J", "K", "IJ", "IJK");
            i = idx[0]; j = idx[1]; k = idx[2]; ij = idx[3]; ijk = idx[4];
        }

        /// <summary> Get Nums of Rows Columns and layers from a table </summary>
        public static Boolean GetDISVarsValues(ITable pDISVarsTable,
                                               int idx_lay,
                                               int idx_row,
                                               int idx_col,
                                               out int numlay,
                                               out int numrow,
                                               out int numcol)
        {
            // False until a row is read in full; numlay, numrow and numcol stay -1 for an empty
            // table.
            Boolean rr = false;
            numlay = numrow = numcol = -1;

            IRow pRow = null;
            ICursor pCursor = null;
            try {
                // A recycling cursor reuses one row object, which works here because each row's
                // values are copied out before NextRow is called again.
                pCursor = pDISVarsTable.Search(null,true);
                pRow = pCursor.NextRow();
                // Every row overwrites the three outputs, so with more than one row the values of
                // the last row returned are the ones kept.
                while (pRow != null) {
                    // The (int) casts unbox the stored values and throw if a value is not an
                    // Int32; the catch then ends the loop with rr as it stood.
                    numlay = (int)pRow.get_Value(idx_lay);
                    numrow = (int)pRow.get_Value(idx_row);
                    numcol = (int)pRow.get_Value(idx_col);
                    rr  = true;
                    pRow = pCursor.NextRow();
                }
            }
            catch (Exception exc) {}
            // True means at least one row was read in full before any exception; it does not prove
            // later rows were.
            return (rr);
        }

        /// <summary>
        /// Reads the DELRC table into row and column width arrays; each table row holds a direction
        /// letter, a 1-based number and a width, and writes that width into one array slot.
        /// </summary>
        public static Boolean GetDELRCValues(ITable pDELRCTable,
                                              int idx_dir,
                                              int idx_num,
                                              int idx_wid,
                                              int nrows,
                                              int ncols,
                                              out double[] r_width,
                                              out double[] c_width)
        {
            // The result starts true and is cleared only if the table cannot be searched, so the
            // caller cannot tell an empty table from a full one. Widths that no row supplies stay 0.0.
            Boolean rr = true;
            // Negative counts are clamped to 0 so the arrays can be allocated; with 0, every table
            // row fails the range checks below and is ignored.
            if (ncols < 0) ncols = 0;
            if (nrows < 0) nrows = 0;
            // r_width gets ncols slots and c_width gets nrows slots, and the range checks below
            // use the same pairing, so an index never exceeds its array.
            r_width = new double[ncols];
            c_width = new double[nrows];

            try {
                ICursor pCursor = pDELRCTable.Search(null, true);
                IRow pRow = pCursor.NextRow();
                while (pRow != null) {
                    try {
                        // The casts throw if a field is null or of another type; the inner catch
                        // skips just that row and the loop goes on to the next.
                        string dir = (string)pRow.get_Value(idx_dir);
                        int num = (int)pRow.get_Value(idx_num);
                        double wid = (double)pRow.get_Value(idx_wid);

                        // Direction is matched as a single letter, C or R, in either case; any
                        // other value, including longer words, writes nothing.
                        if ((dir == "C") || (dir == "c")) {
                            // Num is 1-based: with nrows = 3, Num 3 writes c_width[2], while Num 0
                            // or 4 fails the check and is dropped; a repeated Num keeps the width
                            // of the last such row.
                            if ((num - 1) < nrows && num >= 1) c_width[num - 1] = wid;
                        }
                        else if ((dir == "R") || (dir == "r")){
                            if ((num - 1) < ncols && num >= 1) r_width[num - 1] = wid;
                        }
                    }
                    catch (Exception exd) { }

                    // Only a failure outside a single row's reads, such as in Search or NextRow,
                    // reaches the outer catch and makes the result false.
                    pRow = pCursor.NextRow();
                }

            }
            catch (Exception exc) { rr = false; }
            // Widths stored before an outer failure stay in the arrays even when false is
            // returned.
            return (rr);
        }

        /// <summary>
        /// Reads the origin X, Y and rotation angle from the Boundary feature class by the indices
        /// from GetBoundaryFieldIdx; returns false with all three at 0 when the class is null, has
        /// no features or its first feature cannot be read.
        /// </summary>
        public static Boolean GetBoundaryInfo(IFeatureClass pBFC,
                                              int idx_x,
                                              int idx_y,
                                              int idx_angle,
                                              out double x,
                                              out double y,
                                              out double angle)
        {
            Boolean rr = false;
            x = y = angle = 0;
            
            IFeature pFeature = null;
            IFeatureCursor pFCursor = null;
            try {
                // The null check sits inside the try, and returning here skips the search with the
                // outputs still 0.
                if (pBFC == null) return rr;
                // A non-recycling cursor gives a separate feature object for each NextFeature
                // call.
                pFCursor = pBFC.Search(null, false);
                pFeature = pFCursor.NextFeature();
                // As in GetDISVarsValues, every feature overwrites the outputs, so the last
                // feature returned supplies them.
                while (pFeature != null) {
                    // The values are unboxed as double; a field of another type throws, the catch
                    // ends the loop and rr keeps whatever an earlier feature set.
                    x = (double)pFeature.get_Value(idx_x);
                    y = (double)pFeature.get_Value(idx_y);
                    angle = (double)pFeature.get_Value(idx_angle);
                    rr = true;
                    pFeature = pFCursor.NextFeature();
                }
            }
            catch (Exception exc) {}
            return (rr);
        }
        #endregion
    }
}
