/*
 * Finds, for each MODFLOW package table the export tools read, the column positions of its fields,
 * and reads the DIS grid size and units from a DIS variables table. Each public Get...FieldIdx
 * method passes one layer tag and an ordered list of field tags to GetTaggedFieldIdx, then copies
 * the returned array into its out parameters by position, so the order of the tags and the order
 * of the out assignments must match. GetTaggedFieldIdx first turns every tag into a field name and
 * only then asks the table for each name's index. GetDISVarsValues2 takes five indexes in the
 * order GetDISVarsFieldIdx2 resolves them (layers, rows, columns, time unit, length unit) and
 * reads their values row by row. Neither helper lets an exception out: it is caught, and the -1
 * defaults or the values read so far stand.
 */
using System;

using ESRI.ArcGIS.Geodatabase;

using ApFramework9;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{
    /// <summary>
    /// Field indexes of the MODFLOW package tables that the export tools read. Each helper works as
    /// the ones in SharedFeatures.cs: the field names come from the tagged layer of apLayers when it
    /// maps the field's tag, else the tags themselves are the names; an index is -1 when its field
    /// is not found.
    /// </summary>
    public partial class SharedFeatures
    {
        #region Export Functions
        /// <summary>The indexes of the tagged fields, in the order of the tags.</summary>
        private static int[] GetTaggedFieldIdx(ApLayers apLayers, string layerTag, IClass pTable, params string[] fieldTags)
        {
            // There is one slot per tag, so the public helpers can read idx[0] to idx[n-1] without
            // bounds checks even when every lookup fails.
            int[] idx = new int[fieldTags.Length];
            // Every slot starts at -1, the same value FindField gives for a missing field. Any
            // slot not reached before an exception therefore also reads as "not found".
            for (int i = 0; i < idx.Length; i++) idx[i] = -1;

            // Any exception is swallowed and the partly filled array is still returned. For
            // example, with pTable null the first FindField call throws, so every slot stays -1.
            try {
                ApLayer pApLayer = null;

                // With no apLayers, pApLayer stays null and every tag is used as its own field
                // name.
                if (apLayers != null) {
                    // If no layer has this tag the result is null, which gives the same fallback
                    // as a missing apLayers.
                    pApLayer = apLayers.GetApLayerByTagName(layerTag);
                }

                // All names are resolved before any index is looked up. An exception while
                // resolving names therefore leaves every index at -1 rather than a partial set.
                string[] names = new string[fieldTags.Length];
                for (int i = 0; i < names.Length; i++) {
                    // Each field tag is looked up in the tagged layer's own field list. A tag the
                    // layer does not map gives null here.
                    ApField apField = (pApLayer != null) ? pApLayer.Fields.GetApFieldByTagName(fieldTags[i]) : null;
                    // The fallback is chosen per field. If the layer maps only SPID to a field
                    // named PERIOD, the tags SPID and PERLEN resolve to the names PERIOD and
                    // PERLEN.
                    names[i] = (apField != null) ? apField.Name : fieldTags[i];
                }
                for (int i = 0; i < names.Length; i++) {
                    // FindField gives the field's position in the table's field collection, or -1
                    // when no field has that name. The result is stored in the slot of the tag
                    // that produced the name.
                    idx[i] = pTable.FindField(names[i]);
                }
            }
            catch (Exception exc) {}
            // The array is always returned with fieldTags.Length entries, whether or not the
            // lookups succeeded.
            return idx;
        }

        /// <summary>Get DIS Variables Field Index, with the time and length units</summary>
        public static void GetDISVarsFieldIdx2(ApLayers apLayers, ITable pDISVarsTable,
            out int nlay, out int nrow, out int ncol, out int itmuni, out int lenuni)
        {
            // The five tags are listed in the order of the out parameters. Slots 3 and 4 are the
            // unit columns that GetDISVarsValues2 expects as idx_itmuni and idx_lenuni.
            int[] idx = GetTaggedFieldIdx(apLayers, "DISVARS", pDISVarsTable, "NLAY", "NROW", "NCOL", "ITMUNI", "LENUNI");
            // The copy is positional: moving a tag in the list above without moving its assignment
            // here would hand callers another column's index.
            nlay = idx[0]; nrow = idx[1]; ncol = idx[2]; itmuni = idx[3]; lenuni = idx[4];
        }

        /// <summary>Get Stress Periods Field Index</summary>
        public static void GetStressPeriodsFieldIdx(ApLayers apLayers, ITable pStressPeriodsTable,
            out int spid, out int perlen, out int nstp, out int tsmult, out int ssortr)
        {
            // These five tags are also the first five of both GetStressPeriodsFieldIdx2 overloads,
            // so SPID to SSORTR sit in slots 0 to 4 in all three helpers.
            int[] idx = GetTaggedFieldIdx(apLayers, "STRESSPERIODS", pStressPeriodsTable, "SPID", "PERLEN", "NSTP", "TSMULT", "SSORTR");
            spid = idx[0]; perlen = idx[1]; nstp = idx[2]; tsmult = idx[3]; ssortr = idx[4];
        }

        /// <summary>Get Stress Periods Field Index, with the ITMP of the list packages and the recharge flags</summary>
        public static void GetStressPeriodsFieldIdx2(ApLayers apLayers, ITable pStressPeriodsTable,
            out int spid, out int perlen, out int nstp, out int tsmult, out int ssortr,
            out int riv_itmp, out int wel_itmp, out int drn_itmp, out int ghb_itmp,
            out int chd_itmp, out int rch_inrech, out int rch_inirch)
        {
            // Twelve tags: the five period columns, then the ITMP columns of RIV, WEL, DRN, GHB
            // and CHD in slots 5 to 9, then the two recharge flags in slots 10 and 11.
            int[] idx = GetTaggedFieldIdx(apLayers, "STRESSPERIODS", pStressPeriodsTable, "SPID", "PERLEN", "NSTP", "TSMULT", "SSORTR", "RIV_ITMP", "WEL_ITMP", "DRN_ITMP", "GHB_ITMP", "CHD_ITMP", "RCH_INRECH", "RCH_INIRCH");
            spid = idx[0]; perlen = idx[1]; nstp = idx[2]; tsmult = idx[3]; ssortr = idx[4];
            riv_itmp = idx[5]; wel_itmp = idx[6]; drn_itmp = idx[7]; ghb_itmp = idx[8];
            chd_itmp = idx[9]; rch_inrech = idx[10]; rch_inirch = idx[11];
        }

        /// <summary>Get Stress Periods Field Index, every column: as above, then the evapotranspiration flags</summary>
        public static void GetStressPeriodsFieldIdx2(ApLayers apLayers, ITable pStressPeriodsTable,
            out int spid, out int perlen, out int nstp, out int tsmult, out int ssortr,
            out int riv_itmp, out int wel_itmp, out int drn_itmp, out int ghb_itmp,
            out int chd_itmp, out int rch_inrech, out int rch_inirch, out int evt_insurf,
            out int evt_inevtr, out int evt_inexdp, out int evt_inievt)
        {
            // Sixteen tags: the twelve of the shorter overload in the same slots, then the four
            // EVT flags in slots 12 to 15. C# picks the overload by the number of out arguments,
            // so callers choose it by how many indexes they ask for.
            int[] idx = GetTaggedFieldIdx(apLayers, "STRESSPERIODS", pStressPeriodsTable, "SPID", "PERLEN", "NSTP", "TSMULT", "SSORTR", "RIV_ITMP", "WEL_ITMP", "DRN_ITMP", "GHB_ITMP", "CHD_ITMP", "RCH_INRECH", "RCH_INIRCH", "EVT_INSURF", "EVT_INEVTR", "EVT_INEXDP", "EVT_INIEVT");
            spid = idx[0]; perlen = idx[1]; nstp = idx[2]; tsmult = idx[3]; ssortr = idx[4];
            riv_itmp = idx[5]; wel_itmp = idx[6]; drn_itmp = idx[7]; ghb_itmp = idx[8];
            chd_itmp = idx[9]; rch_inrech = idx[10]; rch_inirch = idx[11]; evt_insurf = idx[12];
            evt_inevtr = idx[13]; evt_inexdp = idx[14]; evt_inievt = idx[15];
        }

        /// <summary>Get Cell-by-cell Flags Field Index</summary>
        public static void GetCBFlagsFieldIdx(ApLayers apLayers, ITable pCBFlagsTable,
            out int ibcfcb, out int ilpfcb, out int irivcb, out int iwelcb, out int idrncb,
            out int ighbcb, out int irchcb, out int ievtcb)
        {
            // The layer tag is passed in mixed case, unlike the upper-case tags of the other
            // helpers. The eight field tags give one cell-by-cell flag column per package, in
            // slots 0 to 7.
            int[] idx = GetTaggedFieldIdx(apLayers, "CBFlags", pCBFlagsTable, "IBCFCB", "ILPFCB", "IRIVCB", "IWELCB", "IDRNCB", "IGHBCB", "IRCHCB", "IEVTCB");
            ibcfcb = idx[0]; ilpfcb = idx[1]; irivcb = idx[2]; iwelcb = idx[3]; idrncb = idx[4];
            ighbcb = idx[5]; irchcb = idx[6]; ievtcb = idx[7];
        }

        /// <summary>Get BAS Variables Field Index</summary>
        public static void GetBASVarsFieldIdx(ApLayers apLayers, ITable pBASVarsTable,
            out int options, out int hnoflo, out int headng1, out int headng2)
        {
            // Four BASVARS tags, copied into slots 0 to 3 in the same order.
            int[] idx = GetTaggedFieldIdx(apLayers, "BASVARS", pBASVarsTable, "OPTIONS", "HNOFLO", "HEADNG1", "HEADNG2");
            options = idx[0]; hnoflo = idx[1]; headng1 = idx[2]; headng2 = idx[3];
        }

        /// <summary>Get BCF Variables Field Index</summary>
        public static void GetBCFVarsFieldIdx(ApLayers apLayers, ITable pBCFVarsTable,
            out int hdry, out int iwdflg, out int wetfct, out int iwetit, out int ihdwet)
        {
            // Five BCFVARS tags including IWDFLG. The LPFVARS list in GetLPFVarsFieldIdx has no
            // IWDFLG, so its WETFCT sits in slot 1 there but in slot 2 here.
            int[] idx = GetTaggedFieldIdx(apLayers, "BCFVARS", pBCFVarsTable, "HDRY", "IWDFLG", "WETFCT", "IWETIT", "IHDWET");
            hdry = idx[0]; iwdflg = idx[1]; wetfct = idx[2]; iwetit = idx[3]; ihdwet = idx[4];
        }

        /// <summary>Get BCF Layers Field Index</summary>
        public static void GetBCFLayersFieldIdx(ApLayers apLayers, ITable pBCFLayersTable,
            out int layer, out int layavg, out int laycon, out int trpy, out int am_sf1,
            out int am_tran, out int am_hy, out int am_vcont, out int am_sf2, out int am_wetdry)
        {
            // Ten tags: LAYER and three per-layer settings in slots 0 to 3, then the six AM_
            // columns in slots 4 to 9.
            int[] idx = GetTaggedFieldIdx(apLayers, "BCFLAYERS", pBCFLayersTable, "LAYER", "LAYAVG", "LAYCON", "TRPY", "AM_SF1", "AM_TRAN", "AM_HY", "AM_VCONT", "AM_SF2", "AM_WETDRY");
            layer = idx[0]; layavg = idx[1]; laycon = idx[2]; trpy = idx[3]; am_sf1 = idx[4];
            am_tran = idx[5]; am_hy = idx[6]; am_vcont = idx[7]; am_sf2 = idx[8];
            am_wetdry = idx[9];
        }

        /// <summary>Get BCF Properties Field Index</summary>
        public static void GetBCFPropertiesFieldIdx(ApLayers apLayers, ITable pBCFPropertiesTable,
            out int ijk, out int hy, out int tran, out int vcont, out int sf1, out int sf2,
            out int wetdry)
        {
            // Seven tags, with the cell key IJK in slot 0 and the six property columns after it.
            int[] idx = GetTaggedFieldIdx(apLayers, "BCFPROPERTIES", pBCFPropertiesTable, "IJK", "HY", "TRAN", "VCONT", "SF1", "SF2", "WETDRY");
            ijk = idx[0]; hy = idx[1]; tran = idx[2]; vcont = idx[3]; sf1 = idx[4]; sf2 = idx[5];
            wetdry = idx[6];
        }

        /// <summary>Get LPF Variables Field Index</summary>
        public static void GetLPFVarsFieldIdx(ApLayers apLayers, ITable pLPFVarsTable,
            out int hdry, out int wetfct, out int iwetit, out int ihdwet)
        {
            // Four LPFVARS tags. HDRY keeps slot 0 as in the BCF helper, while the remaining three
            // shift up by one.
            int[] idx = GetTaggedFieldIdx(apLayers, "LPFVARS", pLPFVarsTable, "HDRY", "WETFCT", "IWETIT", "IHDWET");
            hdry = idx[0]; wetfct = idx[1]; iwetit = idx[2]; ihdwet = idx[3];
        }

        /// <summary>Get LPF Layers Field Index</summary>
        public static void GetLPFLayersFieldIdx(ApLayers apLayers, ITable pLPFLayersTable,
            out int layer, out int laytyp, out int layavg, out int chani, out int layvka,
            out int laywet, out int am_hk, out int am_hani, out int am_vka, out int am_ss,
            out int am_sy, out int am_wetdry, out int am_vkcb)
        {
            // Thirteen tags: LAYER and five layer settings in slots 0 to 5, then seven AM_ columns
            // in slots 6 to 12.
            int[] idx = GetTaggedFieldIdx(apLayers, "LPFLAYERS", pLPFLayersTable, "LAYER", "LAYTYP", "LAYAVG", "CHANI", "LAYVKA", "LAYWET", "AM_HK", "AM_HANI", "AM_VKA", "AM_SS", "AM_SY", "AM_WETDRY", "AM_VKCB");
            layer = idx[0]; laytyp = idx[1]; layavg = idx[2]; chani = idx[3]; layvka = idx[4];
            laywet = idx[5]; am_hk = idx[6]; am_hani = idx[7]; am_vka = idx[8]; am_ss = idx[9];
            am_sy = idx[10]; am_wetdry = idx[11]; am_vkcb = idx[12];
        }

        /// <summary>Get LPF Properties Field Index</summary>
        public static void GetLPFPropertiesFieldIdx(ApLayers apLayers, ITable pLPFPropertiesTable,
            out int ijk, out int hk, out int hani, out int vka, out int ss, out int sy,
            out int wetdry, out int vkcb)
        {
            // Eight tags: IJK, then the seven property columns in the same order as the AM_
            // columns of GetLPFLayersFieldIdx, WETDRY before VKCB.
            int[] idx = GetTaggedFieldIdx(apLayers, "LPFPROPERTIES", pLPFPropertiesTable, "IJK", "HK", "HANI", "VKA", "SS", "SY", "WETDRY", "VKCB");
            ijk = idx[0]; hk = idx[1]; hani = idx[2]; vka = idx[3]; ss = idx[4]; sy = idx[5];
            wetdry = idx[6]; vkcb = idx[7];
        }

        /// <summary>Get CHD Field Index</summary>
        public static void GetCHDFieldIdx(ApLayers apLayers, ITable pCHDTable, out int ijk,
            out int spid, out int shead, out int ehead, out int shdfact, out int ehdfact,
            out int sourceid)
        {
            // Seven CHD tags: cell and stress period keys in slots 0 and 1, start and end head in
            // 2 and 3, their factors in 4 and 5, SOURCEID last.
            int[] idx = GetTaggedFieldIdx(apLayers, "CHD", pCHDTable, "IJK", "SPID", "SHEAD", "EHEAD", "SHDFACT", "EHDFACT", "SOURCEID");
            ijk = idx[0]; spid = idx[1]; shead = idx[2]; ehead = idx[3]; shdfact = idx[4];
            ehdfact = idx[5]; sourceid = idx[6];
        }

        /// <summary>Get DRN Field Index</summary>
        public static void GetDRNFieldIdx(ApLayers apLayers, ITable pDRNTable, out int ijk,
            out int spid, out int elev, out int cond, out int iface, out int condfact,
            out int sourceid)
        {
            // The out parameter elev is fed from the tag ELEVATION, the only list-package helper
            // here whose out name differs from its tag.
            int[] idx = GetTaggedFieldIdx(apLayers, "DRN", pDRNTable, "IJK", "SPID", "ELEVATION", "COND", "IFACE", "CONDFACT", "SOURCEID");
            ijk = idx[0]; spid = idx[1]; elev = idx[2]; cond = idx[3]; iface = idx[4];
            condfact = idx[5]; sourceid = idx[6];
        }

        /// <summary>Get GHB Field Index</summary>
        public static void GetGHBFieldIdx(ApLayers apLayers, ITable pGHBTable, out int ijk,
            out int spid, out int bhead, out int cond, out int iface, out int condfact,
            out int sourceid)
        {
            // Same seven-slot layout as DRN, with BHEAD in slot 2 where DRN has ELEVATION, so code
            // reading both tables can share slot numbers.
            int[] idx = GetTaggedFieldIdx(apLayers, "GHB", pGHBTable, "IJK", "SPID", "BHEAD", "COND", "IFACE", "CONDFACT", "SOURCEID");
            ijk = idx[0]; spid = idx[1]; bhead = idx[2]; cond = idx[3]; iface = idx[4];
            condfact = idx[5]; sourceid = idx[6];
        }

        /// <summary>Get RIV Field Index</summary>
        public static void GetRIVFieldIdx(ApLayers apLayers, ITable pRIVTable, out int ijk,
            out int spid, out int stage, out int cond, out int rbot, out int iface,
            out int condfact, out int sourceid)
        {
            // Eight tags: RBOT in slot 4 pushes IFACE, CONDFACT and SOURCEID one slot later than
            // in the DRN and GHB helpers.
            int[] idx = GetTaggedFieldIdx(apLayers, "RIV", pRIVTable, "IJK", "SPID", "STAGE", "COND", "RBOT", "IFACE", "CONDFACT", "SOURCEID");
            ijk = idx[0]; spid = idx[1]; stage = idx[2]; cond = idx[3]; rbot = idx[4];
            iface = idx[5]; condfact = idx[6]; sourceid = idx[7];
        }

        /// <summary>Get WEL Field Index</summary>
        public static void GetWELFieldIdx(ApLayers apLayers, ITable pWELTable, out int ijk,
            out int spid, out int q, out int qfact, out int iface, out int sourceid)
        {
            // Six tags: WEL has no conductance column, so Q and QFACT take slots 2 and 3, IFACE
            // slot 4 and SOURCEID slot 5.
            int[] idx = GetTaggedFieldIdx(apLayers, "WEL", pWELTable, "IJK", "SPID", "Q", "QFACT", "IFACE", "SOURCEID");
            ijk = idx[0]; spid = idx[1]; q = idx[2]; qfact = idx[3]; iface = idx[4];
            sourceid = idx[5];
        }

        /// <summary>Get EVT Variables Field Index</summary>
        public static void GetEVTVarsFieldIdx(ApLayers apLayers, ITable pEVTVarsTable,
            out int nevtop)
        {
            // A single tag gives a one-slot array, so only idx[0] exists.
            int[] idx = GetTaggedFieldIdx(apLayers, "EVTVARS", pEVTVarsTable, "NEVTOP");
            nevtop = idx[0];
        }

        /// <summary>Get EVT Arrays Field Index</summary>
        public static void GetEVTArraysFieldIdx(ApLayers apLayers, ITable pEVTArraysTable,
            out int ij, out int spid, out int surf, out int evtr, out int expd, out int ievt)
        {
            // Six tags. This table is keyed by the two-part IJ cell column rather than IJK, plus
            // SPID.
            int[] idx = GetTaggedFieldIdx(apLayers, "EVTARRAYS", pEVTArraysTable, "IJ", "SPID", "SURF", "EVTR", "EXPD", "IEVT");
            ij = idx[0]; spid = idx[1]; surf = idx[2]; evtr = idx[3]; expd = idx[4]; ievt = idx[5];
        }

        /// <summary>Get EVT Array Multipliers Field Index</summary>
        public static void GetEVTArrayMultFieldIdx(ApLayers apLayers, ITable pEVTArrayMultTable,
            out int spid, out int am_surf, out int am_evtr, out int am_expd, out int am_ievt)
        {
            // Five tags: SPID, then the AM_ columns in the same order as SURF, EVTR, EXPD and IEVT
            // in GetEVTArraysFieldIdx.
            int[] idx = GetTaggedFieldIdx(apLayers, "EVTARRAYMULT", pEVTArrayMultTable, "SPID", "AM_SURF", "AM_EVTR", "AM_EXPD", "AM_IEVT");
            spid = idx[0]; am_surf = idx[1]; am_evtr = idx[2]; am_expd = idx[3]; am_ievt = idx[4];
        }

        /// <summary>Get RCH Variables Field Index</summary>
        public static void GetRCHVarsFieldIdx(ApLayers apLayers, ITable pRCHVarsTable,
            out int nrchop)
        {
            // One tag, read as idx[0].
            int[] idx = GetTaggedFieldIdx(apLayers, "RCHVARS", pRCHVarsTable, "NRCHOP");
            nrchop = idx[0];
        }

        /// <summary>Get RCH Arrays Field Index</summary>
        public static void GetRCHArraysFieldIdx(ApLayers apLayers, ITable pRCHArraysTable,
            out int ij, out int spid, out int rech, out int irch)
        {
            // Four tags, keyed like the EVT arrays by IJ and SPID in slots 0 and 1.
            int[] idx = GetTaggedFieldIdx(apLayers, "RCHARRAYS", pRCHArraysTable, "IJ", "SPID", "RECH", "IRCH");
            ij = idx[0]; spid = idx[1]; rech = idx[2]; irch = idx[3];
        }

        /// <summary>Get RCH Array Multipliers Field Index</summary>
        public static void GetRCHArrayMultFieldIdx(ApLayers apLayers, ITable pRCHArrayMultTable,
            out int spid, out int am_rech, out int am_irch)
        {
            // Three tags: SPID, then the AM_ columns for RECH and IRCH in the order of
            // GetRCHArraysFieldIdx.
            int[] idx = GetTaggedFieldIdx(apLayers, "RCHARRAYMULT", pRCHArrayMultTable, "SPID", "AM_RECH", "AM_IRCH");
            spid = idx[0]; am_rech = idx[1]; am_irch = idx[2];
        }

        /// <summary>Get HFB6 Field Index</summary>
        public static void GetHFB6FieldIdx(ApLayers apLayers, ITable pHFB6Table, out int ijk1,
            out int ijk2, out int hydchr, out int factor, out int sourceid)
        {
            // Five tags. The two cell columns IJK1 and IJK2 take slots 0 and 1, and SOURCEID is
            // last in slot 4.
            int[] idx = GetTaggedFieldIdx(apLayers, "HFB6", pHFB6Table, "IJK1", "IJK2", "HYDCHR", "FACTOR", "SOURCEID");
            ijk1 = idx[0]; ijk2 = idx[1]; hydchr = idx[2]; factor = idx[3]; sourceid = idx[4];
        }

        /// <summary>Get Params Field Index</summary>
        public static void GetParamsFieldIdx(ApLayers apLayers, ITable pParamsTable,
            out int paramid, out int parnam, out int partype, out int tablecode, out int fieldcode,
            out int parval, out int b, out int keyval, out int bl, out int bu, out int bscal,
            out int ln, out int isens, out int loginterp, out int logminval, out int tied,
            out int source)
        {
            // Seventeen tags. Each out parameter takes its tag's name in lower case, including the
            // short ones b, bl, bu and ln; source reads the tag SOURCE from slot 16.
            int[] idx = GetTaggedFieldIdx(apLayers, "PARAMS", pParamsTable, "PARAMID", "PARNAM", "PARTYPE", "TABLECODE", "FIELDCODE", "PARVAL", "B", "KEYVAL", "BL", "BU", "BSCAL", "LN", "ISENS", "LOGINTERP", "LOGMINVAL", "TIED", "SOURCE");
            paramid = idx[0]; parnam = idx[1]; partype = idx[2]; tablecode = idx[3];
            fieldcode = idx[4]; parval = idx[5]; b = idx[6]; keyval = idx[7]; bl = idx[8];
            bu = idx[9]; bscal = idx[10]; ln = idx[11]; isens = idx[12]; loginterp = idx[13];
            logminval = idx[14]; tied = idx[15]; source = idx[16];
        }

        /// <summary>Get Parameter Instances Field Index</summary>
        public static void GetParInstancesFieldIdx(ApLayers apLayers, ITable pParInstancesTable,
            out int parinstid, out int instname, out int paramid)
        {
            // Three tags. PARAMID is also the first tag of GetParamsFieldIdx, and PARINSTID
            // returns in GetClustersFieldIdx.
            int[] idx = GetTaggedFieldIdx(apLayers, "PARINSTANCES", pParInstancesTable, "PARINSTID", "INSTNAME", "PARAMID");
            parinstid = idx[0]; instname = idx[1]; paramid = idx[2];
        }

        /// <summary>Get Clusters Field Index</summary>
        public static void GetClustersFieldIdx(ApLayers apLayers, ITable pClustersTable,
            out int clusterid, out int parinstid, out int layer, out int zoneid, out int multid)
        {
            // Five tags. PARINSTID, ZONEID and MULTID are the same tags used by the instance,
            // zone-name and multiplier-name helpers.
            int[] idx = GetTaggedFieldIdx(apLayers, "CLUSTERS", pClustersTable, "CLUSTERID", "PARINSTID", "LAYER", "ZONEID", "MULTID");
            clusterid = idx[0]; parinstid = idx[1]; layer = idx[2]; zoneid = idx[3];
            multid = idx[4];
        }

        /// <summary>Get IZ Field Index</summary>
        public static void GetIZFieldIdx(ApLayers apLayers, ITable pIZTable, out int clusterid,
            out int iz)
        {
            // Two tags. The table tag and the second field tag are both IZ, but they are looked up
            // separately: one as a layer tag and one as a field tag.
            int[] idx = GetTaggedFieldIdx(apLayers, "IZ", pIZTable, "CLUSTERID", "IZ");
            clusterid = idx[0]; iz = idx[1];
        }

        /// <summary>Get Zone Names Field Index</summary>
        public static void GetZoneNamesFieldIdx(ApLayers apLayers, ITable pZoneNamesTable,
            out int zoneid, out int zonename, out int arraymult)
        {
            // Three tags, with ZONEID in slot 0 as in GetZonesFieldIdx.
            int[] idx = GetTaggedFieldIdx(apLayers, "ZONENAMES", pZoneNamesTable, "ZONEID", "ZONENAME", "ARRAYMULT");
            zoneid = idx[0]; zonename = idx[1]; arraymult = idx[2];
        }

        /// <summary>Get Zones Field Index</summary>
        public static void GetZonesFieldIdx(ApLayers apLayers, ITable pZonesTable, out int zoneid,
            out int ij, out int izon)
        {
            // Three tags: ZONEID, the IJ cell column and IZON.
            int[] idx = GetTaggedFieldIdx(apLayers, "ZONES", pZonesTable, "ZONEID", "IJ", "IZON");
            zoneid = idx[0]; ij = idx[1]; izon = idx[2];
        }

        /// <summary>Get Multiplier Names Field Index</summary>
        public static void GetMultNamesFieldIdx(ApLayers apLayers, ITable pMultNamesTable,
            out int multid, out int multname, out int arraymult, out int function)
        {
            // Four tags, with MULTID in slot 0 as in GetMultipliersFieldIdx.
            int[] idx = GetTaggedFieldIdx(apLayers, "MULTNAMES", pMultNamesTable, "MULTID", "MULTNAME", "ARRAYMULT", "FUNCTION");
            multid = idx[0]; multname = idx[1]; arraymult = idx[2]; function = idx[3];
        }

        /// <summary>Get Multipliers Field Index</summary>
        public static void GetMultipliersFieldIdx(ApLayers apLayers, ITable pMultipliersTable,
            out int multid, out int ij, out int rmlt)
        {
            // Three tags: MULTID, the IJ cell column and RMLT.
            int[] idx = GetTaggedFieldIdx(apLayers, "MULTIPLIERS", pMultipliersTable, "MULTID", "IJ", "RMLT");
            multid = idx[0]; ij = idx[1]; rmlt = idx[2];
        }

        /// <summary>Get Flow Observations Field Index</summary>
        public static void GetFLOBFieldIdx(ApLayers apLayers, ITable pFLOBTable, out int flobid,
            out int flobtype, out int obsnam, out int irefsp, out int toffset, out int hobs,
            out int hsim, out int statistic, out int statflag, out int plotsymbol)
        {
            // Ten tags, from FLOBID in slot 0 to PLOTSYMBOL in slot 9.
            int[] idx = GetTaggedFieldIdx(apLayers, "FLOB", pFLOBTable, "FLOBID", "FLOBTYPE", "OBSNAM", "IREFSP", "TOFFSET", "HOBS", "HSIM", "STATISTIC", "STATFLAG", "PLOTSYMBOL");
            flobid = idx[0]; flobtype = idx[1]; obsnam = idx[2]; irefsp = idx[3]; toffset = idx[4];
            hobs = idx[5]; hsim = idx[6]; statistic = idx[7]; statflag = idx[8];
            plotsymbol = idx[9];
        }

        /// <summary>Get Flow Observation Factors Field Index</summary>
        public static void GetFLOBFactorsFieldIdx(ApLayers apLayers, ITable pFLOBFactorsTable,
            out int flobid, out int ijk, out int factor)
        {
            // Three tags. FLOBID links these rows to GetFLOBFieldIdx, and IJK names the cell.
            int[] idx = GetTaggedFieldIdx(apLayers, "FLOBFACTORS", pFLOBFactorsTable, "FLOBID", "IJK", "FACTOR");
            flobid = idx[0]; ijk = idx[1]; factor = idx[2];
        }

        /// <summary>Get Observation Variables Field Index</summary>
        public static void GetOBSVarsFieldIdx(ApLayers apLayers, ITable pOBSVarsTable,
            out int outnam, out int iscals, out int tomulth, out int evh, out int tomultgb,
            out int evfgb, out int tomultdr, out int evfdr, out int tomultrv, out int evfrv,
            out int tomultch, out int evfch)
        {
            // Twelve tags: OUTNAM and ISCALS, then five TOMULT/EV pairs in slots 2 to 11, each
            // pair with TOMULT first.
            int[] idx = GetTaggedFieldIdx(apLayers, "OBSVARS", pOBSVarsTable, "OUTNAM", "ISCALS", "TOMULTH", "EVH", "TOMULTGB", "EVFGB", "TOMULTDR", "EVFDR", "TOMULTRV", "EVFRV", "TOMULTCH", "EVFCH");
            outnam = idx[0]; iscals = idx[1]; tomulth = idx[2]; evh = idx[3]; tomultgb = idx[4];
            evfgb = idx[5]; tomultdr = idx[6]; evfdr = idx[7]; tomultrv = idx[8]; evfrv = idx[9];
            tomultch = idx[10]; evfch = idx[11];
        }

        /// <summary>Get Output Control Variables Field Index</summary>
        public static void GetOCVarsFieldIdx(ApLayers apLayers, ITable pOCVarsTable,
            out int ihedfm, out int iddnfm, out int ihedun, out int iddnun, out int ibdopt,
            out int iauxsv)
        {
            // Six tags, IHEDFM in slot 0 to IAUXSV in slot 5.
            int[] idx = GetTaggedFieldIdx(apLayers, "OCVARS", pOCVarsTable, "IHEDFM", "IDDNFM", "IHEDUN", "IDDNUN", "IBDOPT", "IAUXSV");
            ihedfm = idx[0]; iddnfm = idx[1]; ihedun = idx[2]; iddnun = idx[3]; ibdopt = idx[4];
            iauxsv = idx[5];
        }

        /// <summary>Get Output Control Time Steps Field Index</summary>
        public static void GetOCTSFieldIdx(ApLayers apLayers, ITable pOCTSTable, out int spid,
            out int tsnum, out int ihddfl, out int ibudfl, out int icbcfl, out int hdpr,
            out int ddpr, out int hdsv, out int ddsv)
        {
            // Nine tags: SPID and TSNUM key each row, and the seven flag columns take slots 2 to
            // 8.
            int[] idx = GetTaggedFieldIdx(apLayers, "OCTS", pOCTSTable, "SPID", "TSNUM", "IHDDFL", "IBUDFL", "ICBCFL", "HDPR", "DDPR", "HDSV", "DDSV");
            spid = idx[0]; tsnum = idx[1]; ihddfl = idx[2]; ibudfl = idx[3]; icbcfl = idx[4];
            hdpr = idx[5]; ddpr = idx[6]; hdsv = idx[7]; ddsv = idx[8];
        }

        /// <summary>Get PES Field Index</summary>
        public static void GetPESFieldIdx(ApLayers apLayers, ITable pPESTable, out int maxiter,
            out int maxchange, out int tol, out int sosc, out int ibeflg, out int iycflg,
            out int iostar, out int nopt, out int nfit, out int sosr, out int rmar, out int rmarm,
            out int iap, out int iprcov, out int iprint, out int lprint, out int csa,
            out int fconv, out int lastx)
        {
            // Nineteen tags, the longest list here. A new column must be added at the same
            // position in both the tag list and the assignments below.
            int[] idx = GetTaggedFieldIdx(apLayers, "PES", pPESTable, "MAXITER", "MAXCHANGE", "TOL", "SOSC", "IBEFLG", "IYCFLG", "IOSTAR", "NOPT", "NFIT", "SOSR", "RMAR", "RMARM", "IAP", "IPRCOV", "IPRINT", "LPRINT", "CSA", "FCONV", "LASTX");
            maxiter = idx[0]; maxchange = idx[1]; tol = idx[2]; sosc = idx[3]; ibeflg = idx[4];
            iycflg = idx[5]; iostar = idx[6]; nopt = idx[7]; nfit = idx[8]; sosr = idx[9];
            rmar = idx[10]; rmarm = idx[11]; iap = idx[12]; iprcov = idx[13]; iprint = idx[14];
            lprint = idx[15]; csa = idx[16]; fconv = idx[17]; lastx = idx[18];
        }

        /// <summary>Get Name File Field Index</summary>
        public static void GetNameFileFieldIdx(ApLayers apLayers, ITable pNameFileTable,
            out int filetype, out int nunit, out int fname, out int use)
        {
            // Four tags, FILETYPE to USE.
            int[] idx = GetTaggedFieldIdx(apLayers, "NAMEFILE", pNameFileTable, "FILETYPE", "NUNIT", "FNAME", "USE");
            filetype = idx[0]; nunit = idx[1]; fname = idx[2]; use = idx[3];
        }

        /// <summary>Get SIP Solver Field Index</summary>
        public static void GetSIPFieldIdx(ApLayers apLayers, ITable pSIPTable, out int mxiter,
            out int nparm, out int accl, out int hclose, out int ipcalc, out int wseed,
            out int iprsip)
        {
            // Seven SIP tags. MXITER, ACCL and HCLOSE reappear in other solver helpers, but each
            // helper resolves them against its own table and layer tag.
            int[] idx = GetTaggedFieldIdx(apLayers, "SIP", pSIPTable, "MXITER", "NPARM", "ACCL", "HCLOSE", "IPCALC", "WSEED", "IPRSIP");
            mxiter = idx[0]; nparm = idx[1]; accl = idx[2]; hclose = idx[3]; ipcalc = idx[4];
            wseed = idx[5]; iprsip = idx[6];
        }

        /// <summary>Get GMG Solver Field Index</summary>
        public static void GetGMGFieldIdx(ApLayers apLayers, ITable pGMGTable, out int rclose,
            out int iiter, out int hclose, out int mxiter, out int damp, out int iadamp,
            out int ioutgmg, out int iunitmhc, out int ism, out int isc, out int dup, out int dlow,
            out int chglimit, out int relax)
        {
            // Fourteen GMG tags. HCLOSE sits in slot 2 here but in slot 3 for PCG, so solver slots
            // are not interchangeable.
            int[] idx = GetTaggedFieldIdx(apLayers, "GMG", pGMGTable, "RCLOSE", "IITER", "HCLOSE", "MXITER", "DAMP", "IADAMP", "IOUTGMG", "IUNITMHC", "ISM", "ISC", "DUP", "DLOW", "CHGLIMIT", "RELAX");
            rclose = idx[0]; iiter = idx[1]; hclose = idx[2]; mxiter = idx[3]; damp = idx[4];
            iadamp = idx[5]; ioutgmg = idx[6]; iunitmhc = idx[7]; ism = idx[8]; isc = idx[9];
            dup = idx[10]; dlow = idx[11]; chglimit = idx[12]; relax = idx[13];
        }

        /// <summary>Get LMG Solver Field Index</summary>
        public static void GetLMGFieldIdx(ApLayers apLayers, ITable pLMGTable, out int stor1,
            out int stor2, out int stor3, out int icg, out int mxiter, out int mxcyc,
            out int bclose, out int damp, out int ioutamg, out int dup, out int dlow)
        {
            // Eleven LMG tags, with MXITER in slot 4 after the three STOR columns and ICG.
            int[] idx = GetTaggedFieldIdx(apLayers, "LMG", pLMGTable, "STOR1", "STOR2", "STOR3", "ICG", "MXITER", "MXCYC", "BCLOSE", "DAMP", "IOUTAMG", "DUP", "DLOW");
            stor1 = idx[0]; stor2 = idx[1]; stor3 = idx[2]; icg = idx[3]; mxiter = idx[4];
            mxcyc = idx[5]; bclose = idx[6]; damp = idx[7]; ioutamg = idx[8]; dup = idx[9];
            dlow = idx[10];
        }

        /// <summary>Get PCG Solver Field Index</summary>
        public static void GetPCGFieldIdx(ApLayers apLayers, ITable pPCGTable, out int mxiter,
            out int iter1, out int npcond, out int hclose, out int rclose, out int relax,
            out int nbpol, out int iprpcg, out int mutpcg, out int damp)
        {
            // Ten PCG tags, MXITER in slot 0 and DAMP last in slot 9.
            int[] idx = GetTaggedFieldIdx(apLayers, "PCG", pPCGTable, "MXITER", "ITER1", "NPCOND", "HCLOSE", "RCLOSE", "RELAX", "NBPOL", "IPRPCG", "MUTPCG", "DAMP");
            mxiter = idx[0]; iter1 = idx[1]; npcond = idx[2]; hclose = idx[3]; rclose = idx[4];
            relax = idx[5]; nbpol = idx[6]; iprpcg = idx[7]; mutpcg = idx[8]; damp = idx[9];
        }

        /// <summary>Get DE4 Solver Field Index</summary>
        public static void GetDE4FieldIdx(ApLayers apLayers, ITable pDE4Table, out int itmx,
            out int mxup, out int mxlow, out int mxbw, out int ifreq, out int mutd4, out int accl,
            out int hclose, out int iprd4)
        {
            // Nine DE4 tags. The iteration limit is the tag ITMX, not MXITER as in the other
            // solvers.
            int[] idx = GetTaggedFieldIdx(apLayers, "DE4", pDE4Table, "ITMX", "MXUP", "MXLOW", "MXBW", "IFREQ", "MUTD4", "ACCL", "HCLOSE", "IPRD4");
            itmx = idx[0]; mxup = idx[1]; mxlow = idx[2]; mxbw = idx[3]; ifreq = idx[4];
            mutd4 = idx[5]; accl = idx[6]; hclose = idx[7]; iprd4 = idx[8];
        }

        /// <summary>Get SOR Solver Field Index</summary>
        public static void GetSORFieldIdx(ApLayers apLayers, ITable pSORTable, out int mxiter,
            out int accl, out int hclose, out int iprsor)
        {
            // Four SOR tags, the same first three as SIP in the same order, then IPRSOR.
            int[] idx = GetTaggedFieldIdx(apLayers, "SOR", pSORTable, "MXITER", "ACCL", "HCLOSE", "IPRSOR");
            mxiter = idx[0]; accl = idx[1]; hclose = idx[2]; iprsor = idx[3];
        }

        /// <summary> Get Nums of Layers, Rows and Columns and the time and length units from a table </summary>
        public static Boolean GetDISVarsValues2(ITable pDISVarsTable,
                                                int idx_lay,
                                                int idx_row,
                                                int idx_col,
                                                int idx_itmuni,
                                                int idx_lenuni,
                                                out int numlay,
                                                out int numrow,
                                                out int numcol,
                                                out int itmuni,
                                                out int lenuni)
        {
            // As GetDISVarsValues: the last row wins, and the result is true once a row was read.
            Boolean rr = false;
            // -1 in every out value means "not read". All five stay -1 when the table has no rows
            // or the first row fails on its first value.
            numlay = numrow = numcol = itmuni = lenuni = -1;

            // Any exception ends the read, and values already assigned are kept. For example, if
            // the second row's NROW is null, Convert.ToInt32 throws and numlay holds row 2's value
            // while numrow to lenuni hold row 1's, with rr still true.
            try {
                // A null query filter selects every row. The true argument asks for a recycling
                // cursor, which is acceptable here because each row is fully read before NextRow
                // is called again.
                ICursor pCursor = pDISVarsTable.Search(null, true);
                IRow pRow = pCursor.NextRow();
                // NextRow gives null after the last row, so an empty table skips the loop and
                // returns false.
                while (pRow != null) {
                    // Convert.ToInt32 rounds a floating value to the nearest even integer (2.5
                    // gives 2, 3.5 gives 4), and throws OverflowException for a value outside the
                    // int range.
                    numlay = Convert.ToInt32(pRow.get_Value(idx_lay));
                    numrow = Convert.ToInt32(pRow.get_Value(idx_row));
                    numcol = Convert.ToInt32(pRow.get_Value(idx_col));
                    itmuni = Convert.ToInt32(pRow.get_Value(idx_itmuni));
                    lenuni = Convert.ToInt32(pRow.get_Value(idx_lenuni));
                    // rr is set only after all five values of this row have converted.
                    rr = true;
                    pRow = pCursor.NextRow();
                }
            }
            catch (Exception exc) {}
            // true means at least one row converted fully. It does not mean the values all come
            // from the last row, since a later row can fail part way.
            return (rr);
        }
        #endregion
    }
}
