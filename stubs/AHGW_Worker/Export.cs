// Stand-in for the native worker library AHGW_Worker.dll: the functions that write the MODFLOW
// input files of the export tools. Each receives the tables (ITable) and the field indexes its
// tool resolved, the file name, the comments of the tool's comments value table (rows separated by
// ';', items with spaces in '...'), and the tool's IGPMessages and ITrackCancel. numi, numj and
// numk are the numbers of rows, columns and layers.
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Geodatabase;
using static AHGW_Worker.ExportTables;

namespace AHGW_Worker
{
    public static partial class Worker
    {
        /// <summary>
        /// Writes the MODFLOW discretization (DIS) file szFilename: the lines of szComments as
        /// comments; NLAY NROW NCOL NPER ITMUNI LENUNI from nlay, nrow, ncol, itmuni, lenuni and the
        /// number of a_StressPeriods rows; LAYCBD of each layer from a_DISLayers; DELR from the
        /// a_DELRC rows of direction "R" and DELC from those of direction "C" (NUM 1-based, WIDTH);
        /// the Top array from a_TopElev by IJK (cell id (k-1)*NROW*NCOL + (i-1)*NCOL + j) with the
        /// layer's AM_TOPELEV multiplier; each layer's BOTM array, and BOTMELEVCBD below a layer
        /// with a confining bed, from a_BotmElev by IJK with the AM_BOTMELEV / AM_BOTMELEVCBD
        /// multipliers; then one PERLEN NSTP TSMULT SS/TR line per stress period by SPID. The
        /// idx_ arguments are the field indexes in their tables. Messages go to a_Message
        /// (IGPMessages); a_TrackCancel (ITrackCancel) may stop the run. False when the file
        /// could not be written.
        /// </summary>
        public static bool fnExportDisFile(string szFilename, string szComments, int nlay, int nrow,
            int ncol, int itmuni, int lenuni, object a_DELRC, int idx_drc_direction, int idx_drc_num,
            int idx_drc_width, object a_TopElev, int idx_top_IJK, int idx_top_topelev, object a_BotmElev,
            int idx_btm_IJK, int idx_btm_botmelev, int idx_btm_botmelevcbd, object a_DISLayers,
            int idx_dsl_layer, int idx_dsl_laycbd, int idx_dsl_am_topelev, int idx_dsl_am_botmelev,
            int idx_dsl_am_botmelevcbd, object a_StressPeriods, int idx_spr_SPID, int idx_spr_PERLEN,
            int idx_spr_NSTP, int idx_spr_TSMULT, int idx_spr_SSorTr, object a_TrackCancel, object a_Message)
        {
            if (!Need(a_Message, a_DELRC, "DELRC", "DIRECTION NUM WIDTH", idx_drc_direction, idx_drc_num, idx_drc_width)
                || !Need(a_Message, a_TopElev, "TOPELEV", "IJK TOPELEV", idx_top_IJK, idx_top_topelev)
                || !Need(a_Message, a_BotmElev, "BOTMELEV", "IJK BOTMELEV", idx_btm_IJK, idx_btm_botmelev)
                || !Need(a_Message, a_DISLayers, "DISLAYERS", "LAYER LAYCBD", idx_dsl_layer, idx_dsl_laycbd)
                || !Need(a_Message, a_StressPeriods, "STRESSPERIODS", "SPID PERLEN NSTP TSMULT SSORTR", idx_spr_SPID, idx_spr_PERLEN, idx_spr_NSTP, idx_spr_TSMULT, idx_spr_SSorTr))
                return false;
            List<IRow> layers = Rows(a_DISLayers), periods = OrderBy(Rows(a_StressPeriods), idx_spr_SPID), delrc = Rows(a_DELRC);
            var delr = new double[ncol];
            var delc = new double[nrow];
            foreach (IRow r in delrc)
            {
                string dir = S(r, idx_drc_direction).ToUpperInvariant();
                int num = I(r, idx_drc_num);
                if (dir == "R" && num >= 1 && num <= ncol) delr[num - 1] = D(r, idx_drc_width);
                if (dir == "C" && num >= 1 && num <= nrow) delc[num - 1] = D(r, idx_drc_width);
            }
            int[] laycbd = new int[nlay];
            for (int k = 1; k <= nlay; k++) laycbd[k - 1] = I(Find(layers, idx_dsl_layer, k), idx_dsl_laycbd);
            double[][] top = LayerArrays(Rows(a_TopElev), idx_top_IJK, idx_top_topelev, nlay, nrow, ncol);
            List<IRow> botm = Rows(a_BotmElev);
            double[][] bot = LayerArrays(botm, idx_btm_IJK, idx_btm_botmelev, nlay, nrow, ncol);
            double[][] cbd = idx_btm_botmelevcbd < 0 ? null : LayerArrays(botm, idx_btm_IJK, idx_btm_botmelevcbd, nlay, nrow, ncol);
            if (laycbd.Any(c => c != 0) && cbd == null)
                return Need(a_Message, a_BotmElev, "BOTMELEV", "BOTMELEVCBD", -1);
            using (var file = new ModflowFile(szFilename, szComments))
            {
                file.Line(nlay, nrow, ncol, periods.Count, itmuni, lenuni);
                file.Line(laycbd.Cast<object>().ToArray());
                file.RealArray(delr, ncol, 1);
                file.RealArray(delc, nrow, 1);
                file.RealArray(top[0], ncol, Mult(layers, idx_dsl_layer, 1, idx_dsl_am_topelev));
                for (int k = 1; k <= nlay; k++)
                {
                    if (!Go(a_TrackCancel)) return false;
                    file.RealArray(bot[k - 1], ncol, Mult(layers, idx_dsl_layer, k, idx_dsl_am_botmelev));
                    if (laycbd[k - 1] != 0) file.RealArray(cbd[k - 1], ncol, Mult(layers, idx_dsl_layer, k, idx_dsl_am_botmelevcbd));
                }
                foreach (IRow sp in periods)
                    file.Line(D(sp, idx_spr_PERLEN), I(sp, idx_spr_NSTP), D(sp, idx_spr_TSMULT, 1),
                        S(sp, idx_spr_SSorTr).ToUpperInvariant().StartsWith("T") ? "TR" : "SS");
            }
            return true;
        }

        /// <summary>
        /// Writes the MODFLOW basic package (BAS6) file szFilename: the headings szHeading1 and
        /// szHeading2 and the lines of szComments as comments, the OPTIONS line szOptions, the
        /// IBOUND array of each of the numk layers (numi rows by numj columns) from a_BasicTable by
        /// IJK with the layer's AM_IBOUND multiplier from a_BasicArrayMultTable (by LAYER), HNOFLO
        /// dHNOFLO, then each layer's STRT array with its AM_STRT multiplier. FREE joins the
        /// options when they lack it, so that MODFLOW reads the files in free format. The idx_ arguments
        /// are the field indexes in their tables. Messages go to a_Message; a_TrackCancel may stop
        /// the run. False when the file could not be written.
        /// </summary>
        public static bool fnExportBasic(object a_BasicTable, object a_BasicArrayMultTable,
            string szFilename, string szHeading1, string szHeading2, string szComments, string szOptions,
            int numi, int numj, int numk, int idx_bas_IJK, int idx_bas_IBOUND, int idx_bas_STRT,
            int idx_bam_AM_IBOUND, int idx_bam_AM_STRT, int idx_bam_Layer, double dHNOFLO,
            object a_TrackCancel, object a_Message)
        {
            if (!Need(a_Message, a_BasicTable, "BASIC", "IJK IBOUND STRT", idx_bas_IJK, idx_bas_IBOUND, idx_bas_STRT))
                return false;
            List<IRow> mults = a_BasicArrayMultTable is ITable ? Rows(a_BasicArrayMultTable) : new List<IRow>();
            List<IRow> rows = Rows(a_BasicTable);
            double[][] ibound = LayerArrays(rows, idx_bas_IJK, idx_bas_IBOUND, numk, numi, numj);
            double[][] strt = LayerArrays(rows, idx_bas_IJK, idx_bas_STRT, numk, numi, numj);
            // The package is read in free format only when its options say FREE.
            string options = (szOptions ?? "").Trim();
            if (!options.ToUpperInvariant().Split(' ').Contains("FREE")) options = (options + " FREE").Trim();
            using (var file = new ModflowFile(szFilename, szComments, szHeading1, szHeading2))
            {
                file.Line(options);
                for (int k = 1; k <= numk; k++)
                {
                    if (!Go(a_TrackCancel)) return false;
                    file.IntArray(Ints(ibound[k - 1]), numj, (int)Mult(mults, idx_bam_Layer, k, idx_bam_AM_IBOUND));
                }
                file.Line(dHNOFLO);
                for (int k = 1; k <= numk; k++)
                    file.RealArray(strt[k - 1], numj, Mult(mults, idx_bam_Layer, k, idx_bam_AM_STRT));
            }
            return true;
        }

