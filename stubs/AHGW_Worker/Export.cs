// Stand-in for the native worker library AHGW_Worker.dll: the functions that write the MODFLOW
// input files of the export tools. Each receives the tables (ITable) and the field indexes its
// tool resolved, the file name, the comments of the tool's comments value table (rows separated by
// ';', items with spaces in '...'), and the tool's IGPMessages and ITrackCancel. numi, numj and
// numk are the numbers of rows, columns and layers.
using System;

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
            throw new NotImplementedException();
        }

        /// <summary>
        /// Writes the MODFLOW basic package (BAS6) file szFilename: the headings szHeading1 and
        /// szHeading2 and the lines of szComments as comments, the OPTIONS line szOptions, the
        /// IBOUND array of each of the numk layers (numi rows by numj columns) from a_BasicTable by
        /// IJK with the layer's AM_IBOUND multiplier from a_BasicArrayMultTable (by LAYER), HNOFLO
        /// dHNOFLO, then each layer's STRT array with its AM_STRT multiplier. The idx_ arguments
        /// are the field indexes in their tables. Messages go to a_Message; a_TrackCancel may stop
        /// the run. False when the file could not be written.
        /// </summary>
        public static bool fnExportBasic(object a_BasicTable, object a_BasicArrayMultTable,
            string szFilename, string szHeading1, string szHeading2, string szComments, string szOptions,
            int numi, int numj, int numk, int idx_bas_IJK, int idx_bas_IBOUND, int idx_bas_STRT,
            int idx_bam_AM_IBOUND, int idx_bam_AM_STRT, int idx_bam_Layer, double dHNOFLO,
            object a_TrackCancel, object a_Message)
        {
            throw new NotImplementedException();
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
            throw new NotImplementedException();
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
            throw new NotImplementedException();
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// Writes a MODFLOW list package (RIV, DRN, GHB, WEL or CHD) file szFilename from
        /// a_ListBcTable: the lines of szComments as comments; MXACT, the cell-by-cell flag from
        /// the idx_cbf_flag field of a_CBFlags (none when a_CBFlags is null, as for CHD) and AUX
        /// with the names of the nNumAux AuxFields; then for each stress period of a_StressPeriods
        /// by SPID: ITMP (the number of rows with that SPID) and one line Layer Row Column per row,
        /// the cell from IJK (numi rows, numj columns, numk layers), followed by the nNumPrimary
        /// PrimaryFields and the AuxFields values. Messages go to a_Message; a_TrackCancel may stop
        /// the run. False when the file could not be written.
        /// </summary>
        public static bool fnExportListBc(string szFilename, string szComments, int numi, int numj, int numk,
            object a_ListBcTable, int idx_lbc_ijk, int idx_lbc_spid, int[] PrimaryFields, int nNumPrimary,
            int[] AuxFields, int nNumAux, object a_CBFlags, int idx_cbf_flag, object a_StressPeriods,
            int idx_spd_spid, object a_Message, object a_TrackCancel)
        {
            throw new NotImplementedException();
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
            throw new NotImplementedException();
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
            throw new NotImplementedException();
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
            throw new NotImplementedException();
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
            throw new NotImplementedException();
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// Writes the MODFLOW-2000 constant-head flow observation (CHOB) file szFilename:
        /// the lines of szComments as comments; NQCH NQCCH NQTCH; TOMULTCH EVFCH from tomultch and
        /// evfch; then for each observation group (FLOBID) of a_FLOBTable of the CHD type its NQOB
        /// NQCL, the observations OBSNAM IREFSP TOFFSET HOBS STATISTIC STAT-FLAG PLOT-SYMBOL, and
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// Writes the MODFLOW-2000 drain flow observation (DROB) file szFilename as
        /// fnExportPackageCHOB does for the observation groups of the DRN type, with NQDR NQCDR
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// Writes the MODFLOW-2000 river flow observation (RVOB) file szFilename as
        /// fnExportPackageCHOB does for the observation groups of the RIV type, with NQRV NQCRV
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// Writes the MODFLOW-2000 parameter-estimation (PES) file szFilename from the first row of
        /// a_PES: the lines of szComments as comments; MAX-ITER MAX-CHANGE TOL SOSC; IBEFLG IYCFLG
        /// IOSTAR NOPT NFIT SOSR RMAR RMARM IAP; IPRCOV IPRINT LPRINT; CSA FCONV LASTX, each from
        /// the field its idx_ argument gives. Messages go to a_Message; a_TrackCancel may stop the
        /// run. False when the file could not be written.
        /// </summary>
        public static bool fnExportPackagePES(string szFilename, string szComments, object a_PES,
            int idx_maxiter, int idx_maxchange, int idx_tol, int idx_sosc, int idx_ibeflg, int idx_iycflg,
            int idx_iostar, int idx_nopt, int idx_nfit, int idx_sosr, int idx_rmar, int idx_rmarm,
            int idx_iap, int idx_iprcov, int idx_iprint, int idx_lprint, int idx_csa, int idx_fconv,
            int idx_lastx, object a_Message, object a_TrackCancel)
        {
            throw new NotImplementedException();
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
            throw new NotImplementedException();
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// Writes the MODFLOW multiplier (MULT) file szFilename: the lines of szComments as
        /// comments; NML, the number of a_MultNames rows; then for each of them its MLTNAM
        /// (MULTNAME) and either its FUNCTION line or its RMLT array of numi rows by numj columns
        /// from the a_Multipliers rows of its MULTID by IJ (a constant ARRAYMULT when it has one).
        /// Messages go to a_Message; a_TrackCancel may stop the run. False when the file could not
        /// be written.
        /// </summary>
        public static bool fnExportMLTFile(string szFilename, string szComments, int numi, int numj,
            object a_Multipliers, int idx_mlt_multid, int idx_mlt_ij, int idx_mlt_rmlt, object a_MultNames,
            int idx_mnm_multid, int idx_mnm_multname, int idx_mnm_arraymult, int idx_mnm_function,
            object a_Message, object a_TrackCancel)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Writes the MODFLOW zone (ZONE) file szFilename: the lines of szComments as comments;
        /// NZN, the number of a_ZoneNames rows; then for each of them its ZONNAM (ZONENAME) and its
        /// IZON integer array of numi rows by numj columns from the a_Zones rows of its ZONEID by
        /// IJ (a constant ARRAYMULT when it has one). Messages go to a_Message; a_TrackCancel may
        /// stop the run. False when the file could not be written.
        /// </summary>
        public static bool fnExportZONFile(string szFilename, string szComments, int numi, int numj,
            object a_Zones, int idx_zon_zoneid, int idx_zon_ij, int idx_zon_izon, object a_ZoneNames,
            int idx_znm_zoneid, int idx_znm_zonename, int idx_znm_arraymult, object a_Message,
            object a_TrackCancel)
        {
            throw new NotImplementedException();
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
            throw new NotImplementedException();
        }
    }
}
