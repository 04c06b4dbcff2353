// Stand-in for the native worker library AHGW_Worker.dll: the import of a MODFLOW model into the
// MODFLOW tables of a geodatabase (MODFLOW Analyst Import tools).
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;

namespace AHGW_Worker
{
    public static partial class Worker
    {
        /// <summary>
        /// Import MODFLOW Tables: reads the MODFLOW-2000 model of a name file and creates and fills the MODFLOW input tables of the geodatabase
        /// (CellIndex, MDFGlobals, NameFile, DISVars, DELRC, TopElev, BotmElev, DISLayers,
        /// StressPeriods, BASVars, Basic, BasicArrayMult, OCVars, OCTS, CBFlags, the package,
        /// solver, parameter, zone, multiplier and observation tables). The caller has deleted the
        /// old MODFLOW tables of the geodatabase first. The bundled MODFLOW executable is not run:
        /// the name file and the package files it lists are read here as MODFLOW reads them
        /// (ImportFiles.cs, ImportTables.cs): DIS, BAS6, MULT, ZONE, BCF6, LPF (with parameters),
        /// WEL, RIV, DRN, GHB, CHD, RCH and EVT (with parameters), OC (in words or numbers), HFB6,
        /// the solvers SIP, SOR, PCG, DE4, GMG and LMG, OBS, CHOB, DROB, RVOB and PES. A name-file
        /// entry commented out ("#Ftype Nunit Fname") is a NameFile row not used (Use 0) and is not
        /// read; output and list files (LIST, DATA, DATA(BINARY), GLOBAL...) are rows only. Any
        /// other package, or one that can't be read (parameters of the list packages,
        /// binary arrays, a short or broken item), stops the import with an error naming it. The
        /// empty output tables (OutputFiles, OutputTime, OutputHead, OutputDrawdown, OutputFlow)
        /// and CellIndex are made too.
        /// </summary>
        /// <param name="szMf2kexe">Path of the MODFLOW-2000 executable (default: the install's MF2K\mf2k_ahgw.exe); not run.</param>
        /// <param name="szNameFile">Path of the model's name file (.mfn, .mfs, .nam).</param>
        /// <param name="szGDBName">Path of the geodatabase written.</param>
        /// <param name="nType">What to import: 0 (the import of the tables).</param>
        /// <param name="ipMessage">Messages of the run; the function reports its errors here.</param>
        /// <param name="ipTrackCancel">Cancel tracker of the run.</param>
        /// <param name="ipEnvMgr">Environments of the run.</param>
        /// <param name="ipOutputParameter">The tool's derived output geodatabase parameter.</param>
        /// <returns>False on failure (the caller then stops without an error of its own).</returns>
        public static bool fnImportModflowTables(string szMf2kexe, string szNameFile, string szGDBName, int nType, IGPMessages ipMessage, ITrackCancel ipTrackCancel, IGPEnvironmentManager ipEnvMgr, IGPParameter ipOutputParameter)
        {
            try
            {
                var ws = ESRI.ArcGIS.StandIn.StandInData.OpenDataset(szGDBName) as IFeatureWorkspace;
                if (ws == null) return Data.Fail(ipMessage, "Could not open the geodatabase " + szGDBName + ".");
                return new MfImport(ws, ipMessage).Run(szNameFile);
            }
            catch (Exception e)
            {
                return Data.Fail(ipMessage, "The MODFLOW model could not be imported: " + e.Message);
            }
        }
    }
}
