/*
 * Builds a rotated, structured grid of polygon cells for a layered model inside an existing
 * polygon feature class, as an ArcGIS geoprocessing function. ParameterInfo declares eleven
 * parameters. Validate caches that list in m_Parameters, fills the count-field drop-downs, clamps
 * the grid origin to the spatial reference domain and publishes a schema with the cell fields
 * added on the derived output. Execute re-validates against the cached list, reads the grid counts
 * from the DISVars table and the per-row and per-column widths from the DELRC table, and adds
 * integer I, J, K, CellID and Active fields to the input if they are absent. It then inserts one
 * polygon per row, column and layer through a buffered insert cursor, writing each cell's indices
 * and sequential number.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.Geometry;



namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{
    /// <summary>
    /// The Guid and ProgId are the COM identity the geoprocessing framework uses to create this
    /// function; ClassInterfaceType.None exposes only the interfaces the class implements, here
    /// IGPFunction.
    /// </summary>
    [Guid("4ec1f482-853a-478c-90e2-c2f0013dad14")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.BuildCell2DFunction")]
    public class BuildCell2DFunction_OLD :  IGPFunction
    {
        /// <summary>
        /// Parameter definitions built by ParameterInfo, cached on the first Validate call and
        /// passed by Execute to InternalValidate; it stays null until Validate has run once.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Shared geoprocessing helper used to unpack, open, decode and pack parameter values and
        /// to run the framework's generic parameter validation.
        /// </summary>
        private IGPUtilities m_GPUtilities;
        /// <summary>
        /// Returned by Name and used by FullName as the key passed to the function factory.
        /// </summary>
        private string m_ToolName = "BuildCell2D";
        /// <summary>
        /// Returned by MetadataFile.
        /// </summary>
        private string m_metadatafile = "BuildCell2D.xml";

        /// <summary>
        /// Creates the helper once so that Validate and Execute reuse the same instance.
        /// </summary>
        public BuildCell2DFunction_OLD()
        {
            m_GPUtilities = new GPUtilitiesClass();
        }

        #region IGPFunction Members

        /// <summary>
        /// Returning null leaves the tool with the framework's standard parameter dialog.
        /// </summary>
        public UID DialogCLSID
        {
            get { 
                // No Graphical Interface
                return null; 
            }
        }

        public string DisplayName
        {
            get { return "Build Cell2D Features (OLD)"; }
        }

        /// <summary>
        /// Runs the tool in one pass: it validates, unpacks parameters 0 to 9 in order, changes the
        /// input schema, reads both tables and writes the grid. Every failure adds an error with
        /// code 2 and returns before any feature is inserted, except failures in the insert block,
        /// which stop partway through the grid.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // Get the invalid messages for empty parameters
            IGPMessages parameterMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            // The messages object returned by InternalValidate is cast to IGPMessage so that
            // IsError reports whether validation of the empty or invalid parameters produced an
            // error.
            IGPMessage inMsg = (IGPMessage)parameterMessages;
            // Only an error-free validation lets the tool run; otherwise Execute returns without
            // adding any message of its own.
            if (!inMsg.IsError())
            {
                //***********************************************************************************
                // Declare Function variables 
                //  IGPValue variables for input parameters
                IGPParameter igp_param;
                IGPValue igp_cell2dIn;
                IGPValue igp_disvarsTable;
                IGPValue igp_delrcTable;
                IGPValue igp_topelevTable;

                //  Interface variables for input values
                IFeatureClass ifc_cell2dIn;
                string msgRet;
                IQueryFilter iqf_temp;
                ITable it_disvarsTable;
                string disvarsRows;
                string disvarsCols;
                string disvarsLayers;
                ITable it_delrcTable;
                ITable it_topelevTable;
                IGeoDataset ige_temp;
                IDataset id_temp;
                ISpatialReference isp_temp;

                // Domain Values
                double origin_x;
                double origin_y;
                double altstartAngle;
                double dblSRxmin;
                double dblSRxmax;
                double dblSRymin;
                double dblSRymax;

                // Tool Variables
                int int_Ncols;
                int int_Nrows;
                int int_Nlayers;
                double[] dbl_RowWidths;
                double[] dbl_ColWidths;
                //***********************************************************************************

                //***********************************************************************************
                // Unpack the input Parameters
                //I/O Parameters
                igp_param = (IGPParameter)paramvalues.get_Element(0);
                // Parameter 0 is the Cell2D feature layer. It is both the source of the spatial
                // reference and the target that receives the new fields and cell features.
                igp_cell2dIn = m_GPUtilities.UnpackGPValue(igp_param);

                //attempt to open the cell2d parameter
                m_GPUtilities.DecodeFeatureLayer(igp_cell2dIn, out ifc_cell2dIn, out iqf_temp);
                // A null feature class after decoding means the layer could not be resolved, so
                // the tool stops before any schema change.
                if (ifc_cell2dIn == null)
                {
                    message.AddError(2, "Could not open input Cell2D dataset.");
                    return;
                }

                igp_param = (IGPParameter)paramvalues.get_Element(1);
                igp_disvarsTable = m_GPUtilities.UnpackGPValue(igp_param);
                // OpenDataset returns an IDataset that is cast to ITable; a dataset that cannot be
                // opened leaves the table null and triggers the error below.
                id_temp = m_GPUtilities.OpenDataset(igp_disvarsTable);
                it_disvarsTable = (ITable)id_temp;
                if (it_disvarsTable == null)
                {
                    message.AddError(2, "Could not open input DISVars table.");
                    return;
                }

                igp_param = (IGPParameter)paramvalues.get_Element(2);
                // Parameters 2 to 4 hold field names as text. Each name is only checked for
                // existence here; the column index is looked up again later with FindField on the
                // opened table.
                msgRet = igp_param.Value.GetAsText();
                disvarsRows = msgRet;

                // FindField is given the table's GP value, not the ITable, so the check runs
                // against the field list the framework reports for the parameter.
                IField ifi = m_GPUtilities.FindField(igp_disvarsTable, msgRet);
                if (ifi == null)
                {
                    message.AddError(2, "Could not open input Rows field.");
                    return;
                }

                igp_param = (IGPParameter)paramvalues.get_Element(3);
                msgRet = igp_param.Value.GetAsText();
                disvarsCols = msgRet;

                ifi = m_GPUtilities.FindField(igp_disvarsTable, msgRet);
                if (ifi == null)
                {
                    message.AddError(2, "Could not open input Columns field.");
                    return;
                }

                igp_param = (IGPParameter)paramvalues.get_Element(4);
                msgRet = igp_param.Value.GetAsText();
                disvarsLayers = msgRet;

                ifi = m_GPUtilities.FindField(igp_disvarsTable, msgRet);
                if (ifi == null)
                {
                    message.AddError(2, "Could not open input Layers field.");
                    return;
                }

                igp_param = (IGPParameter)paramvalues.get_Element(5);
                igp_delrcTable = m_GPUtilities.UnpackGPValue(igp_param);
                id_temp = m_GPUtilities.OpenDataset(igp_delrcTable);
                it_delrcTable = (ITable)id_temp;
                if (it_delrcTable == null)
                {
                    message.AddError(2, "Could not open input DELRC table.");
                    return;
                }

                igp_param = (IGPParameter)paramvalues.get_Element(6);
                igp_topelevTable = m_GPUtilities.UnpackGPValue(igp_param);
                // The top elevation table is optional. It is opened only when a value was given,
                // and the error below fires only when a given table could not be opened.
                id_temp = igp_topelevTable.IsEmpty() ? null : m_GPUtilities.OpenDataset(igp_topelevTable);
                it_topelevTable = (ITable)id_temp;
                if (it_topelevTable == null && !igp_topelevTable.IsEmpty())
                {
                    message.AddError(2, "Could not open input DELRC table.");
                    return;
                }

                // The spatial reference domain of the input feature class supplies the default
                // origin. For example, an x domain from 0 to 1000 gives a default origin_x of 500.
                ige_temp = ifc_cell2dIn as IGeoDataset;
                isp_temp = ige_temp.SpatialReference;
                isp_temp.GetDomain(out dblSRxmin, out dblSRxmax, out dblSRymin, out dblSRymax);

                igp_param = (IGPParameter)paramvalues.get_Element(7);
                msgRet = igp_param.Value.GetAsText();
                if (msgRet.Length > 0)
                {
                    origin_x = System.Convert.ToDouble(msgRet);
                }
                else
                {
                    origin_x = ((dblSRxmax - dblSRxmin) / 2 + dblSRxmin);     
                }

                igp_param = (IGPParameter)paramvalues.get_Element(8);
                msgRet = igp_param.Value.GetAsText();
                if (msgRet.Length > 0)
                {
                    origin_y = System.Convert.ToDouble(msgRet);
                }
                else
                {
                    origin_y = ((dblSRymax - dblSRymin) / 2 + dblSRymin);  
                }

                igp_param = (IGPParameter)paramvalues.get_Element(9);
                msgRet = igp_param.Value.GetAsText();
                if (msgRet.Length > 0)
                {
                    // The grid angle is in degrees. A blank value means an unrotated grid whose
                    // rows advance along +X and whose columns advance along +Y.
                    altstartAngle = System.Convert.ToDouble(msgRet);
                }
                else
                {
                    altstartAngle = 0;
                }

                //***********************************************************************************
                // Add the required fields to the output Cell2d feature class
                IFieldEdit m_Field;
                // The cell fields are added to the input feature class itself. This happens before
                // CreateFeatureBuffer and before the FindField lookups further down, so that the
                // buffer has slots for the new fields and their indices are not -1.
                if (ifc_cell2dIn.FindField("I") == -1)
                {
                    m_Field = new FieldClass();
                    m_Field.Name = "I";
                    m_Field.AliasName = "I";
                    m_Field.Type = esriFieldType.esriFieldTypeInteger;
                    ifc_cell2dIn.AddField((IField)m_Field);
                }
                if (ifc_cell2dIn.FindField("J") == -1)
                {
                    m_Field = new FieldClass();
                    m_Field.Name = "J";
                    m_Field.AliasName = "J";
                    m_Field.Type = esriFieldType.esriFieldTypeInteger;
                    ifc_cell2dIn.AddField((IField)m_Field);
                }
                if (ifc_cell2dIn.FindField("K") == -1)
                {
                    m_Field = new FieldClass();
                    m_Field.Name = "K";
                    m_Field.AliasName = "K";
                    m_Field.Type = esriFieldType.esriFieldTypeInteger;
                    ifc_cell2dIn.AddField((IField)m_Field);
                }
                if (ifc_cell2dIn.FindField("CellID") == -1)
                {
                    m_Field = new FieldClass();
                    m_Field.Name = "CellID";
                    m_Field.AliasName = "CellID";
                    m_Field.Type = esriFieldType.esriFieldTypeInteger;
                    ifc_cell2dIn.AddField((IField)m_Field);
                }
                if (ifc_cell2dIn.FindField("Active") == -1)
                {
                    m_Field = new FieldClass();
                    m_Field.Name = "Active";
                    m_Field.AliasName = "Active";
                    m_Field.Type = esriFieldType.esriFieldTypeInteger;
                    ifc_cell2dIn.AddField((IField)m_Field);
                }
                //***********************************************************************************

                //***********************************************************************************
                //Extract Ncol, Nrow, Nlayer from DISVARS Table
                int_Ncols = -1;
                int_Nrows = -1;
                int_Nlayers = -1;

                // These are the column indices of the three count fields in the opened table; a
                // missing field stops the tool before any geometry is built.
                int colRows = it_disvarsTable.FindField(disvarsRows);
                int colCols = it_disvarsTable.FindField(disvarsCols);
                int colLayers = it_disvarsTable.FindField(disvarsLayers);
                if ((colRows == -1) || (colCols == -1) || (colLayers == -1))
                {
                    message.AddError(2, "Could not open input Rows, Columns or Layers field.");
                    return;
                }

                ICursor ic_cursor;
                IRow ir_temp;
                // A null filter selects every row, and the recycling cursor reuses one row object.
                // Each row overwrites all three counts, so with several rows the values of the
                // last row read are used.
                ic_cursor = it_disvarsTable.Search(null, true);
                ir_temp = ic_cursor.NextRow();
                while (ir_temp != null)
                {
                    int_Ncols = System.Convert.ToInt32(ir_temp.get_Value(colRows));
                    int_Nrows = System.Convert.ToInt32(ir_temp.get_Value(colCols));
                    int_Nlayers = System.Convert.ToInt32(ir_temp.get_Value(colLayers));
                    ir_temp = ic_cursor.NextRow();
                }
                //***********************************************************************************

                //***********************************************************************************
                //Read DELRC Table
                dbl_RowWidths = new Double[int_Nrows];
                dbl_ColWidths = new Double[int_Ncols];
                // The DELRC table must use the fixed field names Direction, Num and Width,
                // regardless of the parameter's field choices.
                int colDir = it_delrcTable.FindField("Direction");
                int colCells = it_delrcTable.FindField("Num");
                int colWidth = it_delrcTable.FindField("Width");
                if ((colDir == -1) || (colCells == -1) || (colWidth == -1))
                {
                    message.AddError(2, "Could not find valid DELRC fields in the DELRC table.");
                    return;
                }

                ic_cursor = it_delrcTable.Search(null, true);
                ir_temp = ic_cursor.NextRow();
                string tempDir;
                int tempNum;
                double tempWid;
                while (ir_temp != null)
                {
                    try
                    {
                        // The cast to string and the Convert calls throw on null or
                        // non-convertible values. The catch block turns that into a warning and
                        // moves on to the next row.
                        tempDir = (string)ir_temp.get_Value(colDir);
                        tempNum = System.Convert.ToInt32(ir_temp.get_Value(colCells));
                        tempWid = System.Convert.ToDouble(ir_temp.get_Value(colWidth));

                        // Direction is matched case-insensitively on the single letters C and R,
                        // and any other value is ignored. Num is a 1-based index, so with
                        // int_Ncols = 4, Num 4 sets dbl_ColWidths[3], while Num 0 or Num 5 is
                        // ignored.
                        if ((tempDir == "C") || (tempDir == "c"))
                        {
                            if (((tempNum - 1) < int_Ncols) && (tempNum >= 1))
                            {
                                dbl_ColWidths[tempNum - 1] = tempWid;
                            }
                        }
                        else if ((tempDir == "R") || (tempDir == "r"))
                        {
                            if (((tempNum - 1) < int_Nrows) && (tempNum >= 1))
                            {
                                dbl_RowWidths[tempNum - 1] = tempWid;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // A bad row is skipped rather than aborting, so the widths it would have
                        // set stay at 0.0.
                        message.AddWarning("Skipped a DELRC row with a missing or invalid value.");
                    }
                    // The next row is fetched outside the try block, so a failed row cannot stall
                    // the loop.
                    ir_temp = ic_cursor.NextRow();
                }
                //***********************************************************************************

                //***********************************************************************************
                int kk;
                double prevX;
                double prevY;
                // Converts the angle to radians once for every trigonometric call. For example, 30
                // degrees gives about 0.5236, with cos about 0.866 and sin 0.5.
                double msgRetRadian = (altstartAngle * System.Math.PI / 180);
                int temp_I;
                int temp_J;
                int temp_K;

                int cntX;
                int cntY;
                int cntLYR;

                ESRI.ArcGIS.Geometry.IPoint start;
                ESRI.ArcGIS.Geometry.IPoint tl;
                ESRI.ArcGIS.Geometry.IPoint tpr;
                ESRI.ArcGIS.Geometry.IPoint br;

                IPointCollection outCol;
                IPolygon outPoly;

                // One feature buffer is reused for every cell; its shape and values are
                // overwritten before each InsertFeature. Passing true to Insert requests a
                // buffered cursor, so rows are written in batches and the final Flush pushes out
                // the remainder.
                IFeatureBuffer ifb_tempOut = ifc_cell2dIn.CreateFeatureBuffer();
                IFeatureCursor ifc_tempOut = ifc_cell2dIn.Insert(true);
                bool blnZAware = false;

	            //Get the Z-Aware status from the fields in the Input
	            //Geometry Arrays
        	    string strShape = ifc_cell2dIn.ShapeFieldName;
	            IFields iflds_inFields = ifc_cell2dIn.Fields;
	            int intFldIndex = iflds_inFields.FindField(strShape);
	            if (intFldIndex >= 0)
	            {
		            IField ifld_inFld = iflds_inFields.get_Field(intFldIndex);
		            IGeometryDef igd_inGeom = ifld_inFld.GeometryDef;
		            if(igd_inGeom.HasZ) 
                    {
                        blnZAware = true;
                    }
                }
                
	            int intFI;
	            int intFJ;
	            int intFK;
	            int intFCellID;


                // The four corner points are allocated once and moved with PutCoords for each
                // cell, rather than created per cell.
                start = new ESRI.ArcGIS.Geometry.PointClass();
                tl = new ESRI.ArcGIS.Geometry.PointClass();
                tpr = new ESRI.ArcGIS.Geometry.PointClass();
                br = new ESRI.ArcGIS.Geometry.PointClass();

                // These indices are read after the fields were added; an index of -1 makes the
                // matching set_Value below skip that field.
                intFI = ifc_cell2dIn.FindField("I");
                intFJ = ifc_cell2dIn.FindField("J");
                intFK = ifc_cell2dIn.FindField("K");
                intFCellID = ifc_cell2dIn.FindField("CellID");
                // Every layer rebuilds the same planar grid from the origin, so the features of
                // one layer differ from the others only in K and CellID.
                for (cntLYR = 0; cntLYR < int_Nlayers; cntLYR++)
                {
                    prevX = origin_x;
                    prevY = origin_y;

                    //advance by col widths
                    for (cntX = 0; cntX < int_Ncols; cntX++)
                    {
                        //advance by row widths
                        for (cntY = 0; cntY < int_Nrows; cntY++)
                        {
                            // The corners of one cell are built from the running start point. tl
                            // lies one row width along the grid axis (cos, sin), tpr lies one
                            // column width further along the perpendicular (-sin, cos), and br
                            // steps back by the row width. At angle 0, with start (0,0), row width
                            // 10 and column width 5, the corners are tl (10,0), tpr (10,5) and br
                            // (0,5).
                            start.PutCoords(prevX, prevY);
                            tl.PutCoords(start.X + (dbl_RowWidths[cntY] * System.Math.Cos(msgRetRadian)),
                                            start.Y + (dbl_RowWidths[cntY] * System.Math.Sin(msgRetRadian)));
                            // Column widths are read from the end of the array, so cntX = 0 uses
                            // the last column's width. This matches temp_I = int_Ncols - cntX
                            // further down.
                            tpr.PutCoords(tl.X - (dbl_ColWidths[int_Ncols - cntX - 1] * System.Math.Sin(msgRetRadian)),
                                            tl.Y + (dbl_ColWidths[int_Ncols - cntX - 1] * System.Math.Cos(msgRetRadian)));
                            br.PutCoords(tpr.X - (dbl_RowWidths[cntY] * System.Math.Cos(msgRetRadian)),
                                            tpr.Y - (dbl_RowWidths[cntY] * System.Math.Sin(msgRetRadian)));

                            // In a Z-aware feature class the points must be marked Z-aware and
                            // given an explicit Z, here 0, before they go into the polygon.
                            if (blnZAware)
			                {	
                                IZAware izaPoly;
				                // Make the corner points ZAware
				                izaPoly = (IZAware)start;
				                izaPoly.ZAware = true;			
				                izaPoly = (IZAware)tl;
				                izaPoly.ZAware = true;
				                izaPoly = (IZAware)tpr;
				                izaPoly.ZAware = true;
				                izaPoly = (IZAware)br;
				                izaPoly.ZAware = true;

				                start.Z = 0;
				                tl.Z = 0;
				                tpr.Z = 0;
				                br.Z = 0;
			                }

                            //add to outPoly Point Collection
                            outCol = new ESRI.ArcGIS.Geometry.PolygonClass();
                            outPoly = new ESRI.ArcGIS.Geometry.PolygonClass();
                            object objMissing = System.Type.Missing;
                            outCol.AddPoint(start, ref objMissing, ref objMissing);
                            outCol.AddPoint(br, ref objMissing, ref objMissing);
                            outCol.AddPoint(tpr, ref objMissing, ref objMissing);
                            outCol.AddPoint(tl, ref objMissing, ref objMissing);
                            outCol.AddPoint(start, ref objMissing, ref objMissing);
                            outPoly = (IPolygon)outCol;
                            // Close ensures the ring ends where it began, so the polygon is a
                            // closed ring before it is stored.
                            outPoly.Close();
                    
                            // The polygon itself must also be marked Z-aware so its Z values are
                            // kept when the shape is assigned to a Z-enabled feature class.
                            if (blnZAware)
			                {				
                                IZAware izaPoly;
				                izaPoly = (IZAware)outPoly;
				                izaPoly.ZAware = true;
			                }

                            try
                            {
                                temp_I = (int_Ncols - cntX);
                                temp_J = (cntY + 1);
                                temp_K = (cntLYR + 1);

                                ifb_tempOut.Shape = (IGeometry)outPoly;
                                if (intFI >= 0)
                                    ifb_tempOut.set_Value(intFI, temp_I);
                                if (intFJ >= 0)
                                    ifb_tempOut.set_Value(intFJ, temp_J);
                                if (intFK >= 0)
                                    ifb_tempOut.set_Value(intFK, temp_K);
                                // CellID is the position of (K, I, J) when cells are numbered
                                // layer by layer, then by I, then by J, starting at 1. The scan
                                // finds it by counting every index triple, which equals
                                // (K-1)*Ncols*Nrows + (I-1)*Nrows + J. For example, with Ncols 3
                                // and Nrows 2, K 1, I 2 and J 1 give 0 + 2 + 1 = 3. pp keeps -1 if
                                // no triple matches.
                                if (intFCellID >= 0)
                                {
                                    int ll;
                                    int mm_a;
                                    int mm_b;
                                    int cntCnt = 0;
                                    int pp = -1;
                                    for (ll = 1; ll <= int_Nlayers; ll++)
                                    {
                                        for (mm_a = 1; mm_a <= int_Ncols; mm_a++)
                                        {
                                            for (mm_b = 1; mm_b <= int_Nrows; mm_b++)
                                            {
                                                cntCnt++;
                                                if ((ll == temp_K) && (mm_a == temp_I) && (mm_b == temp_J))
                                                {
                                                    pp = cntCnt;
                                                }
                                            }
                                        }
                                    }
                                    ifb_tempOut.set_Value(intFCellID, pp);
                                }
                                
                                // Each cell is queued on the buffered cursor. The Active field
                                // added above is not assigned here, so the buffer carries whatever
                                // value that slot already holds.
                                ifc_tempOut.InsertFeature(ifb_tempOut);
                            }
                            catch (Exception e)
                            {
                                // Any failure while filling or inserting a cell reports the
                                // exception text, releases the insert cursor and ends the tool,
                                // leaving the remaining cells unbuilt.
                                message.AddError(2, e.Message);
                                Marshal.ReleaseComObject(ifc_tempOut);
                                return;
                            }

                            // Moves the start point one row width along the grid axis, so the next
                            // row's cell starts at this cell's tl corner.
                            prevX = prevX + (dbl_RowWidths[cntY] * System.Math.Cos(msgRetRadian));
                            prevY = prevY + (dbl_RowWidths[cntY] * System.Math.Sin(msgRetRadian));
  
                        }//end for #rows
                        
                        //set start totals to what they were last advancement via column width
                        prevX = origin_x;
                        prevY = origin_y;
                        for (kk = 0; kk <= cntX; kk++)
                        {
                            prevX = prevX - (dbl_ColWidths[int_Ncols - kk - 1] * System.Math.Sin(msgRetRadian));
                            prevY = prevY + (dbl_ColWidths[int_Ncols - kk - 1] * System.Math.Cos(msgRetRadian));
                        }
                    }//end for #cols
                }// end for #layers

                // Flush writes any buffered features before the COM cursor is released, so the
                // final batch is not lost.
                ifc_tempOut.Flush();
                Marshal.ReleaseComObject(ifc_tempOut);

                //***********************************************************************************
            }
        }

        /// <summary>
        /// Asks the function factory for the registered function name under m_ToolName and returns
        /// it as an IName.
        /// </summary>
        public IName FullName
        {
            get { 
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory(); 
                return (IName)functionFactory.GetFunctionName(m_ToolName); 
            }
        }

        /// <summary>
        /// Returning null means no parameter gets a custom renderer.
        /// </summary>
        public object GetRenderer(IGPParameter pParam)
        {
            // no renderer
            return null;
        }

        /// <summary>
        /// No help topic is provided; HelpFile below is likewise empty.
        /// </summary>
        public int HelpContext
        {
            get { return 0; }
        }

        public string HelpFile
        {
            get { return ""; }
        }

        /// <summary>
        /// The tool reports itself as licensed under every licence level.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        /// <summary>
        /// This is the same string that FullName passes to the factory.
        /// </summary>
        public string Name
        {
            get { return m_ToolName; }
        }

        /// <summary>
        /// Builds a new array of eleven parameters on every call. The index of each parameter is
        /// fixed by the order of Add, and Execute and Validate address them by those indices: 0 to
        /// 9 as inputs, and 10 as the derived output that Validate fills.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                IArray esriParameters = new ESRI.ArcGIS.esriSystem.ArrayClass();

                //==================================================================
                //0	Input Feature Layer For Cell2D
                IGPParameterEdit3 inputFeatureLayer = new GPParameterClass();
                inputFeatureLayer.DataType = new GPFeatureLayerTypeClass();
                inputFeatureLayer.Value = new GPFeatureLayerClass();

                IGPFeatureClassDomain inputFClassDomain = new GPFeatureClassDomainClass();
                inputFClassDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                inputFClassDomain.AddType(esriGeometryType.esriGeometryPolygon);

                inputFeatureLayer.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputFeatureLayer.DisplayName = "Cell2D Feature Layer";
                inputFeatureLayer.Name = "in_cell2d";
                inputFeatureLayer.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                inputFeatureLayer.Domain = (IGPDomain)inputFClassDomain;
                esriParameters.Add(inputFeatureLayer);
                
                //==================================================================
                //1	Input Table View For DISVARS
                IGPParameterEdit3 disVarsTable = new GPParameterClass();
                disVarsTable.DataType = new GPTableViewTypeClass();
                disVarsTable.Value = new GPTableViewClass();

                disVarsTable.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                disVarsTable.DisplayName = "DISVars Table";
                disVarsTable.Name = "in_disvars_table";
                disVarsTable.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                esriParameters.Add(disVarsTable);

                //==================================================================
                //2	Input Field for DISVARS
                IGPParameterEdit3 inputDisVarsRows = new GPParameterClass();
                inputDisVarsRows.DataType = new FieldTypeClass();
                inputDisVarsRows.Value = new FieldClass();

                IGPFieldDomain inputDisVarsRowsDomain = new GPFieldDomainClass();
                inputDisVarsRowsDomain.AddType(esriFieldType.esriFieldTypeInteger);
                inputDisVarsRowsDomain.AddType(esriFieldType.esriFieldTypeSingle);
                inputDisVarsRowsDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                
                inputDisVarsRows.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputDisVarsRows.DisplayName = "Number of Rows Field";
                inputDisVarsRows.Name = "in_rows_field";
                inputDisVarsRows.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                inputDisVarsRows.Domain = (IGPDomain)inputDisVarsRowsDomain;
                inputDisVarsRows.AddDependency("in_disvars_table");
                esriParameters.Add(inputDisVarsRows);

                //==================================================================
                //3	Input Field for DISVARS
                IGPParameterEdit3 inputDisVarsCols = new GPParameterClass();
                inputDisVarsCols.DataType = new FieldTypeClass();
                inputDisVarsCols.Value = new FieldClass();


                IGPFieldDomain inputDisVarsColsDomain = new GPFieldDomainClass();
                inputDisVarsColsDomain.AddType(esriFieldType.esriFieldTypeInteger);
                inputDisVarsColsDomain.AddType(esriFieldType.esriFieldTypeSingle);
                inputDisVarsColsDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                
                inputDisVarsCols.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputDisVarsCols.DisplayName = "Number of Columns Field";
                inputDisVarsCols.Name = "in_columns_field";
                inputDisVarsCols.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                inputDisVarsCols.Domain = (IGPDomain)inputDisVarsColsDomain;
                inputDisVarsCols.AddDependency("in_disvars_table");
                esriParameters.Add(inputDisVarsCols);

                //==================================================================
                //4	Input Field for DISVARS
                IGPParameterEdit3 inputDisVarsLayers = new GPParameterClass();
                inputDisVarsLayers.DataType = new FieldTypeClass();
                inputDisVarsLayers.Value = new FieldClass();


                IGPFieldDomain inputDisVarsLayersDomain = new GPFieldDomainClass();
                inputDisVarsLayersDomain.AddType(esriFieldType.esriFieldTypeInteger);
                inputDisVarsLayersDomain.AddType(esriFieldType.esriFieldTypeSingle);
                inputDisVarsLayersDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                
                inputDisVarsLayers.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputDisVarsLayers.DisplayName = "Number of Layers Field";
                inputDisVarsLayers.Name = "in_layers_field";
                inputDisVarsLayers.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                inputDisVarsLayers.Domain = (IGPDomain)inputDisVarsLayersDomain;
                inputDisVarsLayers.AddDependency("in_disvars_table");
                esriParameters.Add(inputDisVarsLayers);                

                //==================================================================
                //5	Input Table View For DELRC
                IGPParameterEdit3 disDelCTable = new GPParameterClass();
                disDelCTable.DataType = new GPTableViewTypeClass();
                disDelCTable.Value = new GPTableViewClass();

                disDelCTable.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                disDelCTable.DisplayName = "DELRC Table";
                disDelCTable.Name = "in_delrc_table";
                disDelCTable.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                esriParameters.Add(disDelCTable);
                
                //==================================================================
                //6	Input Table for Cell Elevations
                IGPParameterEdit3 inputTopElevTable = new GPParameterClass();
                inputTopElevTable.DataType = new GPTableViewTypeClass();
                inputTopElevTable.Value = new GPTableViewClass();

                inputTopElevTable.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputTopElevTable.DisplayName = "Top Elevation Table";
                inputTopElevTable.Name = "in_topelev_table";
                inputTopElevTable.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                esriParameters.Add(inputTopElevTable);
            
                //==================================================================
                //7	Input X-Attribute Value
                IGPParameterEdit3 inputOriginX = new GPParameterClass();
                inputOriginX.DataType = new GPDoubleTypeClass();
                inputOriginX.Value = new GPDoubleClass();

                inputOriginX.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputOriginX.DisplayName = "Grid X Origin";
                inputOriginX.Name = "in_x";
                inputOriginX.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                esriParameters.Add(inputOriginX);

                //==================================================================
                //8	Input Y-Attribute Value
                IGPParameterEdit3 inputOriginY = new GPParameterClass();
                inputOriginY.DataType = new GPDoubleTypeClass();
                inputOriginY.Value = new GPDoubleClass();

                inputOriginY.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputOriginY.DisplayName = "Grid Y Origin";
                inputOriginY.Name = "in_y";
                inputOriginY.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                
                esriParameters.Add(inputOriginY);

                //==================================================================
                //9	Input Angle Value
                IGPParameterEdit3 inputAngle = new GPParameterClass();
                inputAngle.DataType = new GPDoubleTypeClass();
                inputAngle.Value = new GPDoubleClass();
                
                // The angle is limited to 0 through 360 inclusive, and AllowEmpty lets it stay
                // blank, which Execute treats as 0.
                IGPNumericDomain domainAngle = new GPNumericDomainClass();
                domainAngle.LowLimit = 0;
                domainAngle.LowLimitInclusive = true;
                domainAngle.AllowEmpty = true;
                domainAngle.SetHighLimit(true, 360);

                inputAngle.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputAngle.DisplayName = "Grid Angle";
                inputAngle.Name = "in_angle";
                inputAngle.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                inputAngle.Domain = (IGPDomain)domainAngle;
                esriParameters.Add(inputAngle);
            
                //==================================================================
                //10 Output Feature Layer
                IGPParameterEdit3 cell2dOutput = new GPParameterClass();
                cell2dOutput.DataType = new GPFeatureLayerTypeClass();
                cell2dOutput.Value = new DEFeatureClassClass();
                
                inputFClassDomain = new GPFeatureClassDomainClass();
                inputFClassDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                inputFClassDomain.AddType(esriGeometryType.esriGeometryPolygon);

                cell2dOutput.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                cell2dOutput.DisplayName = "Cell2D Feature Layer";
                cell2dOutput.Name = "out_cell2d";
                cell2dOutput.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                cell2dOutput.Domain = (IGPDomain)inputFClassDomain;
                esriParameters.Add(cell2dOutput);

                return esriParameters;
            }
        }

        /// <summary>
        /// Runs on every parameter change. It first caches the definitions and runs generic
        /// validation, and returns early on an error. It then fills the count-field defaults, adds
        /// the cell fields to a copy of the input's description, clamps the origin and packs that
        /// copy into the output. Only the messages from the generic validation are returned.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
             
            // Do the generic check first
            if (m_Parameters == null)
                m_Parameters = ParameterInfo;
            // Internally validate the parameters using default
            IGPMessages retval = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            IGPMessage msg = (IGPMessage)retval;

            //STOP validating if generic validation found an error
            if (msg.IsError())
                return retval;

            //Read input DISVars table
            IGPParameter igppIn = (IGPParameter)paramvalues.get_Element(1);
            IGPValue ipioIn = m_GPUtilities.UnpackGPValue(igppIn);
            IClone ic_temp;
            IGPValue igppIn_Clone;
            ic_temp = (IClone)ipioIn;
            igppIn_Clone = (IGPValue)ic_temp.Clone();

            //Try to set the defaults in the drop downs
            IGPParameter Param_rows = (IGPParameter)paramvalues.get_Element(2);
            IGPParameter Param_cols = (IGPParameter)paramvalues.get_Element(3);
            IGPParameter Param_layers = (IGPParameter)paramvalues.get_Element(4);
            // Defaults are applied only right after the table changes, and only to field pickers
            // the user has not set. Each picker receives NROW, NCOL or NLAY when the table has a
            // field of that exact name.
            if (igppIn.Altered)
            {
                if (!Param_rows.Altered)
                {
                    IGPTableView itv_temp = (IGPTableView)igppIn_Clone;
                    IGPFieldInfo igpf_temp = itv_temp.FieldInfo;
                    int intRows = igpf_temp.FindFieldByName("NROW");
                    if (intRows >= 0)
                    {
                        Param_rows.Value.SetAsText("NROW");
                    }
                }
                if (!Param_cols.Altered)
                {
                    IGPTableView itv_temp = (IGPTableView)igppIn_Clone;
                    IGPFieldInfo igpf_temp = itv_temp.FieldInfo;
                    int intCols = igpf_temp.FindFieldByName("NCOL");
                    if (intCols >= 0)
                    {
                        Param_cols.Value.SetAsText("NCOL");
                    }
                }
                if (!Param_layers.Altered)
                {
                    IGPTableView itv_temp = (IGPTableView)igppIn_Clone;
                    IGPFieldInfo igpf_temp = itv_temp.FieldInfo;
                    int intLayers = igpf_temp.FindFieldByName("NLAY");
                    if (intLayers >= 0)
                    {
                        Param_layers.Value.SetAsText("NLAY");
                    }
                }
            }

            //Add the required fields to the Cell2D schema
            igppIn = (IGPParameter)paramvalues.get_Element(0);
            ipioIn = m_GPUtilities.UnpackGPValue(igppIn);
            ic_temp = (IClone)ipioIn;
            IGPValue igpCell2d_Clone = (IGPValue)ic_temp.Clone();

            // A null data element, for example when the value cannot be decoded, skips the field
            // additions but not the origin clamping.
            IDETable idetTemp = m_GPUtilities.DecodeDETable(igpCell2d_Clone);
            ESRI.ArcGIS.Geodatabase.IField igf_I;
            ESRI.ArcGIS.Geodatabase.IField igf_J;
            ESRI.ArcGIS.Geodatabase.IField igf_K;
            ESRI.ArcGIS.Geodatabase.IField igf_CellID;
            ESRI.ArcGIS.Geodatabase.IField igf_Active;
            ESRI.ArcGIS.Geodatabase.IFieldsEdit ifes_ApplyFields;
            ESRI.ArcGIS.Geodatabase.IFieldEdit ife_ApplyField;

            if (idetTemp != null)
            {
                igf_I = m_GPUtilities.FindField(igpCell2d_Clone, "I");
                igf_J = m_GPUtilities.FindField(igpCell2d_Clone, "J");
                igf_K = m_GPUtilities.FindField(igpCell2d_Clone, "K");
                igf_CellID = m_GPUtilities.FindField(igpCell2d_Clone, "CellID");
                igf_Active = m_GPUtilities.FindField(igpCell2d_Clone, "Active");
                if (igf_I == null)
                {
                    // Each missing field is appended to the element's field list, and that list is
                    // assigned back to Fields so the element reports the new schema. The same
                    // steps repeat for J, K, CellID and Active, matching the fields Execute adds
                    // for real.
                    ifes_ApplyFields = (IFieldsEdit)idetTemp.Fields;
                    ife_ApplyField = new FieldClass();
                    ife_ApplyField.Name = "I";
                    ife_ApplyField.AliasName = "I";
                    ife_ApplyField.Type = esriFieldType.esriFieldTypeInteger;
                    ifes_ApplyFields.AddField((IField)ife_ApplyField);
                    idetTemp.Fields = (IFields)ifes_ApplyFields;
                }
                if (igf_J == null)
                {
                    ifes_ApplyFields = (IFieldsEdit)idetTemp.Fields;
                    ife_ApplyField = new FieldClass();
                    ife_ApplyField.Name = "J";
                    ife_ApplyField.AliasName = "J";
                    ife_ApplyField.Type = esriFieldType.esriFieldTypeInteger;
                    ifes_ApplyFields.AddField((IField)ife_ApplyField);
                    idetTemp.Fields = (IFields)ifes_ApplyFields;
                }
                if (igf_K == null)
                {
                    ifes_ApplyFields = (IFieldsEdit)idetTemp.Fields;
                    ife_ApplyField = new FieldClass();
                    ife_ApplyField.Name = "K";
                    ife_ApplyField.AliasName = "K";
                    ife_ApplyField.Type = esriFieldType.esriFieldTypeInteger;
                    ifes_ApplyFields.AddField((IField)ife_ApplyField);
                    idetTemp.Fields = (IFields)ifes_ApplyFields;
                }
                if (igf_CellID == null)
                {
                    ifes_ApplyFields = (IFieldsEdit)idetTemp.Fields;
                    ife_ApplyField = new FieldClass();
                    ife_ApplyField.Name = "CellID";
                    ife_ApplyField.AliasName = "CellID";
                    ife_ApplyField.Type = esriFieldType.esriFieldTypeInteger;
                    ifes_ApplyFields.AddField((IField)ife_ApplyField);
                    idetTemp.Fields = (IFields)ifes_ApplyFields;

                }
                if (igf_Active == null)
                {
                    ifes_ApplyFields = (IFieldsEdit)idetTemp.Fields;
                    ife_ApplyField = new FieldClass();
                    ife_ApplyField.Name = "Active";
                    ife_ApplyField.AliasName = "Active";
                    ife_ApplyField.Type = esriFieldType.esriFieldTypeInteger;
                    ifes_ApplyFields.AddField((IField)ife_ApplyField);
                    idetTemp.Fields = (IFields)ifes_ApplyFields;
                }
            }
            

            //DETERMINE EXTENTS OF INPUT CELL2D PARAM
            ESRI.ArcGIS.Geodatabase.IFeatureClass ifc_cell2dIn;
            ESRI.ArcGIS.Geodatabase.IQueryFilter iqf_temp;
            // The feature class decoded from the clone supplies the spatial reference whose domain
            // bounds the origin.
            m_GPUtilities.DecodeFeatureLayer(igpCell2d_Clone, out ifc_cell2dIn, out iqf_temp);

            ESRI.ArcGIS.Geodatabase.IGeoDataset ige_temp = ifc_cell2dIn as ESRI.ArcGIS.Geodatabase.IGeoDataset;
            ESRI.ArcGIS.Geometry.ISpatialReference isp_temp = ige_temp.SpatialReference;
            double dblSRxmin;
            double dblSRxmax;
            double dblSRymin;
            double dblSRymax;
            isp_temp.GetDomain(out dblSRxmin, out dblSRxmax, out dblSRymin, out dblSRymax);

            //Ensure that the origin parameters are within the extents, or default becomes min or max
            IGPParameter igpX = (IGPParameter)paramvalues.get_Element(7);
            IGPParameter igpY = (IGPParameter)paramvalues.get_Element(8);
            string msgRet = igpX.Value.GetAsText();
            double valueX;
            // An origin outside the domain is replaced by the nearest bound. For example, with an
            // x domain from 0 to 1000, an x of 1500 becomes "1000" and -20 becomes "0". The value
            // is cloned, set as text and packed back into the parameter.
            if (msgRet.Length > 0)
            {
                valueX = System.Convert.ToDouble(msgRet);
                if (valueX > dblSRxmax)
                {
                    ipioIn = m_GPUtilities.UnpackGPValue(igpX);
                    ic_temp = (IClone)ipioIn;
                    igppIn_Clone = (IGPValue)ic_temp.Clone();
                    igppIn_Clone.SetAsText(dblSRxmax.ToString());
                    m_GPUtilities.PackGPValue(igppIn_Clone, igpX);
                }
                if (valueX < dblSRxmin)
                {
                    ipioIn = m_GPUtilities.UnpackGPValue(igpX);
                    ic_temp = (IClone)ipioIn;
                    igppIn_Clone = (IGPValue)ic_temp.Clone();
                    igppIn_Clone.SetAsText(dblSRxmin.ToString());
                    m_GPUtilities.PackGPValue(igppIn_Clone, igpX);
                }
            }
            // Y is clamped the same way against the y domain. A blank value stays blank, so
            // Execute falls back to the domain centre.
            msgRet = igpY.Value.GetAsText();
            double valueY;
            if (msgRet.Length > 0)
            {
                valueY = System.Convert.ToDouble(msgRet);
                if (valueY > dblSRymax)
                {
                    ipioIn = m_GPUtilities.UnpackGPValue(igpY);
                    ic_temp = (IClone)ipioIn;
                    igppIn_Clone = (IGPValue)ic_temp.Clone();
                    igppIn_Clone.SetAsText(dblSRymax.ToString());
                    m_GPUtilities.PackGPValue(igppIn_Clone, igpY);
                }
                if (valueY < dblSRymin)
                {
                    ipioIn = m_GPUtilities.UnpackGPValue(igpY);
                    ic_temp = (IClone)ipioIn;
                    igppIn_Clone = (IGPValue)ic_temp.Clone();
                    igppIn_Clone.SetAsText(dblSRymin.ToString());
                    m_GPUtilities.PackGPValue(igppIn_Clone, igpY);
                }
            }

            //Add New Fields to the Output parameter
            IGPParameter igpParamOut = (IGPParameter)paramvalues.get_Element(10);
            m_GPUtilities.PackGPValue(igpCell2d_Clone, igpParamOut);

            return retval;
        }

        #endregion


    }
}
