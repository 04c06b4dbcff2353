/*
 * Shares the parameter list, derived-output validation and execution used by geoprocessing tools
 * that import a MODFLOW model into geodatabase tables. ParameterInfoGet defines four parameters in
 * a fixed order: the MF2K executable, the project name file, the geodatabase and a derived output
 * geodatabase. Execute and ValidateDerivedOutput read these back by index. Execute validates the
 * values and opens the geodatabase, clears old tables through DeleteExistingTables, then hands the
 * paths and a caller-chosen import type to the worker's import routine. Problems are written to
 * the geoprocessing message object, because Execute catches every exception itself.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Framework;

using GIS =ESRI.ArcGIS;
using ARC = ESRI.ArcGIS.ArcMapUI;
using SYS_UI=ESRI.ArcGIS.SystemUI;
using CARTO = ESRI.ArcGIS.Carto;
using DATA = ESRI.ArcGIS.Geodatabase; 
using ESRI.ArcGIS.Controls;
using SysRuntime=System.Runtime.InteropServices;

using GWConfig;



namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Import
{
   public class SharedImport
   {
     /// <summary>
     /// Forwards every argument unchanged to the worker's import routine; Execute checks its
     /// boolean result.
     /// </summary>
     private static bool fnImportModflowTables(
                     string szMf2kexe,
                     string szNameFile,
                     string szGDBName, 
                     int    nType, 
                     IGPMessages ipMessage,
                     ITrackCancel ipTrackCancel,
                     IGPEnvironmentManager ipEnvMgr,
                     IGPParameter ipOutputParameter) => AHGW_Worker.Worker.fnImportModflowTables(szMf2kexe, szNameFile, szGDBName, nType, ipMessage, ipTrackCancel, ipEnvMgr, ipOutputParameter);


      /// <summary>
      /// nType is not interpreted here; it goes straight to the import routine, so each calling
      /// tool picks its import kind with it. Every exception in the body is caught at the end and
      /// logged with error code 2.
      /// </summary>
      public static void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message, IArray parameters,int nType )
      {
         try
         {
            // Open the Utilities:
            IGPUtilities GPUtilities = new GPUtilitiesClass();

            // Call Internal Validate with the ValidationChecks parameter set to False as to not call updateParameters, updateMessages, and isLicensed.
            IGPMessages gpValidateMessages = GPUtilities.InternalValidate(parameters, paramvalues, false, false, envMgr);

            // Check for erroneous messages
            IGPMessage gpMessage = gpValidateMessages as IGPMessage;

            // Log any errors that may have occurred in InternalValidate.
            if (gpMessage.IsError())
            {
               // The combined validation result is read through IGPMessage. Any error stops the
               // run before a dataset is opened or a table is touched.
               message.AddError(2, gpMessage.Description);
               return;
            }

            // retrieve the first parameter which is in our case the MF2K executable
            IGPParameter gpParam; 
            // Element 0 is the executable path, read back as text.
            gpParam = (IGPParameter) paramvalues.get_Element(0);
            IGPValue srcvalue = GPUtilities.UnpackGPValue(gpParam);
            string szMf2kexe  = gpParam.Value.GetAsText();

            gpParam = (IGPParameter) paramvalues.get_Element(1);
            IGPValue srcvalue1 = GPUtilities.UnpackGPValue(gpParam);
            string szNameFile  = gpParam.Value.GetAsText();

            gpParam = (IGPParameter) paramvalues.get_Element(2);
            IGPValue gpOutput  = GPUtilities.UnpackGPValue(gpParam);
            // The dataset is opened here only to confirm it is a workspace. The import itself
            // works from the path text read below.
            IDataset pDS       = GPUtilities.OpenDataset(gpOutput);  // access to the workspace that is to hold the tables	   
	         IWorkspace2 pWork  = pDS as IWorkspace2;
            IWorkspace ws      = pDS as IWorkspace;
            if( null==ws)
            {
               message.AddError(2, "Could not open MODFLOW geodatabase");
               return;
            }

            // The same text serves as both the geodatabase name and the path passed on.
            string szGDBName  = gpParam.Value.GetAsText();
            string szGDBPath  = szGDBName;

            // Element 3 is the derived output geodatabase. This parameter, not the input one, is
            // what the import receives as its output parameter.
            gpParam = (IGPParameter) paramvalues.get_Element(3);
            GPUtilities.UnpackGPValue(gpParam);

            message.AddMessage("Deleting old MODFLOW tables in geodatabase.");

            // Old tables are cleared before importing. A failure here only adds a warning, and the
            // import still runs.
            bool bDelStatus = DeleteExistingTables(szGDBPath, envMgr, trackcancel );
          
            if (!bDelStatus)
            {
               message.AddWarning("Problem(s) encoutered deleting old MODFLOW Tables");							
            }

            bool bStatus = fnImportModflowTables(
                                 szMf2kexe,
                                 szNameFile,
                                 szGDBPath,
                                 nType,
                                 message, 
                                 trackcancel,
                                 envMgr,
                                 gpParam);

            // A false result ends the method without adding any message here.
            if(!bStatus)
            {
               return;
            }
         }
         catch(Exception e)
         {
            message.AddError(2, e.Message);
         }
      }




      /// <summary>
      /// Order matters: Execute and ValidateDerivedOutput address these parameters by index 0 to 3.
      /// </summary>
      public static IArray ParameterInfoGet 
      {
         get
         {
            IArray parameterArray = new ESRI.ArcGIS.esriSystem.ArrayClass();


            IGPParameterEdit gpMf2kexe       = new GPParameterClass();
            gpMf2kexe.DataType               = new DEFileTypeClass();
            // The file name is appended directly to the install path with no separator added, so
            // the install path must already end in a backslash for the default to point at the
            // right file.
            string szMf2kexe                 = GWConfig.GWConfig.GWInstallPath();
            szMf2kexe                       += "MF2K\\mf2k_ahgw.exe";
            gpMf2kexe.Value                  = (IGPValue) new DEFileTypeClass().CreateValue(szMf2kexe);

            IGPFileDomain pMFDom             = new GPFileDomainClass();
            // The file domain limits the executable choice to .exe files.
            pMFDom.AddType("exe");
            gpMf2kexe.Direction              = esriGPParameterDirection.esriGPParameterDirectionInput;
            gpMf2kexe.DisplayName            = "MODFLOW Analyst MF2K Executable";
            gpMf2kexe.Name                   = "mf2kexe";
            gpMf2kexe.ParameterType          = esriGPParameterType.esriGPParameterTypeRequired;
            gpMf2kexe.Domain                 = pMFDom as IGPDomain;
            parameterArray.Add(gpMf2kexe);

            
            IGPParameterEdit gpNameFile                                = new GPParameterClass();
            gpNameFile.DataType                                        = new DEFileTypeClass();
            gpNameFile.Value                                           = (IGPValue) new DEFileClass();
            IGPFileDomain pDom                                         = new GPFileDomainClass();
            // Project files may be .mfn, .mfs or .nam, and the "*" entry admits any other
            // extension as well.
            pDom.AddType("mfn");
            pDom.AddType("mfs");
            pDom.AddType("nam");
            pDom.AddType("*");
            gpNameFile.Direction                                       = esriGPParameterDirection.esriGPParameterDirectionInput;
            gpNameFile.DisplayName                                     = "MODFLOW Project Name File";
            gpNameFile.Name                                            = "namefile";            
            gpNameFile.ParameterType                                   = esriGPParameterType.esriGPParameterTypeRequired;
            gpNameFile.Domain                                          = pDom as IGPDomain;
            parameterArray.Add(gpNameFile);

            IGPParameterEdit gpInGDB                                   = new GPParameterClass();
            gpInGDB.DataType                                           = new DEWorkspaceTypeClass();
            gpInGDB.Value                                              = (IGPValue) new DEWorkspaceClass();
            gpInGDB.Direction                                          = esriGPParameterDirection.esriGPParameterDirectionInput;
            gpInGDB.DisplayName                                        = "MODFLOW Geodatabase";
            gpInGDB.Name                                               = "in_gdb";     
            gpInGDB.ParameterType                                      = esriGPParameterType.esriGPParameterTypeRequired;
            parameterArray.Add(gpInGDB);

            IGPParameterEdit gpOutGDB            = new GPParameterClass();
            gpOutGDB.DataType                    = new DEWorkspaceTypeClass();
            gpOutGDB.Value                       = (IGPValue) new DEWorkspaceClass();
            gpOutGDB.Direction                   = esriGPParameterDirection.esriGPParameterDirectionOutput;
            gpOutGDB.DisplayName                 = "Output Geodatabase";
            gpOutGDB.Name                        = "out_gdb";     
            // Derived means the user never fills this in; ValidateDerivedOutput copies the input
            // geodatabase value into it.
            gpOutGDB.ParameterType               = esriGPParameterType.esriGPParameterTypeDerived;
            parameterArray.Add(gpOutGDB);

            return parameterArray;
         }
      }
      /// <summary>
      /// Returns 0 when the geodatabase named in parameter 2 does not exist as a file or directory.
      /// It returns 1 when that geodatabase exists and overwrite output is on, and 2 when it exists
      /// and overwrite is off. For example, an existing Model.gdb with overwrite off yields 2, with
      /// szError set to "Geodatabase Model.gdb already exists." Any exception is swallowed and the
      /// status reached so far is returned.
      /// </summary>
      public static int ValidateDerivedOutput(IArray paramvalues, ESRI.ArcGIS.Geoprocessing.IGPUtilities GPUtilities, IGPEnvironmentManager envMgr, out string szError)
      {
         int nStatus = 0;
         szError     = "";
         try
         {
            IGPParameter gpParam; 
            gpParam            = (IGPParameter) paramvalues.get_Element(2);
            IGPValue outValue  = GPUtilities.UnpackGPValue(gpParam);
            
            IClone clone       = (outValue as IClone);
	         // A clone of the input value is packed into the output parameter, so the derived
	         // output names the same geodatabase without sharing the input's value object.
	         IGPValue pOutClone = (IGPValue)clone.Clone();

            string   szOutput  = gpParam.Value.GetAsText();
            IGeoProcessorSettings gpSettings = (IGeoProcessorSettings) envMgr;
            IGeoProcessor2 gPrc              = new GeoProcessorClass();

            if (gpSettings.OverwriteOutput)   
            {
               if((File.Exists(szOutput))  || (Directory.Exists(szOutput)))
               {                 
                  szError  = "Geodatabase " + szOutput;
                  szError += " already exists." ;
                  nStatus  = 1;
               }

            }
            else
            {
               if((File.Exists(szOutput))  || (Directory.Exists(szOutput)))
               {
                  szError  = "Geodatabase " + szOutput;
                  szError += " already exists." ;
                  nStatus  = 2;
               }
            } 

            // Packing happens whether or not the geodatabase already exists.
            gpParam = (IGPParameter) paramvalues.get_Element(3);
            GPUtilities.PackGPValue(pOutClone, gpParam);
         }
         catch(Exception )
         {
         }
         return nStatus;
      }


      /// <summary>
      /// Runs the delete MODFLOW tables function against a_gdb, setting both of its first two
      /// parameters to that path. Returns false if validation reports an error or if any step
      /// throws. Otherwise it returns true without inspecting the messages from the function's
      /// Execute.
      /// </summary>
      private static bool DeleteExistingTables(string a_gdb, IGPEnvironmentManager pEnvMgr, ITrackCancel pTrackCancel)
      {
         //we will use the delete modflow tables function
         
         IGPDataType parmDT;
         IGPParameterEdit param;
         IGPParameter parm;
         string szValue;
         bool bStatus = true;
         ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables.DeleteModflowTablesFunction fnDel;
         IArray aparams;
         IGPMessages msgs;
         IGPMessage gpMsg;

         try
         {
            try
            {
               fnDel = new ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables.DeleteModflowTablesFunction();

               aparams = fnDel.ParameterInfo;

               parm =   (IGPParameter)aparams.get_Element(0); 
               param =  (IGPParameterEdit)parm;                                  
               parmDT = parm.DataType;
      
               szValue    = a_gdb;
               param.Value                                      = parmDT.CreateValue(szValue);    
      
               parm =   (IGPParameter)aparams.get_Element(1); 
               param =  (IGPParameterEdit)parm;                                  
               parmDT = parm.DataType;
      
               szValue    = a_gdb;
               param.Value                                      = parmDT.CreateValue(szValue);    
        
               // The messages object returned by validation is reused as the message sink for
               // Execute.
               msgs = fnDel.Validate( aparams, false, pEnvMgr );
               gpMsg = msgs as IGPMessage;

               if ( gpMsg.IsError() ) 
               {
                  // The finally block still runs before this early return.
                  return false;
               }

               fnDel.Execute( aparams, pTrackCancel, pEnvMgr, (IGPMessages)msgs);
            }
            catch
            {
               bStatus = false;
            }
         }
         finally
         {
            // Clears the local references only; no explicit COM release is made for these objects.
            parmDT = null;
            param  = null;
            parm   = null;
            fnDel  = null;
            aparams = null;        
            msgs   = null;
            gpMsg  = null;
         }

         return bStatus;
      }
   }
}