        /// <summary>
        /// Writes the MODFLOW block-centered flow (BCF6) file szFilename for numk layers of numi
        /// rows by numj columns: the lines of szComments as comments; IBCFCB HDRY IWDFLG WETFCT
        /// IWETIT IHDWET; Ltype (LAYAVG*10+LAYCON) and TRPY of each layer from a_BCFLayers; then for
        /// each layer the arrays it needs from a_BCFProperties by IJK, each with its AM_ multiplier
        /// from a_BCFLayers: Sf1 when a stress period of a_StressPeriods is transient (SSORTR),
        /// Tran or HY by LAYCON, Vcont above the bottom layer, Sf2 and WETDRY where the layer type
        /// and IWDFLG call for them. Messages go to a_Message; a_TrackCancel may stop the run.
        /// False when the file could not be written.
        /// </summary>
        public static bool fnExportPackageBCF(string szFilename, string szComments, int numi, int numj,
            int numk, int IBCFCB, double HDRY, int IWDFLG, double WETFCT, int IWETIT, int IHDWET,
            object a_BCFProperties, int idx_bcp_ijk, int idx_bcp_hy, int idx_bcp_tran, int idx_bcp_vcont,
            int idx_bcp_sf1, int idx_bcp_sf2, int idx_bcp_wetdry, object a_BCFLayers, int idx_bcl_layer,
            int idx_bcl_layavg, int idx_bcl_laycon, int idx_bcl_trpy, int idx_bcl_am_sf1,
            int idx_bcl_am_tran, int idx_bcl_am_hy, int idx_bcl_am_vcont, int idx_bcl_am_sf2,
            int idx_bcl_am_wetdry, object a_StressPeriods, int idx_spd_ssortr, object a_TrackCancel,
            object a_Message)
        {
            if (!Need(a_Message, a_BCFProperties, "BCFPROPERTIES", "IJK HY TRAN VCONT SF1 SF2 WETDRY", idx_bcp_ijk, idx_bcp_hy, idx_bcp_tran, idx_bcp_vcont, idx_bcp_sf1, idx_bcp_sf2, idx_bcp_wetdry)
                || !Need(a_Message, a_BCFLayers, "BCFLAYERS", "LAYER LAYAVG LAYCON TRPY", idx_bcl_layer, idx_bcl_layavg, idx_bcl_laycon, idx_bcl_trpy))
                return false;
            List<IRow> layers = Rows(a_BCFLayers), props = Rows(a_BCFProperties);
            bool transient = Transient(a_StressPeriods, idx_spd_ssortr);
            IRow[] lay = Enumerable.Range(1, numk).Select(k => Find(layers, idx_bcl_layer, k)).ToArray();
            if (lay.Contains(null)) { Error(a_Message, "The BCFLAYERS table lacks a row for each layer."); return false; }
            Func<int, double[][]> arrays = idx => LayerArrays(props, idx_bcp_ijk, idx, numk, numi, numj);
            double[][] sf1 = arrays(idx_bcp_sf1), tran = arrays(idx_bcp_tran), hy = arrays(idx_bcp_hy),
                vcont = arrays(idx_bcp_vcont), sf2 = arrays(idx_bcp_sf2), wetdry = arrays(idx_bcp_wetdry);
            using (var file = new ModflowFile(szFilename, szComments))
            {
                file.Line(IBCFCB, HDRY, IWDFLG, WETFCT, IWETIT, IHDWET);
                file.Line(lay.Select(r => (object)(I(r, idx_bcl_layavg) * 10 + I(r, idx_bcl_laycon))).ToArray());
                file.RealArray(lay.Select(r => D(r, idx_bcl_trpy, 1)).ToArray(), numk, 1);
                for (int k = 0; k < numk; k++)
                {
                    if (!Go(a_TrackCancel)) return false;
                    int laycon = I(lay[k], idx_bcl_laycon);
                    if (transient) file.RealArray(sf1[k], numj, D(lay[k], idx_bcl_am_sf1, 1));
                    if (laycon == 0 || laycon == 2) file.RealArray(tran[k], numj, D(lay[k], idx_bcl_am_tran, 1));
                    else file.RealArray(hy[k], numj, D(lay[k], idx_bcl_am_hy, 1));
                    if (k < numk - 1) file.RealArray(vcont[k], numj, D(lay[k], idx_bcl_am_vcont, 1));
                    if (transient && (laycon == 2 || laycon == 3)) file.RealArray(sf2[k], numj, D(lay[k], idx_bcl_am_sf2, 1));
                    if (IWDFLG != 0 && (laycon == 1 || laycon == 3)) file.RealArray(wetdry[k], numj, D(lay[k], idx_bcl_am_wetdry, 1));
                }
            }
            return true;
        }

        /// <summary>
        /// Writes the MODFLOW layer-property flow (LPF) file szFilename for numk layers of numi rows
        /// by numj columns: the lines of szComments as comments; ILPFCB HDRY NPLPF(0); the LAYTYP,
        /// LAYAVG, CHANI, LAYVKA and LAYWET lines from a_LPFLayers; WETFCT IWETIT IHDWET from
        /// a_LPFVars when a layer is wettable; then for each layer HK, HANI (CHANI not above 0),
        /// VKA, Ss and Sy (when a period of a_StressPeriods is transient), VKCB (when a_DISLayers
        /// gives the layer a confining bed) and WETDRY from a_LPFProperties by IJK, each with its
        /// AM_ multiplier from a_LPFLayers. Messages go to a_Message; a_TrackCancel may stop the
        /// run. False when the file could not be written.
        /// </summary>
        public static bool fnExportPackageLPF(string szFilename, string szComments, int numi, int numj,
            int numk, int nILPFCB, double dHDRY, object a_DISLayers, int idx_dsl_layers, int idx_dsl_laycbd,
            object a_StressPeriods, int idx_spd_ssortr, object a_LPFLayers, int idx_lpl_layer,
            int idx_lpl_laytyp, int idx_lpl_layavg, int idx_lpl_chani, int idx_lpl_layvka,
            int idx_lpl_laywet, int idx_lpl_am_hk, int idx_lpl_am_hani, int idx_lpl_am_vka,
            int idx_lpl_am_ss, int idx_lpl_am_sy, int idx_lpl_am_wetdry, int idx_lpl_am_vkcb,
            object a_LPFProperties, int idx_lpp_ijk, int idx_lpp_hk, int idx_lpp_hani, int idx_lpp_vka,
            int idx_lpp_ss, int idx_lpp_sy, int idx_lpp_wetdry, int idx_lpp_vkcb, object a_LPFVars,
            int idx_lpv_wetfct, int idx_lpv_iwetit, int idx_lpv_ihdwet, object a_TrackCancel,
            object a_Message)
        {
            return WriteLPF(szFilename, szComments, numi, numj, numk, nILPFCB, dHDRY, a_DISLayers, idx_dsl_layers, idx_dsl_laycbd,
                a_StressPeriods, idx_spd_ssortr, a_LPFLayers, idx_lpl_layer, idx_lpl_laytyp, idx_lpl_layavg, idx_lpl_chani,
                idx_lpl_layvka, idx_lpl_laywet, idx_lpl_am_hk, idx_lpl_am_hani, idx_lpl_am_vka, idx_lpl_am_ss, idx_lpl_am_sy,
                idx_lpl_am_wetdry, idx_lpl_am_vkcb, a_LPFProperties, idx_lpp_ijk, idx_lpp_hk, idx_lpp_hani, idx_lpp_vka,
                idx_lpp_ss, idx_lpp_sy, idx_lpp_wetdry, idx_lpp_vkcb, a_LPFVars, idx_lpv_wetfct, idx_lpv_iwetit, idx_lpv_ihdwet,
                null, a_TrackCancel, a_Message);
        }

        /// <summary>
        /// Writes the LPF file szFilename as fnExportPackageLPF does, with the parameters of
        /// a_Params (PARAMID PARNAM PARTYPE PARVAL) that define LPF arrays: NPLPF is their number,
        /// and each is written as PARNAM PARTYP Parval NCLU followed by its clusters (Layer Mltarr
        /// Zonarr IZ) from a_Clusters of its instances in a_ParInstances, the multiplier and zone
        /// array names from a_MultNames and a_ZoneNames and the zone numbers from a_IZ; an array
        /// that parameters define is written as its print code only. Messages go to a_Message;
        /// a_TrackCancel may stop the run. False when the file could not be written.
        /// </summary>
        public static bool fnExportPackageLPFParams(string szFilename, string szComments, int numi, int numj,
            int numk, int nILPFCB, double dHDRY, object a_DISLayers, int idx_dsl_layers, int idx_dsl_laycbd,
            object a_StressPeriods, int idx_spd_ssortr, object a_LPFLayers, int idx_lpl_layer,
            int idx_lpl_laytyp, int idx_lpl_layavg, int idx_lpl_chani, int idx_lpl_layvka,
            int idx_lpl_laywet, int idx_lpl_am_hk, int idx_lpl_am_hani, int idx_lpl_am_vka,
            int idx_lpl_am_ss, int idx_lpl_am_sy, int idx_lpl_am_wetdry, int idx_lpl_am_vkcb,
            object a_LPFProperties, int idx_lpp_ijk, int idx_lpp_hk, int idx_lpp_hani, int idx_lpp_vka,
            int idx_lpp_ss, int idx_lpp_sy, int idx_lpp_wetdry, int idx_lpp_vkcb, object a_LPFVars,
            int idx_lpv_wetfct, int idx_lpv_iwetit, int idx_lpv_ihdwet, object a_Params, int idx_par_paramid,
            int idx_par_parnam, int idx_par_partype, int idx_par_parval, object a_ParInstances,
            int idx_pin_parinstid, int idx_pin_paramid, object a_Clusters, int idx_clu_clusterid,
            int idx_clu_parinstid, int idx_clu_zoneid, int idx_clu_multid, int idx_clu_layer,
            object a_MultNames, int idx_mnm_multid, int idx_mnm_multname, object a_ZoneNames,
            int idx_znm_zoneid, int idx_znm_zonename, object a_IZ, int idx_iz_clusterid, int idx_iz_iz,
            object a_TrackCancel, object a_Message)
        {
            if (!NeedParameters(a_Message, a_Params, idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval,
                    a_ParInstances, idx_pin_parinstid, idx_pin_paramid, a_Clusters, idx_clu_clusterid, idx_clu_parinstid,
                    idx_clu_zoneid, idx_clu_multid, a_MultNames, idx_mnm_multid, idx_mnm_multname, a_ZoneNames,
                    idx_znm_zoneid, idx_znm_zonename, a_IZ, idx_iz_clusterid, idx_iz_iz)
                || !Need(a_Message, a_Clusters, "CLUSTERS", "LAYER", idx_clu_layer))
                return false;
            Func<ModflowFile, bool, List<Parameter>> parameters = (file, write) => WriteParameters(file, t => LpfTypes.Contains(t), true,
                a_Params, idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval, a_ParInstances, idx_pin_parinstid,
                idx_pin_paramid, a_Clusters, idx_clu_clusterid, idx_clu_parinstid, idx_clu_zoneid, idx_clu_multid, idx_clu_layer,
                a_MultNames, idx_mnm_multid, idx_mnm_multname, a_ZoneNames, idx_znm_zoneid, idx_znm_zonename, a_IZ,
                idx_iz_clusterid, idx_iz_iz, write);
            return WriteLPF(szFilename, szComments, numi, numj, numk, nILPFCB, dHDRY, a_DISLayers, idx_dsl_layers, idx_dsl_laycbd,
                a_StressPeriods, idx_spd_ssortr, a_LPFLayers, idx_lpl_layer, idx_lpl_laytyp, idx_lpl_layavg, idx_lpl_chani,
                idx_lpl_layvka, idx_lpl_laywet, idx_lpl_am_hk, idx_lpl_am_hani, idx_lpl_am_vka, idx_lpl_am_ss, idx_lpl_am_sy,
                idx_lpl_am_wetdry, idx_lpl_am_vkcb, a_LPFProperties, idx_lpp_ijk, idx_lpp_hk, idx_lpp_hani, idx_lpp_vka,
                idx_lpp_ss, idx_lpp_sy, idx_lpp_wetdry, idx_lpp_vkcb, a_LPFVars, idx_lpv_wetfct, idx_lpv_iwetit, idx_lpv_ihdwet,
                parameters, a_TrackCancel, a_Message);
        }

