/*
 * Builds the grid line positions along one model dimension from a set of reference points. Each
 * point carries a location, a preferred cell size, a growth bias, a size limit and a type. Define
 * sorts the points and then, for each one, fills the span that leads into it from the previous
 * point or the grid start, and the span that leads out of it toward the next point or dimN. Each
 * gap between neighbours is split in proportion to their biases. GetCellSteps supplies the
 * cumulative cell edges for one span as a geometric series capped at the limit, and InsertArray
 * and GrowArray widen the step array as cells are added.
 */
using System;

namespace ArcHydroGW
{
    namespace ModflowAnalyst.RefPoint
    {
        class DefineStepsAndNumCells
        {
            /// <summary>
            /// If the width left after the geometric run in GetCellSteps is smaller than this, the
            /// span counts as filled exactly.
            /// </summary>
            private double GRID_TOLERANCE = 0.001;

            /// <summary>
            /// Every Type test in Define compares against this field; nothing in the class assigns
            /// it, so it holds 0.
            /// </summary>
            private int CBN;

            /// <summary>
            /// Fills stepsN with ascending grid line positions measured from 0 and returns the cell
            /// count, nStepsN - 1. An empty ccN returns -1 and leaves stepsN empty. Read the count
            /// from the return value, not from stepsN.Length: a merge below can leave a spare
            /// trailing entry in the array. A point whose Type equals CBN has cells built directly
            /// out from its location; any other point first gets a cell of width Size centred on
            /// it.
            /// </summary>
            public int Define(double minN, double dimN, RefPoint[] ccN, out double[] stepsN) 
            {
                // The insertion sort reorders the caller's array in place, so each gap handled
                // below lies between neighbours in sorted order.
                SortRefPoints(ref ccN);

                int i, j;
                int nStepsN = 0;
                stepsN = new double[0];
                int ncellsN;
                double locN, base_cellN, bias_cellN, max_cell, stepWidth, max_stepN;
                double [] substepArray = new double[0];
                
                // Any exception ends the build early, and the steps and count reached so far are
                // returned.
                try
                {
                    // Each pass handles the span into point i and then the span out of it.
                    // Positions are absolute: every fill adds to the last line so far,
                    // stepsN[nStepsN - 1].
                    for (i = 0; i < ccN.Length; i++)
                    {
                        // The first part of the pass may overwrite these three, so they are
                        // reloaded from ccN[i] before the second part.
                        base_cellN = ccN[i].Size;
                        bias_cellN = ccN[i].Bias;
                        max_cell = ccN[i].Limit;

                        // beginning edge of grid
                        if (i == 0)
                        {
                            // if the initial reference coordinate is a constant
                            // head boundary, start grid with zero
                            if (ccN[i].Type == CBN)
                            {
                                // A CBN first point puts a grid line at 0 before anything else.
                                nStepsN = 1;
                                stepsN = GrowArray(stepsN, nStepsN);
                                stepsN[0] = 0.0;

                                // if the reference coordinate is not at
                                // the beginning of the dimension, you will need to compute
                                // all grid spaces needed before the first location
                                if (ccN[i].Loc != 0.0)
                                {
                                    locN = ccN[i].Loc;

                                    ncellsN = GetCellSteps(locN, base_cellN, bias_cellN,
                                        max_cell, out substepArray);

                                    // GetCellSteps returns the number of edges, one more than the
                                    // number of cells, so ncellsN - 1 slots are opened after the
                                    // line at 0.
                                    stepsN = InsertArray(stepsN, nStepsN, ncellsN -1, 0.0);

                                    for (j = 0; j < ncellsN -1; j++)
                                    {
                                        // This mirrors the substeps. With n edges, j = 0 adds locN
                                        // - substepArray[n-2], the widest cell, and the last j
                                        // adds locN - substepArray[0] = locN. The fill therefore
                                        // ends exactly at Loc, with the smallest cell beside the
                                        // point.
                                        stepsN[nStepsN + j] = stepsN[nStepsN - 1] + (locN - substepArray[ncellsN - (j + 2)]);
                                    }

                                    nStepsN += ncellsN - 1;
                                }
                            }
                            // grid doesn't start with a constant head boundary
                            // => finite difference type of problem
                            else
                            {
                                // A point closer to 0 than half its cell gets a single first cell
                                // running from 0 to Loc + Size/2; for example, Loc 1 and Size 4
                                // give steps 0 and 3.
                                if (ccN[i].Loc < ccN[i].Size / 2.0)
                                {	// special case when first reference point is inside
                                    // the first cell of the grid
                                    nStepsN = 2;
                                    stepsN = new double[nStepsN];
                                    stepsN[0] = 0.0;
                                    stepsN[1] = ccN[i].Loc + ccN[i].Size / 2.0;
                                }
                                else
                                {
                                    nStepsN = 1;
                                    stepsN = GrowArray(stepsN, stepsN.Length + 1);
                                    stepsN[0] = 0.0;

                                    // locN is the left edge of the cell centred on the point, and
                                    // the next cell out starts one bias step larger than Size. For
                                    // example, Loc 20, Size 4 and Bias 1.2 give locN 18 and a base
                                    // of 4.8.
                                    locN = ccN[i].Loc - ccN[i].Size / 2.0;
                                    base_cellN = ccN[i].Size * ccN[i].Bias;

                                    if (locN > base_cellN)
                                    {
                                        ncellsN = GetCellSteps(locN, base_cellN, bias_cellN,
                                            max_cell, out substepArray);


                                        // This opens one slot more than the cells returned by
                                        // GetCellSteps; the extra slot holds the centred cell's
                                        // right edge.
                                        stepsN = InsertArray(stepsN, nStepsN, ncellsN, 0.0);

                                        for (j = 0; j < ncellsN - 1; j++)
                                        {
                                            stepsN[nStepsN + j] = stepsN[nStepsN - 1] + (locN - substepArray[ncellsN - (j + 2)]);
                                        }

                                        // The last mirrored entry equals locN, so this value is
                                        // Loc + Size/2, clipped to dimN.
                                        max_stepN = stepsN[nStepsN + ncellsN - 2] + ccN[i].Size;

                                        if (max_stepN < dimN)
                                        {
                                            stepsN[nStepsN + ncellsN - 1] = max_stepN;
                                        }
                                        else
                                        {
                                            stepsN[nStepsN + ncellsN - 1] = dimN;
                                        }
                                    }
                                    else
                                    {
                                        // When there is no room for a base cell, the space before
                                        // the centred cell joins it. For example, Loc 5, Size 4
                                        // and Bias 1.2 give locN 3, which is under the base of
                                        // 4.8, so the steps are 0 and 7.
                                        ncellsN = 1;

                                        stepsN = InsertArray(stepsN, nStepsN, ncellsN, 0.0);

                                        stepsN[1] = ccN[i].Size /2.0 + ccN[i].Loc ;
                                    }

                                    nStepsN += ncellsN;
                                }
                            }
                        }
                        else
                        {
                            // update base cell for intermediary steps and last step
                            stepWidth = ((ccN[i].Loc - ccN[i - 1].Loc) * bias_cellN) /
                                (bias_cellN + ccN[i - 1].Bias);

                            // stepWidth is point i's share of the gap back to the previous point,
                            // in proportion to the biases. Locations 0 and 90 with biases 1 and 2
                            // give 90*2/3 = 60. A share of 1e-5 or less, as when two points
                            // coincide, adds nothing.
                            if ((stepWidth - 0.0) > .00001)
                            {
                                // For a CBN point, the share is filled mirrored from the last
                                // existing line with base Size, so the fill ends stepWidth further
                                // on.
                                if (ccN[i].Type == CBN)
                                {
                                    ncellsN = GetCellSteps(stepWidth, base_cellN, bias_cellN,
                                        max_cell, out substepArray);

                                    stepsN = InsertArray(stepsN, nStepsN, ncellsN - 1, 0.0);

                                    for (j = 0; j < ncellsN - 1; j++)
                                    {
                                        stepsN[nStepsN + j] = stepsN[nStepsN - 1] + (stepWidth - substepArray[ncellsN - (j + 2)]);
                                    }

                                    nStepsN += ncellsN - 1;
                                }
                                else
                                {
                                    // Otherwise the share minus half a cell is filled mirrored.
                                    // The centred cell's right edge follows, Size further on and
                                    // clipped to dimN, as for the first point.
                                    locN = stepWidth - ccN[i].Size / 2.0;
                                    base_cellN = ccN[i].Size * ccN[i].Bias;

                                    ncellsN = GetCellSteps(locN, base_cellN, bias_cellN,
                                        max_cell, out substepArray);

                                    stepsN = InsertArray(stepsN, nStepsN, ncellsN, 0.0);

                                    for (j = 0; j < ncellsN - 1; j++)
                                    {
                                        stepsN[nStepsN + j] = stepsN[nStepsN - 1] + (locN - substepArray[ncellsN - (j + 2)]);
                                    }

                                    max_stepN = stepsN[nStepsN + ncellsN - 2] + ccN[i].Size;

                                    if (max_stepN < dimN)
                                    {
                                        stepsN[nStepsN + ncellsN - 1] = max_stepN;
                                    }
                                    else
                                    {
                                        stepsN[nStepsN + ncellsN - 1] = dimN;
                                    }

                                    nStepsN += ncellsN;

                                    // use existing cells if possible
                                    if( (base_cellN > locN) && ((locN / base_cellN) <= 0.6 ) )
                                    {
                                        stepsN[nStepsN - 2] = stepsN[nStepsN - 1];
                                        nStepsN--;
                                    }
                                }
                            }
                        }

                        // resolve the last reference point
                        base_cellN = ccN[i].Size;
                        bias_cellN = ccN[i].Bias;
                        max_cell = ccN[i].Limit;

                        // Second part of the pass: the span after point i, running to dimN for the
                        // last point, or covering point i's share of the next gap otherwise.
                        if (i == ccN.Length - 1)
                        {// last reference coordinate in array
                            if (ccN[i].Type == CBN)
                            {
                                // A CBN last point not at dimN gets the rest of the dimension
                                // filled forward from the last line, using substepArray[1] onward,
                                // so the smallest cell sits against the point.
                                if (ccN[i].Loc != dimN)
                                {
                                    locN = dimN - ccN[i].Loc;

                                    ncellsN = GetCellSteps(locN, base_cellN, bias_cellN,
                                        max_cell, out substepArray);


                                    stepsN = InsertArray(stepsN, nStepsN, ncellsN - 1, 0.0);

                                    for (j = 0; j < ncellsN - 1; j++)
                                    {
                                        stepsN[nStepsN + j] = stepsN[nStepsN - 1] + (substepArray[j + 1]);
                                    }



                                    nStepsN += ncellsN - 1;
                                }
                            }
                            // the last reference point is not on a constant head boundary
                            else
                            {
                                // Nothing is added when no more than half a cell remains before
                                // the end. The last cell then ends wherever the previous step put it.
                                if (dimN - ccN[i].Loc > ccN[i].Size / 2.0)
                                {

                                // Fills from the centred cell's right edge up to dimN, starting
                                // one bias step above Size.
                                locN = dimN - ccN[i].Loc - ccN[i].Size / 2.0;
                                base_cellN = ccN[i].Size * ccN[i].Bias;

                                ncellsN = GetCellSteps(locN, base_cellN, bias_cellN,
                                    max_cell, out substepArray);


                                stepsN = InsertArray(stepsN, nStepsN, ncellsN - 1, 0.0);

                                for (j = 0; j < ncellsN - 1; j++)
                                {
                                    stepsN[nStepsN + j] = stepsN[nStepsN - 1] + (substepArray[j + 1]);
                                }

                                nStepsN += ncellsN - 1;
                                }
                            }
                        }
                        else
                        {
                            // update base cell for intermediary steps and last step
                            stepWidth = ((ccN[i + 1].Loc - ccN[i].Loc) * bias_cellN) /
                                (bias_cellN + ccN[i + 1].Bias);

                            // stepWidth is point i's share of the gap forward to the next point;
                            // it and the share the next pass takes back add up to the whole gap.
                            if ((stepWidth - 0.0) > .00001)
                            {
                                if (ccN[i].Type == CBN)
                                {
                                    ncellsN = GetCellSteps(stepWidth, base_cellN, bias_cellN,
                                        max_cell, out substepArray);


                                    stepsN = InsertArray(stepsN, nStepsN, ncellsN - 1, 0.0);

                                    for (j = 0; j < ncellsN - 1; j++)
                                    {
                                        stepsN[nStepsN + j] = stepsN[nStepsN - 1] + (substepArray[j + 1]);
                                    }

                                    nStepsN += ncellsN - 1;
                                }
                                else
                                {
                                    locN = stepWidth - ccN[i].Size / 2.0;
                                    base_cellN = ccN[i].Size * ccN[i].Bias;
                                    // don't use existing cells if possible, i.e., if boundary to boundary is smaller than the
                                    // neighbor boundary cell plus its exension half way into an internal node, use cell remainder
                                    // rather than creating a new boundary cell.
                                    if ((base_cellN < locN) || (locN / base_cellN > 0.6))
                                    {
                                        ncellsN = GetCellSteps(locN, base_cellN, bias_cellN,
                                            max_cell, out substepArray);


                                        stepsN = InsertArray(stepsN, nStepsN, ncellsN - 1, 0.0);

                                        for (j = 0; j < ncellsN - 1; j++)
                                        {
                                            stepsN[nStepsN + j] = stepsN[nStepsN - 1] + (substepArray[j + 1]);
                                        }

                                        nStepsN += ncellsN - 1;
                                    }
                                    else
                                    {
                                        stepsN[nStepsN - 1] += locN;
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }


                // Steps are cell edges, so one fewer than nStepsN is the number of cells.
                return nStepsN -1;
            }

            /// <summary>
            /// A stable insertion sort using RefPoint's &gt; operator: points that compare equal
            /// keep their input order.
            /// </summary>
            private void SortRefPoints(ref RefPoint[] pts)
            {
                int numPts = pts.Length;

                for (int i = 1; i < numPts; ++i)
                {
                    RefPoint tmp = pts[i];
                    int j = i;

                    while ( (j > 0) && (pts[j - 1] > tmp))
                    {
                        pts[j] = pts[j - 1];

                        --j;
                    }

                    pts[j] = tmp;
                }
            }

            /// <summary>
            /// Returns the same array when pNewSize does not exceed its length. Otherwise returns a
            /// new array of size pNewSize, with the old values first and zeros after. A null input
            /// gives null.
            /// </summary>
            private double[] GrowArray(double[] pOldArray, int pNewSize)
            {
                int k = 0;
                double[] newArray = null;

                if (pOldArray != null)
                {
                    if (pNewSize <= pOldArray.Length)
                    {
                        newArray = pOldArray;
                    }
                    else
                    {
                        newArray = new double[pNewSize];

                        foreach (double oldValue in pOldArray)
                        {
                            newArray[k] = oldValue;
                            k++;
                        }
                    }
                }
                return newArray;
            }

            /// <summary>
            /// Returns a new array with numInsert copies of defaultVal at position, and the old
            /// entries from position onward shifted after them. For example, [0, 5] with position 1
            /// and two inserts gives [0, d, d, 5]. A null input gives null.
            /// </summary>
            private double[] InsertArray(double[] pOldArray, int position,
                int numInsert, double defaultVal)
            {
                int k = 0;
                int j = 0;
                double[] newArray = null;

                if (pOldArray != null)
                {
                    newArray = new double[pOldArray.Length];
                    newArray = GrowArray(newArray, newArray.Length + numInsert);

                    for (k = 0; k < position; ++k)
                    {
                        newArray[k] = pOldArray[k];
                    }

                    for (j = 0; j < numInsert; ++j)
                    {
                        newArray[k] = defaultVal;
                        ++k;
                    }

                    j = position;

                    for (; k < newArray.Length && j < pOldArray.Length; ++k, ++j)
                    {
                        newArray[k] = pOldArray[j];
                    }
                }

                return newArray;

            }

            /// <summary>
            /// Splits grid_dimN into cells that start at baseN and grow or shrink by biasN per
            /// cell. Growth stops when a cell passes limitN or the next cell no longer fits, and
            /// the remaining width is then spread evenly. substepsN receives the cumulative edges
            /// from 0, and the return value is their count, one more than the number of cells.
            /// </summary>
            private int GetCellSteps(double grid_dimN, double baseN, double biasN,
                double limitN, out double[] substepsN)
            {
                //
                // r = a l^n, where a - base cell, l - bias cell, n - nth cell
                // 1.  test for limit:  if we have l < 1 cells are getting smaller, l > 1
                // cell is growing.  Therefore, if l^n < len_limit for l < 1 and l^n > lenimit for l > 1
                // we've exceeded the limit expander and will use the max cell size
                //
                bool breakCheck;
                bool equalCells;
                int j;
                int cur_substeps;
                int substeps;
                int k;
                int i;
                double reverse_width;
                double excess_width = 0.0;
                double rtnc_widthN = 0.0;
                double max_step = 0.0;

                double newSubStep = 0.0;
                int ncellsN = 0;

                equalCells = false;

                // test if our width rule is at least consistent
                if (baseN > grid_dimN)
                {
                    // A base cell wider than the span gives a single cell that covers it: the
                    // edges are 0 and grid_dimN, and the return value is 2.
                    ncellsN = 1;
                    substepsN = new double[ncellsN + 1];
                    substepsN[0] = 0.0;
                    substepsN[ncellsN] = grid_dimN;
                }
                else
                {
                    // try to find the appropriate number of base width cells
                    cur_substeps = 1;
                    breakCheck = false;
                    rtnc_widthN = baseN;
                    // Counts how many geometric cells fit. For example, grid_dimN 10, baseN 1,
                    // biasN 2 and limitN 4 keep cells 1, 2 and 4, giving rtnc_widthN 7, and stop
                    // at 8, which passes the limit. excess_width holds the last cell added.
                    while (!breakCheck)
                    {
                        newSubStep = baseN * System.Math.Pow(biasN, cur_substeps);

                        // stop when the cell size reaches the limit or the next cell no longer fits
                        if( (biasN < 1.0 && newSubStep < limitN) ||
                            (biasN > 1.0 && newSubStep > limitN) ||
                            (rtnc_widthN + newSubStep > grid_dimN))
                        {
                            breakCheck = true;
                        }
                        else
                        {
                            cur_substeps++;
                            rtnc_widthN += newSubStep;
                            excess_width = newSubStep;
                        }
                    }

                    // Width left after the geometric run; in the example it is 3.
                    reverse_width = grid_dimN - rtnc_widthN;

                    // Check if previous substep divides cleanly into the reverse_width
                    // then a = dimension of grid / (cur_substeps), and ncells = cur_substeps
                    // i.e., grid is a regular grid 
                    if (System.Math.Abs(reverse_width) < GRID_TOLERANCE)
                    {
                        max_step = limitN;
                        ncellsN = cur_substeps;
                    }
                    else if (excess_width == 0 && grid_dimN / 2.0 <= limitN)
                    {
                        // This branch is reached when no growth step fitted, so excess_width is
                        // still 0. The span is then cut into two equal halves if a half is within
                        // the limit: grid_dimN 3, baseN 2, biasN 1.5 and limitN 4 give 1.5 and
                        // 1.5.
                        max_step = grid_dimN / 2.0;
                        baseN = max_step;
                        ncellsN = cur_substeps + 1;
                    }
                    else
                    {

                        // cur_substeps >= 2
                        substeps = (int)System.Math.Ceiling(reverse_width / limitN);

                        // substeps is the fewest cells of at most limitN that cover the rest. They
                        // follow the whole geometric run only if each is wider than its last cell
                        // (narrower when biasN < 1), so the sizes keep their trend. In the
                        // example, 3/1 = 3 is under 4, so the loop below gives cells back.
                        if (((biasN < 1.0) && (((reverse_width / substeps) - excess_width) < 0)) ||
                            ((biasN >= 1.0) && (((reverse_width / substeps) - excess_width) > 0)))
                        {
                            max_step = (reverse_width) / substeps;
                            ncellsN = cur_substeps + substeps;
                        }
                        else
                        {

                            // see if other substeps will fit
                            breakCheck = false;
                            // Gives back one geometric cell at a time, largest first, adding its
                            // width to the remainder and one to substeps, until the even size
                            // beats the cell that now ends the run. In the example, giving back
                            // the 4 makes 7/2 = 3.5 > 2, so the cells are 1, 2, 3.5 and 3.5.
                            k = cur_substeps - 2;

                            while (!breakCheck && k >= 0)
                            {
                                excess_width = baseN * System.Math.Pow(biasN, k + 1);
                                newSubStep = baseN * System.Math.Pow(biasN, k);

                                reverse_width += excess_width;
                                ++substeps;

                                if (((biasN < 1.0) && (((reverse_width / substeps) - newSubStep) < 0)) ||
                                    ((biasN >= 1.0) && (((reverse_width / substeps) - newSubStep) > 0)))
                                {
                                    max_step = reverse_width / substeps;
                                    // The count is k + 1 kept geometric cells plus substeps even
                                    // ones: 2 + 2 = 4 in the example.
                                    ncellsN = k + substeps + 1;
                                    breakCheck = true;
                                }
                                else
                                {
                                    --k;
                                }
                            }

                            // all cells must be remaining cells, tack
                            // them on
                            if (k < 0)
                            {
                                // No geometric cell could be kept, so all substeps + 1 cells share
                                // the same width, including the first.
                                equalCells = true;
                                max_step = grid_dimN / (substeps + 1);
                                baseN = max_step;
                                ncellsN = substeps + 1;
                            }
                        }
                    }

                    j = 0;


                    newSubStep = 0.0;

                    // Second pass writes the edges. The first cell is baseN, and later cells are
                    // baseN * biasN^i until that value reaches max_step in the bias direction;
                    // after that each cell adds max_step.
                    substepsN = new double[ncellsN + 1];
                    for (i = 0; i <= ncellsN; ++i)
                    {
                        // base grid starts away from wall - 
                        // beginning of first substep
                        substepsN[j] = newSubStep;
                        ++j;
                        if(i == 0)
                        {
                            newSubStep += baseN;
                        }
                        else if(equalCells)
                        {
                            // if all cells can be interior cells, all
                            // of the cells are equal, i.e., system doesn't fit
                            // into a geometric series, set all cells equal
                            newSubStep += max_step;
                        }
                        else
                        {
                            
                            excess_width = baseN * System.Math.Pow(biasN, i);

                            if(((biasN < 1.0) && (excess_width > max_step)) ||
                                ((biasN >= 1.0) && excess_width < max_step))
                            {
                                newSubStep += excess_width;
                            }
                            // number of substeps is ready for exponential distribution
                            else
                            {
                                newSubStep += max_step;
                            }
                        }
                    }
                }

                return ncellsN + 1;
            }
        }
    }
}