        /// <summary>
        /// Writes a MODFLOW list package (RIV, DRN, GHB, WEL or CHD) file szFilename from
        /// a_ListBcTable: the lines of szComments as comments; MXACT, the cell-by-cell flag from
        /// the idx_cbf_flag field of a_CBFlags (none when a_CBFlags is null, as for CHD) and AUX
        /// with the names of the nNumAux AuxFields; then for each stress period of a_StressPeriods
        /// by SPID: ITMP (the number of rows with that SPID) and one line Layer Row Column per row,
        /// the cell from IJK (numi rows, numj columns, numk layers), followed by the nNumPrimary
        /// PrimaryFields and the AuxFields values. Messages go to a_Message; a_TrackCancel may stop
        /// the run. False when the file could not be written or an auxiliary field index is -1
        /// (a name the table lacks).
        /// </summary>
        public static bool fnExportListBc(string szFilename, string szComments, int numi, int numj, int numk,
            object a_ListBcTable, int idx_lbc_ijk, int idx_lbc_spid, int[] PrimaryFields, int nNumPrimary,
            int[] AuxFields, int nNumAux, object a_CBFlags, int idx_cbf_flag, object a_StressPeriods,
            int idx_spd_spid, object a_Message, object a_TrackCancel)
        {
            if (!Need(a_Message, a_ListBcTable, "package", "IJK SPID", idx_lbc_ijk, idx_lbc_spid)
                || !Need(a_Message, a_StressPeriods, "STRESSPERIODS", "SPID", idx_spd_spid))
                return false;
            ITable table = (ITable)a_ListBcTable;
            int[] primary = (PrimaryFields ?? new int[0]).Take(nNumPrimary).ToArray();
            int[] aux = (AuxFields ?? new int[0]).Take(nNumAux).ToArray();
            if (primary.Contains(-1)) { Error(a_Message, "The package table lacks a value field."); return false; }
            if (aux.Contains(-1)) { Error(a_Message, "An auxiliary field is not a field of the package table."); return false; }
            if (a_CBFlags != null && !Need(a_Message, a_CBFlags, "CBFlags", "flag", idx_cbf_flag)) return false;
            List<IRow> rows = Rows(a_ListBcTable);
            var periods = OrderBy(Rows(a_StressPeriods), idx_spd_spid)
                .Select(sp => rows.Where(r => D(r, idx_lbc_spid) == D(sp, idx_spd_spid)).ToList()).ToList();
            var head = new List<object> { periods.Count == 0 ? 0 : periods.Max(p => p.Count) };
            if (a_CBFlags != null) head.Add(Rows(a_CBFlags).Select(r => I(r, idx_cbf_flag)).FirstOrDefault());
            foreach (int a in aux) head.AddRange(new object[] { "AUX", table.Fields.get_Field(a).Name });
            using (var file = new ModflowFile(szFilename, szComments))
            {
                file.Line(head.ToArray());
                foreach (List<IRow> cells in periods)
                {
                    if (!Go(a_TrackCancel)) return false;
                    file.Line(cells.Count, 0);
                    foreach (IRow r in cells)
                    {
                        Cell(I(r, idx_lbc_ijk), numi, numj, out int k, out int i, out int j);
                        file.Line(new object[] { k, i, j }.Concat(primary.Concat(aux).Select(f => V(r, f))).ToArray());
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Writes the MODFLOW evapotranspiration (EVT) file szFilename: the lines of szComments as
        /// comments; NEVTOP IEVTCB; then for each stress period of a_StressPeriods by SPID its
        /// INSURF INEVTR INEXDP INIEVT flags and, for each flag not below 0, the SURF, EVTR and
        /// EXDP arrays (and IEVT when NEVTOP is 2) of numi rows by numj columns from the
        /// a_EVTArrays rows of that SPID by IJ, each with its AM_ multiplier from the
        /// a_EVTArrayMult row of that SPID. Messages go to a_Message; a_TrackCancel may stop the
        /// run. False when the file could not be written.
        /// </summary>
        public static bool fnExportPackageEVT(string szFilename, string szComments, int nNEVTOP, int nIEVTCB,
            int numi, int numj, int numk, object a_EVTArrays, int idx_eva_ij, int idx_eva_spid,
            int idx_eva_surf, int idx_eva_evtr, int idx_eva_expd, int idx_eva_ievt, object a_EVTArrayMult,
            int idx_evm_spid, int idx_evm_am_surf, int idx_evm_am_evtr, int idx_evm_am_expd,
            int idx_evm_am_ievt, object a_StressPeriods, int idx_spd_spid, int idx_spd_evt_insurf,
            int idx_spd_evt_inevtr, int idx_spd_evt_inexdp, int idx_spd_evt_inievt, object a_Message,
            object a_TrackCancel)
        {
            return WriteEVT(szFilename, szComments, nNEVTOP, nIEVTCB, numi, numj, a_EVTArrays, idx_eva_ij, idx_eva_spid,
                idx_eva_surf, idx_eva_evtr, idx_eva_expd, idx_eva_ievt, a_EVTArrayMult, idx_evm_spid, idx_evm_am_surf,
                idx_evm_am_evtr, idx_evm_am_expd, idx_evm_am_ievt, a_StressPeriods, idx_spd_spid, idx_spd_evt_insurf,
                idx_spd_evt_inevtr, idx_spd_evt_inexdp, idx_spd_evt_inievt, null, a_Message, a_TrackCancel);
        }

        /// <summary>
        /// Writes the EVT file szFilename as fnExportPackageEVT does, with the EVT parameters of
        /// a_Params: NPEVT and each parameter's PARNAM PARTYP Parval NCLU with its clusters
        /// (Mltarr Zonarr IZ) from a_Clusters, a_ParInstances, a_MultNames, a_ZoneNames and a_IZ;
        /// in each stress period INEVTR is the number of parameters, followed by their names.
        /// Messages go to a_Message; a_TrackCancel may stop the run. False when the file could not
        /// be written.
        /// </summary>
        public static bool fnExportPackageEVTParams(string szFilename, string szComments, int nNEVTOP,
            int nIEVTCB, int numi, int numj, int numk, object a_EVTArrays, int idx_eva_ij, int idx_eva_spid,
            int idx_eva_surf, int idx_eva_evtr, int idx_eva_expd, int idx_eva_ievt, object a_EVTArrayMult,
            int idx_evm_spid, int idx_evm_am_surf, int idx_evm_am_evtr, int idx_evm_am_expd,
            int idx_evm_am_ievt, object a_StressPeriods, int idx_spd_spid, int idx_spd_evt_insurf,
            int idx_spd_evt_inevtr, int idx_spd_evt_inexdp, int idx_spd_evt_inievt, object a_Params,
            int idx_par_paramid, int idx_par_parnam, int idx_par_partype, int idx_par_parval,
            object a_ParInstances, int idx_pin_parinstid, int idx_pin_paramid, object a_Clusters,
            int idx_clu_clusterid, int idx_clu_parinstid, int idx_clu_zoneid, int idx_clu_multid,
            object a_MultNames, int idx_mnm_multid, int idx_mnm_multname, object a_ZoneNames,
            int idx_znm_zoneid, int idx_znm_zonename, object a_IZ, int idx_iz_clusterid, int idx_iz_iz,
            object a_Message, object a_TrackCancel)
        {
            if (!NeedParameters(a_Message, a_Params, idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval,
                    a_ParInstances, idx_pin_parinstid, idx_pin_paramid, a_Clusters, idx_clu_clusterid, idx_clu_parinstid,
                    idx_clu_zoneid, idx_clu_multid, a_MultNames, idx_mnm_multid, idx_mnm_multname, a_ZoneNames,
                    idx_znm_zoneid, idx_znm_zonename, a_IZ, idx_iz_clusterid, idx_iz_iz))
                return false;
            Func<ModflowFile, bool, List<Parameter>> parameters = (file, write) => WriteParameters(file, t => t == "EVT", false,
                a_Params, idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval, a_ParInstances, idx_pin_parinstid,
                idx_pin_paramid, a_Clusters, idx_clu_clusterid, idx_clu_parinstid, idx_clu_zoneid, idx_clu_multid, -1,
                a_MultNames, idx_mnm_multid, idx_mnm_multname, a_ZoneNames, idx_znm_zoneid, idx_znm_zonename, a_IZ,
                idx_iz_clusterid, idx_iz_iz, write);
            return WriteEVT(szFilename, szComments, nNEVTOP, nIEVTCB, numi, numj, a_EVTArrays, idx_eva_ij, idx_eva_spid,
                idx_eva_surf, idx_eva_evtr, idx_eva_expd, idx_eva_ievt, a_EVTArrayMult, idx_evm_spid, idx_evm_am_surf,
                idx_evm_am_evtr, idx_evm_am_expd, idx_evm_am_ievt, a_StressPeriods, idx_spd_spid, idx_spd_evt_insurf,
                idx_spd_evt_inevtr, idx_spd_evt_inexdp, idx_spd_evt_inievt, parameters, a_Message, a_TrackCancel);
        }

        /// <summary>
        /// Writes the MODFLOW recharge (RCH) file szFilename: the lines of szComments as
        /// comments; NRCHOP IRCHCB; then for each stress period of a_StressPeriods by SPID its
        /// INRECH INIRCH flags, the RECH array of numi rows by numj columns from the a_RCHArrays
        /// rows of that SPID by IJ with the AM_RECH multiplier of the a_RCHArrayMult row of that
        /// SPID, and IRCH with AM_IRCH when NRCHOP is 2. Messages go to a_Message; a_TrackCancel
        /// may stop the run. False when the file could not be written.
        /// </summary>
        public static bool fnExportPackageRecharge(string szFilename, string szComments, int nNRCHOP,
            int nIRCHCB, int numi, int numj, int numk, object a_RCHArrays, int idx_rca_ij, int idx_rca_spid,
            int idx_rca_rech, int idx_rca_irch, object a_RCHArrayMult, int idx_rcm_spid, int idx_rcm_am_rech,
            int idx_rcm_am_irch, object a_StressPeriods, int idx_spd_spid, int idx_spd_rch_inrech,
            int idx_spd_rch_inirch, object a_Message, object a_TrackCancel)
        {
            return WriteRCH(szFilename, szComments, nNRCHOP, nIRCHCB, numi, numj, a_RCHArrays, idx_rca_ij, idx_rca_spid,
                idx_rca_rech, idx_rca_irch, a_RCHArrayMult, idx_rcm_spid, idx_rcm_am_rech, idx_rcm_am_irch, a_StressPeriods,
                idx_spd_spid, idx_spd_rch_inrech, idx_spd_rch_inirch, null, a_Message, a_TrackCancel);
        }

        /// <summary>
        /// Writes the RCH file szFilename as fnExportPackageRecharge does, with the RCH
        /// parameters of a_Params: NPRCH and each parameter's PARNAM PARTYP Parval NCLU with its
        /// clusters from a_Clusters, a_ParInstances, a_MultNames, a_ZoneNames and a_IZ; in each
        /// stress period INRECH is the number of parameters, followed by their names. Messages go
        /// to a_Message; a_TrackCancel may stop the run. False when the file could not be
        /// written.
        /// </summary>
        public static bool fnExportPackageRCHParams(string szFilename, string szComments, int nNRCHOP,
            int nIRCHCB, int numi, int numj, int numk, object a_RCHArrays, int idx_rca_ij, int idx_rca_spid,
            int idx_rca_rech, int idx_rca_irch, object a_RCHArrayMult, int idx_rcm_spid, int idx_rcm_am_rech,
            int idx_rcm_am_irch, object a_StressPeriods, int idx_spd_spid, int idx_spd_rch_inrech,
            int idx_spd_rch_inirch, object a_Params, int idx_par_paramid, int idx_par_parnam,
            int idx_par_partype, int idx_par_parval, object a_ParInstances, int idx_pin_parinstid,
            int idx_pin_paramid, object a_Clusters, int idx_clu_clusterid, int idx_clu_parinstid,
            int idx_clu_zoneid, int idx_clu_multid, object a_MultNames, int idx_mnm_multid,
            int idx_mnm_multname, object a_ZoneNames, int idx_znm_zoneid, int idx_znm_zonename, object a_IZ,
            int idx_iz_clusterid, int idx_iz_iz, object a_Message, object a_TrackCancel)
        {
            if (!NeedParameters(a_Message, a_Params, idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval,
                    a_ParInstances, idx_pin_parinstid, idx_pin_paramid, a_Clusters, idx_clu_clusterid, idx_clu_parinstid,
                    idx_clu_zoneid, idx_clu_multid, a_MultNames, idx_mnm_multid, idx_mnm_multname, a_ZoneNames,
                    idx_znm_zoneid, idx_znm_zonename, a_IZ, idx_iz_clusterid, idx_iz_iz))
                return false;
            Func<ModflowFile, bool, List<Parameter>> parameters = (file, write) => WriteParameters(file, t => t == "RCH", false,
                a_Params, idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval, a_ParInstances, idx_pin_parinstid,
                idx_pin_paramid, a_Clusters, idx_clu_clusterid, idx_clu_parinstid, idx_clu_zoneid, idx_clu_multid, -1,
                a_MultNames, idx_mnm_multid, idx_mnm_multname, a_ZoneNames, idx_znm_zoneid, idx_znm_zonename, a_IZ,
                idx_iz_clusterid, idx_iz_iz, write);
            return WriteRCH(szFilename, szComments, nNRCHOP, nIRCHCB, numi, numj, a_RCHArrays, idx_rca_ij, idx_rca_spid,
                idx_rca_rech, idx_rca_irch, a_RCHArrayMult, idx_rcm_spid, idx_rcm_am_rech, idx_rcm_am_irch, a_StressPeriods,
                idx_spd_spid, idx_spd_rch_inrech, idx_spd_rch_inirch, parameters, a_Message, a_TrackCancel);
        }

        /// <summary>
        /// Writes the MODFLOW horizontal-flow barrier (HFB6) file szFilename: the lines of
        /// szComments as comments; NPHFB MXFB NHFBNP; for each HFB parameter of a_Params its
        /// PARNAM HFB Parval NLST and the barriers of a_HFB6 whose HYDCHR is its KEYVAL as Layer
        /// IROW1 ICOL1 IROW2 ICOL2 Factor; then the other barriers as Layer IROW1 ICOL1 IROW2 ICOL2
        /// Hydchr, the two cells from IJK1 and IJK2 (numi rows, numj columns, numk layers); then
        /// NACTHFB and the parameter names. Messages go to a_Message; a_TrackCancel may stop the
        /// run. False when the file could not be written.
        /// </summary>
        public static bool fnExportPackgeHFB6(string szFilename, string szComments, int numi, int numj,
            int numk, object a_HFB6, int idx_hfb_ijk1, int idx_hfb_ijk2, int idx_hfb_hydchr,
            int idx_hfb_factor, int idx_hfb_sourceid, object a_Params, int idx_par_paramid,
            int idx_par_parnam, int idx_par_partype, int idx_par_parval, int idx_par_keyval,
            object a_Message, object a_TrackCancel)
        {
            if (!Need(a_Message, a_HFB6, "HFB6", "IJK1 IJK2 HYDCHR FACTOR", idx_hfb_ijk1, idx_hfb_ijk2, idx_hfb_hydchr, idx_hfb_factor)
                || !Need(a_Message, a_Params, "PARAMS", "PARAMID PARNAM PARTYPE PARVAL", idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval))
                return false;
            List<IRow> barriers = Rows(a_HFB6);
            var parameters = Rows(a_Params).Where(p => S(p, idx_par_partype).ToUpperInvariant() == "HFB" && !IsNull(p, idx_par_keyval))
                .Select(p => new { Row = p, Barriers = barriers.Where(b => D(b, idx_hfb_hydchr) == D(p, idx_par_keyval)).ToList() })
                .Where(p => p.Barriers.Count > 0).ToList();
            var others = barriers.Where(b => !parameters.Any(p => p.Barriers.Contains(b))).ToList();
            Func<IRow, double, object[]> line = (b, value) =>
            {
                Cell(I(b, idx_hfb_ijk1), numi, numj, out int k, out int i1, out int j1);
                Cell(I(b, idx_hfb_ijk2), numi, numj, out int k2, out int i2, out int j2);
                return new object[] { k, i1, j1, i2, j2, value };
            };
            using (var file = new ModflowFile(szFilename, szComments))
            {
                file.Line(parameters.Count, parameters.Count == 0 ? 0 : parameters.Max(p => p.Barriers.Count), others.Count);
                foreach (var p in parameters)
                {
                    file.Line(S(p.Row, idx_par_parnam), "HFB", D(p.Row, idx_par_parval), p.Barriers.Count);
                    foreach (IRow b in p.Barriers) file.Line(line(b, D(b, idx_hfb_factor, 1)));
                }
                foreach (IRow b in others) file.Line(line(b, D(b, idx_hfb_hydchr)));
                file.Line(parameters.Count);
                foreach (var p in parameters) file.Line(S(p.Row, idx_par_parnam));
            }
            return true;
        }

        /// <summary>
        /// Writes the MODFLOW-2000 constant-head flow observation (CHOB) file szFilename:
        /// the lines of szComments as comments; NQCH NQCCH NQTCH; TOMULTCH EVFCH from tomultch and
        /// evfch; then for each observation group (FLOBID) of a_FLOBTable of the CHD type its NQOB
        /// NQCL (FLOBTYPE "CHD" or "CHOB"), the observations OBSNAM IREFSP TOFFSET HOBS STATISTIC
        /// STAT-FLAG PLOT-SYMBOL, and
        /// its cells Layer Row Column Factor from a_FLOBFactorsTable by IJK (numi rows, numj
        /// columns, numk layers). a_OBSVarsTable is the observation variables table. Messages go to
        /// a_Message. False when the file could not be written.
        /// </summary>
        public static bool fnExportPackageCHOB(string szFilename, string szComments, int numi, int numj,
            int numk, object a_FLOBTable, object a_FLOBFactorsTable, object a_OBSVarsTable,
            int idx_flob_flobtype, int idx_flob_flobid, int idx_flob_obsname, int idx_flob_irefsp,
            int idx_flob_toffset, int idx_flob_hobs, int idx_flob_statistic, int idx_flob_statflag,
            int idx_flob_plotsymbol, int idx_flobfac_flobid, int idx_flobfac_ijk, int idx_flobfac_factor,
            double tomultch, double evfch, object a_Message)
        {
            return WriteFlowObservations(new[] { "CHD", "CHOB" }, szFilename, szComments, numi, numj, a_FLOBTable,
                a_FLOBFactorsTable, idx_flob_flobtype, idx_flob_flobid, idx_flob_obsname, idx_flob_irefsp, idx_flob_toffset,
                idx_flob_hobs, idx_flob_statistic, idx_flob_statflag, idx_flob_plotsymbol, idx_flobfac_flobid, idx_flobfac_ijk,
                idx_flobfac_factor, tomultch, evfch, a_Message);
        }

        /// <summary>
        /// Writes the MODFLOW-2000 drain flow observation (DROB) file szFilename as
        /// fnExportPackageCHOB does for the observation groups of the DRN type ("DRN" or
        /// "DROB"), with NQDR NQCDR
        /// NQTDR and TOMULTDR EVFDR from tomultdr and evfdr. Messages go to a_Message. False when
        /// the file could not be written.
        /// </summary>
        public static bool fnExportPackageDROB(string szFilename, string szComments, int numi, int numj,
            int numk, object a_FLOBTable, object a_FLOBFactorsTable, object a_OBSVarsTable,
            int idx_flob_flobtype, int idx_flob_flobid, int idx_flob_obsname, int idx_flob_irefsp,
            int idx_flob_toffset, int idx_flob_hobs, int idx_flob_statistic, int idx_flob_statflag,
            int idx_flob_plotsymbol, int idx_flobfac_flobid, int idx_flobfac_ijk, int idx_flobfac_factor,
            double tomultdr, double evfdr, object a_Message)
        {
            return WriteFlowObservations(new[] { "DRN", "DROB" }, szFilename, szComments, numi, numj, a_FLOBTable,
                a_FLOBFactorsTable, idx_flob_flobtype, idx_flob_flobid, idx_flob_obsname, idx_flob_irefsp, idx_flob_toffset,
                idx_flob_hobs, idx_flob_statistic, idx_flob_statflag, idx_flob_plotsymbol, idx_flobfac_flobid, idx_flobfac_ijk,
                idx_flobfac_factor, tomultdr, evfdr, a_Message);
        }

        /// <summary>
        /// Writes the MODFLOW-2000 river flow observation (RVOB) file szFilename as
        /// fnExportPackageCHOB does for the observation groups of the RIV type ("RIV" or
        /// "RVOB"), with NQRV NQCRV
        /// NQTRV and TOMULTRV EVFRV from tomultrv and evfrv. Messages go to a_Message. False when
        /// the file could not be written.
        /// </summary>
        public static bool fnExportPackageRVOB(string szFilename, string szComments, int numi, int numj,
            int numk, object a_FLOBTable, object a_FLOBFactorsTable, object a_OBSVarsTable,
            int idx_flob_flobtype, int idx_flob_flobid, int idx_flob_obsname, int idx_flob_irefsp,
            int idx_flob_toffset, int idx_flob_hobs, int idx_flob_statistic, int idx_flob_statflag,
            int idx_flob_plotsymbol, int idx_flobfac_flobid, int idx_flobfac_ijk, int idx_flobfac_factor,
            double tomultrv, double evfrv, object a_Message)
        {
            return WriteFlowObservations(new[] { "RIV", "RVOB" }, szFilename, szComments, numi, numj, a_FLOBTable,
                a_FLOBFactorsTable, idx_flob_flobtype, idx_flob_flobid, idx_flob_obsname, idx_flob_irefsp, idx_flob_toffset,
                idx_flob_hobs, idx_flob_statistic, idx_flob_statflag, idx_flob_plotsymbol, idx_flobfac_flobid, idx_flobfac_ijk,
                idx_flobfac_factor, tomultrv, evfrv, a_Message);
        }

        /// <summary>
        /// Writes the MODFLOW-2000 parameter-estimation (PES) file szFilename from the first row of
        /// a_PES: the lines of szComments as comments; MAX-ITER MAX-CHANGE TOL SOSC; IBEFLG IYCFLG
        /// IOSTAR NOPT NFIT SOSR RMAR RMARM IAP; IPRCOV IPRINT LPRINT; CSA FCONV LASTX, each from
        /// the field its idx_ argument gives; then NPNG IPR MPR as 0 0 0 (no prior information). Messages go to a_Message; a_TrackCancel may stop the
        /// run. False when the file could not be written.
        /// </summary>
        public static bool fnExportPackagePES(string szFilename, string szComments, object a_PES,
            int idx_maxiter, int idx_maxchange, int idx_tol, int idx_sosc, int idx_ibeflg, int idx_iycflg,
            int idx_iostar, int idx_nopt, int idx_nfit, int idx_sosr, int idx_rmar, int idx_rmarm,
            int idx_iap, int idx_iprcov, int idx_iprint, int idx_lprint, int idx_csa, int idx_fconv,
            int idx_lastx, object a_Message, object a_TrackCancel)
        {
            int[] idx = { idx_maxiter, idx_maxchange, idx_tol, idx_sosc, idx_ibeflg, idx_iycflg, idx_iostar, idx_nopt, idx_nfit,
                idx_sosr, idx_rmar, idx_rmarm, idx_iap, idx_iprcov, idx_iprint, idx_lprint, idx_csa, idx_fconv, idx_lastx };
            if (!Need(a_Message, a_PES, "PES", "MAXITER MAXCHANGE TOL SOSC IBEFLG IYCFLG IOSTAR NOPT NFIT SOSR RMAR RMARM IAP IPRCOV IPRINT LPRINT CSA FCONV LASTX", idx))
                return false;
            IRow row = Rows(a_PES).FirstOrDefault();
            if (row == null) { Error(a_Message, "The PES table has no row."); return false; }
            using (var file = new ModflowFile(szFilename, szComments))
            {
                foreach (int[] items in new[] { new[] { 0, 1, 2, 3 }, new[] { 4, 5, 6, 7, 8, 9, 10, 11, 12 }, new[] { 13, 14, 15 }, new[] { 16, 17, 18 } })
                    file.Line(items.Select(n => V(row, idx[n])).ToArray());
                // No prior information: NPNG IPR MPR.
                file.Line(0, 0, 0);
            }
            return true;
        }

        /// <summary>
        /// Writes the MODFLOW name file szFilename: the lines of szComments as comments, then one
        /// Ftype Nunit Fname line for each row of a_NameFile that is in use (USE), from its
        /// FILETYPE, NUNIT and FNAME fields. Messages go to a_Message; a_TrackCancel may stop the
        /// run. False when the file could not be written.
        /// </summary>
        public static bool fnExportNameFile(string szFilename, string szComments, object a_NameFile,
            int idx_nf_filetype, int idx_nf_nunit, int idx_nf_fname, int idx_nf_use, object a_Message,
            object a_TrackCancel)
        {
            if (!Need(a_Message, a_NameFile, "NAMEFILE", "FILETYPE NUNIT FNAME", idx_nf_filetype, idx_nf_nunit, idx_nf_fname))
                return false;
            using (var file = new ModflowFile(szFilename, szComments))
            {
                foreach (IRow r in Rows(a_NameFile))
                {
                    string use = S(r, idx_nf_use).ToUpperInvariant();
                    if (use == "0" || use.StartsWith("F") || use.StartsWith("N")) continue;
                    file.Line(S(r, idx_nf_filetype), I(r, idx_nf_nunit), S(r, idx_nf_fname));
                }
            }
            return true;
        }

        /// <summary>
        /// Writes the MODFLOW output control (OC) file szFilename in words: the lines of
        /// szComments as comments; the head and drawdown print formats and save units (IHEDFM
        /// IDDNFM IHEDUN IDDNUN) and COMPACT BUDGET (with AUX after IBDOPT and IAUXSV) from the
        /// a_OCVars row; then for each row of a_OCTS its PERIOD (SPID) STEP (TSNUM) block with the
        /// print and save requests its IHDDFL IBUDFL ICBCFL HDPR DDPR HDSV DDSV flags ask for.
        /// Messages go to a_Message; a_TrackCancel may stop the run. False when the file could not
        /// be written.
        /// </summary>
        public static bool fnExportOutputControl(string szFilename, string szComments, object a_OCVars,
            int idx_ocv_ihedfm, int idx_ocv_iddnfm, int idx_ocv_ihedun, int idx_ocv_iddnun,
            int idx_ocv_ibdopt, int idx_ocv_iauxsv, object a_OCTS, int idx_oct_spid, int idx_oct_tsnum,
            int idx_oct_ihddfl, int idx_oct_ibudfl, int idx_oct_icbcfl, int idx_oct_hdpr, int idx_oct_ddpr,
            int idx_oct_hdsv, int idx_oct_ddsv, object a_Message, object a_TrackCancel)
        {
            if (!Need(a_Message, a_OCVars, "OCVARS", "IHEDFM IDDNFM IHEDUN IDDNUN", idx_ocv_ihedfm, idx_ocv_iddnfm, idx_ocv_ihedun, idx_ocv_iddnun)
                || !Need(a_Message, a_OCTS, "OCTS", "SPID TSNUM", idx_oct_spid, idx_oct_tsnum))
                return false;
            IRow vars = Rows(a_OCVars).FirstOrDefault();
            if (vars == null) { Error(a_Message, "The OCVARS table has no row."); return false; }
            var steps = Rows(a_OCTS).OrderBy(r => D(r, idx_oct_spid)).ThenBy(r => D(r, idx_oct_tsnum)).ToList();
            using (var file = new ModflowFile(szFilename, szComments))
            {
                file.Line("HEAD PRINT FORMAT", I(vars, idx_ocv_ihedfm));
                if (I(vars, idx_ocv_ihedun) > 0) file.Line("HEAD SAVE UNIT", I(vars, idx_ocv_ihedun));
                file.Line("DRAWDOWN PRINT FORMAT", I(vars, idx_ocv_iddnfm));
                if (I(vars, idx_ocv_iddnun) > 0) file.Line("DRAWDOWN SAVE UNIT", I(vars, idx_ocv_iddnun));
                if (I(vars, idx_ocv_ibdopt) == 2) file.Line(I(vars, idx_ocv_iauxsv) != 0 ? "COMPACT BUDGET AUX" : "COMPACT BUDGET");
                foreach (IRow r in steps)
                {
                    if (!Go(a_TrackCancel)) return false;
                    file.Line("PERIOD", I(r, idx_oct_spid), "STEP", I(r, idx_oct_tsnum));
                    bool heads = idx_oct_ihddfl < 0 || I(r, idx_oct_ihddfl) != 0;
                    if (heads && I(r, idx_oct_hdpr) != 0) file.Line("    PRINT HEAD");
                    if (heads && I(r, idx_oct_ddpr) != 0) file.Line("    PRINT DRAWDOWN");
                    if (I(r, idx_oct_ibudfl) != 0) file.Line("    PRINT BUDGET");
                    if (heads && I(r, idx_oct_hdsv) != 0) file.Line("    SAVE HEAD");
                    if (heads && I(r, idx_oct_ddsv) != 0) file.Line("    SAVE DRAWDOWN");
                    if (I(r, idx_oct_icbcfl) != 0) file.Line("    SAVE BUDGET");
                }
            }
            return true;
        }

        /// <summary>
        /// Writes the MODFLOW multiplier (MULT) file szFilename: the lines of szComments as
        /// comments; NML, the number of a_MultNames rows; then for each of them its MLTNAM
        /// (MULTNAME) and either its FUNCTION line or its RMLT array of numi rows by numj columns
        /// from the a_Multipliers rows of its MULTID by IJ with ARRAYMULT as the array's
        /// multiplier (CONSTANT ARRAYMULT when it has no rows).
        /// Messages go to a_Message; a_TrackCancel may stop the run. False when the file could not
        /// be written.
        /// </summary>
        public static bool fnExportMLTFile(string szFilename, string szComments, int numi, int numj,
            object a_Multipliers, int idx_mlt_multid, int idx_mlt_ij, int idx_mlt_rmlt, object a_MultNames,
            int idx_mnm_multid, int idx_mnm_multname, int idx_mnm_arraymult, int idx_mnm_function,
            object a_Message, object a_TrackCancel)
        {
            if (!Need(a_Message, a_Multipliers, "MULTIPLIERS", "MULTID IJ RMLT", idx_mlt_multid, idx_mlt_ij, idx_mlt_rmlt)
                || !Need(a_Message, a_MultNames, "MULTNAMES", "MULTID MULTNAME", idx_mnm_multid, idx_mnm_multname))
                return false;
            List<IRow> names = Rows(a_MultNames), values = Rows(a_Multipliers);
            using (var file = new ModflowFile(szFilename, szComments))
            {
                file.Line(names.Count);
                foreach (IRow n in names)
                {
                    if (!Go(a_TrackCancel)) return false;
                    string function = S(n, idx_mnm_function);
                    if (function.Length > 0) { file.Line(S(n, idx_mnm_multname), "FUNCTION"); file.Line(function); continue; }
                    file.Line(S(n, idx_mnm_multname));
                    var cells = values.Where(r => D(r, idx_mlt_multid) == D(n, idx_mnm_multid)).ToList();
                    if (cells.Count == 0 && !IsNull(n, idx_mnm_arraymult)) file.Line("CONSTANT", D(n, idx_mnm_arraymult));
                    else file.RealArray(LayerArrays(cells, idx_mlt_ij, idx_mlt_rmlt, 1, numi, numj)[0], numj, D(n, idx_mnm_arraymult, 1));
                }
            }
            return true;
        }

        /// <summary>
        /// Writes the MODFLOW zone (ZONE) file szFilename: the lines of szComments as comments;
        /// NZN, the number of a_ZoneNames rows; then for each of them its ZONNAM (ZONENAME) and its
        /// IZON integer array of numi rows by numj columns from the a_Zones rows of its ZONEID by
        /// IJ with ARRAYMULT as the array's multiplier (CONSTANT ARRAYMULT when it has no rows). Messages go to a_Message; a_TrackCancel may
        /// stop the run. False when the file could not be written.
        /// </summary>
        public static bool fnExportZONFile(string szFilename, string szComments, int numi, int numj,
            object a_Zones, int idx_zon_zoneid, int idx_zon_ij, int idx_zon_izon, object a_ZoneNames,
            int idx_znm_zoneid, int idx_znm_zonename, int idx_znm_arraymult, object a_Message,
            object a_TrackCancel)
        {
            if (!Need(a_Message, a_Zones, "ZONES", "ZONEID IJ IZON", idx_zon_zoneid, idx_zon_ij, idx_zon_izon)
                || !Need(a_Message, a_ZoneNames, "ZONENAMES", "ZONEID ZONENAME", idx_znm_zoneid, idx_znm_zonename))
                return false;
            List<IRow> names = Rows(a_ZoneNames), values = Rows(a_Zones);
            using (var file = new ModflowFile(szFilename, szComments))
            {
                file.Line(names.Count);
                foreach (IRow n in names)
                {
                    if (!Go(a_TrackCancel)) return false;
                    file.Line(S(n, idx_znm_zonename));
                    var cells = values.Where(r => D(r, idx_zon_zoneid) == D(n, idx_znm_zoneid)).ToList();
                    if (cells.Count == 0 && !IsNull(n, idx_znm_arraymult)) file.Line("CONSTANT", I(n, idx_znm_arraymult));
                    else file.IntArray(Ints(LayerArrays(cells, idx_zon_ij, idx_zon_izon, 1, numi, numj)[0]), numj, I(n, idx_znm_arraymult, 1));
                }
            }
            return true;
        }

        /// <summary>
        /// Writes the MODFLOW solver file szFilename of the solver szTagName (SIP, GMG, LMG, PCG,
        /// DE4 or SOR) from the first row of a_Table: the lines of szComments as comments, then
        /// the solver's input lines of the nNumFields values whose field indexes fieldIndexes
        /// gives, in the solver's order (an optional GMG field may be -1 and is left out).
        /// Messages go to a_Message; a_TrackCancel may stop the run. False when the file could not
        /// be written.
        /// </summary>
        public static bool fnExportSolver(object a_Table, string szFilename, string szComments,
            int nNumFields, int[] fieldIndexes, string szTagName, object a_TrackCancel, object a_Message)
        {
            // The solver's input lines, as counts of its fields in order (GMG and LMG below).
            var layouts = new Dictionary<string, int[]>
            {
                { "SIP", new[] { 2, 5 } }, { "SOR", new[] { 1, 3 } }, { "PCG", new[] { 3, 7 } }, { "DE4", new[] { 4, 5 } },
                { "GMG", new[] { 4, 4, 5, 1 } }, { "LMG", new[] { 4, 5, 2 } },
            };
            string tag = (szTagName ?? "").ToUpperInvariant();
            int[] idx = (fieldIndexes ?? new int[0]).Take(nNumFields).ToArray();
            if (!layouts.ContainsKey(tag) || idx.Length != layouts[tag].Sum())
            {
                Error(a_Message, "Unknown solver " + szTagName + " or wrong number of its fields.");
                return false;
            }
            var names = new Dictionary<string, string>
            {
                { "SIP", "MXITER NPARM ACCL HCLOSE IPCALC WSEED IPRSIP" }, { "SOR", "MXITER ACCL HCLOSE IPRSOR" },
                { "PCG", "MXITER ITER1 NPCOND HCLOSE RCLOSE RELAX NBPOL IPRPCG MUTPCG DAMP" },
                { "DE4", "ITMX MXUP MXLOW MXBW IFREQ MUTD4 ACCL HCLOSE IPRD4" },
                { "GMG", "RCLOSE IITER HCLOSE MXITER DAMP IADAMP IOUTGMG IUNITMHC ISM ISC DUP DLOW CHGLIMIT RELAX" },
                { "LMG", "STOR1 STOR2 STOR3 ICG MXITER MXCYC BCLOSE DAMP IOUTAMG DUP DLOW" },
            };
            // GMG's IUNITMHC, DUP, DLOW and CHGLIMIT may be left out.
            int[] optional = tag == "GMG" ? new[] { 7, 10, 11, 12 } : new int[0];
            if (!Need(a_Message, a_Table, tag, names[tag], idx.Select((f, n) => optional.Contains(n) ? 0 : f).ToArray()))
                return false;
            IRow row = Rows(a_Table).FirstOrDefault();
            if (row == null) { Error(a_Message, "The " + tag + " table has no row."); return false; }
            using (var file = new ModflowFile(szFilename, szComments))
            {
                int at = 0;
                foreach (int count in layouts[tag])
                {
                    var items = idx.Skip(at).Take(count).Where(f => f >= 0).Select(f => V(row, f)).ToList();
                    at += count;
                    // GMG writes DUP DLOW CHGLIMIT only with IADAMP 2; LMG writes DUP DLOW only with DAMP -2.
                    if (tag == "GMG" && at == 13 && I(row, idx[5]) != 2) items = items.Take(2).ToList();
                    if (tag == "LMG" && at == 11 && D(row, idx[7]) != -2) continue;
                    file.Line(items.ToArray());
                }
            }
            return true;
        }
        /// <summary>The multiplier field of the row whose key field (LAYER, SPID) holds the key; 1
        /// without such a row or value.</summary>
        static double Mult(List<IRow> rows, int idxKey, double key, int idxMult)
        {
            IRow row = Find(rows, idxKey, key);
            return row == null ? 1 : D(row, idxMult, 1);
        }

        /// <summary>The LPF parameter types and the arrays they define.</summary>
        static readonly string[] LpfTypes = { "HK", "HANI", "VK", "VANI", "SS", "SY", "VKCB" };

        static bool NeedParameters(object a_Message, object a_Params, int idx_par_paramid, int idx_par_parnam,
            int idx_par_partype, int idx_par_parval, object a_ParInstances, int idx_pin_parinstid, int idx_pin_paramid,
            object a_Clusters, int idx_clu_clusterid, int idx_clu_parinstid, int idx_clu_zoneid, int idx_clu_multid,
            object a_MultNames, int idx_mnm_multid, int idx_mnm_multname, object a_ZoneNames, int idx_znm_zoneid,
            int idx_znm_zonename, object a_IZ, int idx_iz_clusterid, int idx_iz_iz)
        {
            return Need(a_Message, a_Params, "PARAMS", "PARAMID PARNAM PARTYPE PARVAL", idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval)
                && Need(a_Message, a_ParInstances, "PARINSTANCES", "PARINSTID PARAMID", idx_pin_parinstid, idx_pin_paramid)
                && Need(a_Message, a_Clusters, "CLUSTERS", "CLUSTERID PARINSTID ZONEID MULTID", idx_clu_clusterid, idx_clu_parinstid, idx_clu_zoneid, idx_clu_multid)
                && Need(a_Message, a_MultNames, "MULTNAMES", "MULTID MULTNAME", idx_mnm_multid, idx_mnm_multname)
                && Need(a_Message, a_ZoneNames, "ZONENAMES", "ZONEID ZONENAME", idx_znm_zoneid, idx_znm_zonename)
                && Need(a_Message, a_IZ, "IZ", "CLUSTERID IZ", idx_iz_clusterid, idx_iz_iz);
        }

        /// <summary>The LPF file, with the parameters that writeParameters writes (null: none).</summary>
        static bool WriteLPF(string szFilename, string szComments, int numi, int numj,
            int numk, int nILPFCB, double dHDRY, object a_DISLayers, int idx_dsl_layers, int idx_dsl_laycbd,
            object a_StressPeriods, int idx_spd_ssortr, object a_LPFLayers, int idx_lpl_layer,
            int idx_lpl_laytyp, int idx_lpl_layavg, int idx_lpl_chani, int idx_lpl_layvka,
            int idx_lpl_laywet, int idx_lpl_am_hk, int idx_lpl_am_hani, int idx_lpl_am_vka,
            int idx_lpl_am_ss, int idx_lpl_am_sy, int idx_lpl_am_wetdry, int idx_lpl_am_vkcb,
            object a_LPFProperties, int idx_lpp_ijk, int idx_lpp_hk, int idx_lpp_hani, int idx_lpp_vka,
            int idx_lpp_ss, int idx_lpp_sy, int idx_lpp_wetdry, int idx_lpp_vkcb, object a_LPFVars,
            int idx_lpv_wetfct, int idx_lpv_iwetit, int idx_lpv_ihdwet,
            Func<ModflowFile, bool, List<Parameter>> writeParameters, object a_TrackCancel, object a_Message)
        {
            if (!Need(a_Message, a_LPFLayers, "LPFLAYERS", "LAYER LAYTYP LAYAVG CHANI LAYVKA LAYWET", idx_lpl_layer, idx_lpl_laytyp, idx_lpl_layavg, idx_lpl_chani, idx_lpl_layvka, idx_lpl_laywet)
                || !Need(a_Message, a_LPFProperties, "LPFPROPERTIES", "IJK HK HANI VKA SS SY WETDRY VKCB", idx_lpp_ijk, idx_lpp_hk, idx_lpp_hani, idx_lpp_vka, idx_lpp_ss, idx_lpp_sy, idx_lpp_wetdry, idx_lpp_vkcb)
                || !Need(a_Message, a_DISLayers, "DISLAYERS", "LAYER LAYCBD", idx_dsl_layers, idx_dsl_laycbd))
                return false;
            List<IRow> layers = Rows(a_LPFLayers), props = Rows(a_LPFProperties), dis = Rows(a_DISLayers);
            IRow[] lay = Enumerable.Range(1, numk).Select(k => Find(layers, idx_lpl_layer, k)).ToArray();
            if (lay.Contains(null)) { Error(a_Message, "The LPFLAYERS table lacks a row for each layer."); return false; }
            bool transient = Transient(a_StressPeriods, idx_spd_ssortr);
            Func<int, double[][]> arrays = idx => LayerArrays(props, idx_lpp_ijk, idx, numk, numi, numj);
            double[][] hk = arrays(idx_lpp_hk), hani = arrays(idx_lpp_hani), vka = arrays(idx_lpp_vka), ss = arrays(idx_lpp_ss),
                sy = arrays(idx_lpp_sy), wetdry = arrays(idx_lpp_wetdry), vkcb = arrays(idx_lpp_vkcb);
            using (var file = new ModflowFile(szFilename, szComments))
            {
                List<Parameter> parameters = writeParameters == null ? new List<Parameter>() : writeParameters(file, false);
                file.Line(nILPFCB, dHDRY, parameters.Count);
                foreach (int idx in new[] { idx_lpl_laytyp, idx_lpl_layavg, idx_lpl_chani, idx_lpl_layvka, idx_lpl_laywet })
                    file.Line(lay.Select(r => idx == idx_lpl_chani ? (object)D(r, idx) : I(r, idx)).ToArray());
                if (lay.Any(r => I(r, idx_lpl_laywet) != 0))
                {
                    IRow vars = a_LPFVars is ITable ? Rows(a_LPFVars).FirstOrDefault() : null;
                    if (vars == null || !Need(a_Message, a_LPFVars, "LPFVARS", "WETFCT IWETIT IHDWET", idx_lpv_wetfct, idx_lpv_iwetit, idx_lpv_ihdwet))
                    {
                        Error(a_Message, "Wetting needs WETFCT, IWETIT and IHDWET of the LPFVARS table.");
                        return false;
                    }
                    file.Line(D(vars, idx_lpv_wetfct), I(vars, idx_lpv_iwetit), I(vars, idx_lpv_ihdwet));
                }
                if (writeParameters != null) writeParameters(file, true);
                // An array of a type that any parameter defines is written as its print code only.
                Action<double[], int, int, string[]> array = (values, k, idxMult, types) =>
                {
                    if (parameters.Any(p => types.Contains(p.Type))) file.Line(0);
                    else file.RealArray(values, numj, D(lay[k], idxMult, 1));
                };
                for (int k = 0; k < numk; k++)
                {
                    if (!Go(a_TrackCancel)) return false;
                    int laytyp = I(lay[k], idx_lpl_laytyp);
                    array(hk[k], k, idx_lpl_am_hk, new[] { "HK" });
                    if (D(lay[k], idx_lpl_chani) <= 0) array(hani[k], k, idx_lpl_am_hani, new[] { "HANI" });
                    array(vka[k], k, idx_lpl_am_vka, new[] { "VK", "VANI" });
                    if (transient) array(ss[k], k, idx_lpl_am_ss, new[] { "SS" });
                    if (transient && laytyp != 0) array(sy[k], k, idx_lpl_am_sy, new[] { "SY" });
                    IRow d = Find(dis, idx_dsl_layers, k + 1);
                    if (d != null && I(d, idx_dsl_laycbd) != 0) array(vkcb[k], k, idx_lpl_am_vkcb, new[] { "VKCB" });
                    if (I(lay[k], idx_lpl_laywet) != 0 && laytyp != 0) file.RealArray(wetdry[k], numj, D(lay[k], idx_lpl_am_wetdry, 1));
                }
            }
            return true;
        }

        /// <summary>A stress-period flag (INSURF, INRECH...): the field's value, or when it is
        /// empty 1 if the period has rows and -1 (reuse) if not.</summary>
        static int Flag(IRow sp, int idx, bool hasRows)
        {
            return IsNull(sp, idx) ? (hasRows ? 1 : -1) : I(sp, idx);
        }

        /// <summary>The parameter names of a stress period, each with the instance of that period
        /// (its position among the periods, the last instance after that).</summary>
        static void ParameterNames(ModflowFile file, List<Parameter> parameters, int period)
        {
            foreach (Parameter p in parameters)
                if (p.Instances.Count > 1) file.Line(p.Name, p.Instances[Math.Min(period, p.Instances.Count - 1)]);
                else file.Line(p.Name);
        }

        /// <summary>The EVT file, with the parameters that writeParameters writes (null: none).</summary>
        static bool WriteEVT(string szFilename, string szComments, int nNEVTOP, int nIEVTCB, int numi, int numj,
            object a_EVTArrays, int idx_eva_ij, int idx_eva_spid, int idx_eva_surf, int idx_eva_evtr, int idx_eva_expd,
            int idx_eva_ievt, object a_EVTArrayMult, int idx_evm_spid, int idx_evm_am_surf, int idx_evm_am_evtr,
            int idx_evm_am_expd, int idx_evm_am_ievt, object a_StressPeriods, int idx_spd_spid, int idx_spd_evt_insurf,
            int idx_spd_evt_inevtr, int idx_spd_evt_inexdp, int idx_spd_evt_inievt,
            Func<ModflowFile, bool, List<Parameter>> writeParameters, object a_Message, object a_TrackCancel)
        {
            if (!Need(a_Message, a_EVTArrays, "EVTARRAYS", "IJ SPID SURF EVTR EXPD", idx_eva_ij, idx_eva_spid, idx_eva_surf, idx_eva_evtr, idx_eva_expd)
                || !Need(a_Message, a_StressPeriods, "STRESSPERIODS", "SPID", idx_spd_spid)
                || (nNEVTOP == 2 && !Need(a_Message, a_EVTArrays, "EVTARRAYS", "IEVT", idx_eva_ievt)))
                return false;
            List<IRow> rows = Rows(a_EVTArrays), mults = a_EVTArrayMult is ITable ? Rows(a_EVTArrayMult) : new List<IRow>();
            List<IRow> periods = OrderBy(Rows(a_StressPeriods), idx_spd_spid);
            using (var file = new ModflowFile(szFilename, szComments))
            {
                List<Parameter> parameters = writeParameters?.Invoke(file, false);
                if (parameters != null && parameters.Count == 0) parameters = null;
                if (parameters != null) file.Line("PARAMETER", parameters.Count);
                file.Line(nNEVTOP, nIEVTCB);
                if (parameters != null) writeParameters(file, true);
                for (int n = 0; n < periods.Count; n++)
                {
                    if (!Go(a_TrackCancel)) return false;
                    double spid = D(periods[n], idx_spd_spid);
                    var cells = rows.Where(r => D(r, idx_eva_spid) == spid).ToList();
                    int insurf = Flag(periods[n], idx_spd_evt_insurf, cells.Count > 0), inevtr = Flag(periods[n], idx_spd_evt_inevtr, cells.Count > 0),
                        inexdp = Flag(periods[n], idx_spd_evt_inexdp, cells.Count > 0), inievt = Flag(periods[n], idx_spd_evt_inievt, cells.Count > 0);
                    if (parameters != null) inevtr = parameters.Count;
                    if (nNEVTOP == 2) file.Line(insurf, inevtr, inexdp, inievt);
                    else file.Line(insurf, inevtr, inexdp);
                    if (insurf >= 0) file.RealArray(LayerArrays(cells, idx_eva_ij, idx_eva_surf, 1, numi, numj)[0], numj, Mult(mults, idx_evm_spid, spid, idx_evm_am_surf));
                    if (parameters != null) ParameterNames(file, parameters, n);
                    else if (inevtr >= 0) file.RealArray(LayerArrays(cells, idx_eva_ij, idx_eva_evtr, 1, numi, numj)[0], numj, Mult(mults, idx_evm_spid, spid, idx_evm_am_evtr));
                    if (inexdp >= 0) file.RealArray(LayerArrays(cells, idx_eva_ij, idx_eva_expd, 1, numi, numj)[0], numj, Mult(mults, idx_evm_spid, spid, idx_evm_am_expd));
                    if (nNEVTOP == 2 && inievt >= 0)
                        file.IntArray(Ints(LayerArrays(cells, idx_eva_ij, idx_eva_ievt, 1, numi, numj)[0]), numj, (int)Mult(mults, idx_evm_spid, spid, idx_evm_am_ievt));
                }
            }
            return true;
        }

        /// <summary>The RCH file, with the parameters that writeParameters writes (null: none).</summary>
        static bool WriteRCH(string szFilename, string szComments, int nNRCHOP, int nIRCHCB, int numi, int numj,
            object a_RCHArrays, int idx_rca_ij, int idx_rca_spid, int idx_rca_rech, int idx_rca_irch, object a_RCHArrayMult,
            int idx_rcm_spid, int idx_rcm_am_rech, int idx_rcm_am_irch, object a_StressPeriods, int idx_spd_spid,
            int idx_spd_rch_inrech, int idx_spd_rch_inirch, Func<ModflowFile, bool, List<Parameter>> writeParameters,
            object a_Message, object a_TrackCancel)
        {
            if (!Need(a_Message, a_RCHArrays, "RCHARRAYS", "IJ SPID RECH", idx_rca_ij, idx_rca_spid, idx_rca_rech)
                || !Need(a_Message, a_StressPeriods, "STRESSPERIODS", "SPID", idx_spd_spid)
                || (nNRCHOP == 2 && !Need(a_Message, a_RCHArrays, "RCHARRAYS", "IRCH", idx_rca_irch)))
                return false;
            List<IRow> rows = Rows(a_RCHArrays), mults = a_RCHArrayMult is ITable ? Rows(a_RCHArrayMult) : new List<IRow>();
            List<IRow> periods = OrderBy(Rows(a_StressPeriods), idx_spd_spid);
            using (var file = new ModflowFile(szFilename, szComments))
            {
                List<Parameter> parameters = writeParameters?.Invoke(file, false);
                if (parameters != null && parameters.Count == 0) parameters = null;
                if (parameters != null) file.Line("PARAMETER", parameters.Count);
                file.Line(nNRCHOP, nIRCHCB);
                if (parameters != null) writeParameters(file, true);
                for (int n = 0; n < periods.Count; n++)
                {
                    if (!Go(a_TrackCancel)) return false;
                    double spid = D(periods[n], idx_spd_spid);
                    var cells = rows.Where(r => D(r, idx_rca_spid) == spid).ToList();
                    int inrech = Flag(periods[n], idx_spd_rch_inrech, cells.Count > 0), inirch = Flag(periods[n], idx_spd_rch_inirch, cells.Count > 0);
                    if (parameters != null) inrech = parameters.Count;
                    if (nNRCHOP == 2) file.Line(inrech, inirch);
                    else file.Line(inrech);
                    if (parameters != null) ParameterNames(file, parameters, n);
                    else if (inrech >= 0) file.RealArray(LayerArrays(cells, idx_rca_ij, idx_rca_rech, 1, numi, numj)[0], numj, Mult(mults, idx_rcm_spid, spid, idx_rcm_am_rech));
                    if (nNRCHOP == 2 && inirch >= 0)
                        file.IntArray(Ints(LayerArrays(cells, idx_rca_ij, idx_rca_irch, 1, numi, numj)[0]), numj, (int)Mult(mults, idx_rcm_spid, spid, idx_rcm_am_irch));
                }
            }
            return true;
        }

        /// <summary>A flow observation file (CHOB, DROB, RVOB) of the observation groups whose
        /// FLOBTYPE is one of the types given.</summary>
        static bool WriteFlowObservations(string[] types, string szFilename, string szComments, int numi, int numj,
            object a_FLOBTable, object a_FLOBFactorsTable, int idx_flob_flobtype, int idx_flob_flobid, int idx_flob_obsname,
            int idx_flob_irefsp, int idx_flob_toffset, int idx_flob_hobs, int idx_flob_statistic, int idx_flob_statflag,
            int idx_flob_plotsymbol, int idx_flobfac_flobid, int idx_flobfac_ijk, int idx_flobfac_factor, double tomult,
            double evf, object a_Message)
        {
            if (!Need(a_Message, a_FLOBTable, "FLOB", "FLOBTYPE FLOBID OBSNAME IREFSP TOFFSET HOBS STATISTIC STATFLAG PLOTSYMBOL",
                    idx_flob_flobtype, idx_flob_flobid, idx_flob_obsname, idx_flob_irefsp, idx_flob_toffset, idx_flob_hobs,
                    idx_flob_statistic, idx_flob_statflag, idx_flob_plotsymbol)
                || !Need(a_Message, a_FLOBFactorsTable, "FLOBFACTORS", "FLOBID IJK FACTOR", idx_flobfac_flobid, idx_flobfac_ijk, idx_flobfac_factor))
                return false;
            List<IRow> factors = Rows(a_FLOBFactorsTable);
            var groups = Rows(a_FLOBTable).Where(r => types.Contains(S(r, idx_flob_flobtype).ToUpperInvariant()))
                .GroupBy(r => D(r, idx_flob_flobid))
                .Select(g => new { Obs = g.ToList(), Cells = factors.Where(f => D(f, idx_flobfac_flobid) == g.Key).ToList() }).ToList();
            using (var file = new ModflowFile(szFilename, szComments))
            {
                file.Line(groups.Count, groups.Sum(g => g.Cells.Count), groups.Sum(g => g.Obs.Count));
                file.Line(tomult, evf);
                foreach (var g in groups)
                {
                    file.Line(g.Obs.Count, g.Cells.Count);
                    foreach (IRow o in g.Obs)
                        file.Line(S(o, idx_flob_obsname), I(o, idx_flob_irefsp), D(o, idx_flob_toffset), D(o, idx_flob_hobs),
                            D(o, idx_flob_statistic), I(o, idx_flob_statflag), I(o, idx_flob_plotsymbol));
                    foreach (IRow c in g.Cells)
                    {
                        Cell(I(c, idx_flobfac_ijk), numi, numj, out int k, out int i, out int j);
                        file.Line(k, i, j, D(c, idx_flobfac_factor, 1));
                    }
                }
            }
            return true;
        }
    }
}
