/*
 * Writes a solver settings table from a geoprocessing tool out to a text file. ExecuteSolver
 * validates the tool parameters and, if the first parameter is invalid, replaces it with the table
 * configured for the tag name. It then builds a layer-and-field description for that tag and
 * resolves it against the configuration. Next it looks up each field's column index in the table
 * and passes the table, file name, comments and indexes to the worker export routine. Every step
 * is dispatched on the same tag strings: SIP, GMG, LMG, PCG, DE4 and SOR.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.APWR.ArcHydroGPTools;

using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers
{
    /// <summary>
    /// Static helpers with no shared fields; each call builds its own collections. The tag strings
    /// must match exactly (case-sensitive) in VariableFromTagName, CheckApLayers and
    /// GetFieldIndexes, so a new solver tag needs a branch in all three plus its own CheckApLayers
    /// builder.
    /// </summary>
    public class SharedSolver
    {
        // ExportSolver function
        private static bool fnExportSolver(
            [MarshalAs(UnmanagedType.IUnknown)] object a_Table, string szFilename, string szComments, int nNumFields,
            int[] fieldIndexes, string szTagName, [MarshalAs(UnmanagedType.IUnknown)] object  a_TrackCancel,
            [MarshalAs(UnmanagedType.IUnknown)] object a_Message) =>
            AHGW_Worker.Worker.fnExportSolver(a_Table, szFilename, szComments, nNumFields, fieldIndexes, szTagName, a_TrackCancel, a_Message);
        
        /// <summary>
        /// Parameters are read by position: paramvalues element 0 is the solver table, element 1
        /// the output file name, element 2 the comments. Each failure is reported through message
        /// with code 2 and ends the method early. The configuration node is saved only after the
        /// worker reports a successful write, so a failed run leaves the saved settings unchanged.
        /// </summary>
        public static void ExecuteSolver(string tableTagName, IArray paramvalues,
		    ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message,
		    IGPUtilities GPUtilities,
            IArray parameters,
			string configNodeName, string ahProjName, string ahdName, ApFramework9.ApProgWorkMgr apProgMgr)
        {
            // Any exception from the COM or configuration calls below is turned into a tool error
            // message in the catch block rather than propagating to the geoprocessing framework.
            try
            {
                // First validation pass. An error severity here sets msgCancel, which later forces
                // a second validation even when the first message alone is not an error.
                IGPMessages pSolverMessages = GPUtilities.InternalValidate(parameters, paramvalues, false, false, envMgr);
                bool msgCancel = false;
                if (pSolverMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    msgCancel = true;

#region check solver table
                IGPParameter pSolverParameter;
                IGPValue pSolverValue;

                // Receives the configured layer for tableTagName when the table parameter has to
                // be filled from configuration.
                ApFramework9.ApLayer pLayer;
                IGPValue pGPValue2;
                // Shared text buffer: GetApLayer writes into it by ref, GPValueFromApLayer reads
                // it, and later it holds the error text built from the tag name.
                string msg = "";

                // Only the first validation message is examined; the code treats it as the verdict
                // on the table parameter at index 0.
                IGPMessage pGPMessage = pSolverMessages.GetMessage(0);

                // The table parameter failed validation, so the table configured under
                // configNodeName and ahProjName for this tag is packed into parameter 0 instead.
                // msgCancel is then set so the parameters are validated again with the substituted
                // value.
                if (pGPMessage.IsError())
                {
                    pSolverParameter = (IGPParameter)paramvalues.get_Element(0);
                    pSolverValue = GPUtilities.UnpackGPValue(pSolverParameter);
                    // Looks up the configured layer by tag name; msg comes back by ref and is
                    // passed straight to GPValueFromApLayer together with the layer.
                    pLayer = ApConfigGP.GetApLayer(ref apProgMgr, configNodeName, ahProjName, 
                        tableTagName, ref msg);
                    pGPValue2 = ApConfigGP.GPValueFromApLayer(msg, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // Writes the configured value into the parameter object itself, so the second
                    // InternalValidate call and the later reads from paramvalues both see the
                    // substituted table.
                    GPUtilities.PackGPValue(pGPValue2, pSolverParameter);
                    msgCancel = true;
                }

                // Re-validation runs only when the first pass had an error or the table was
                // replaced; otherwise the first result is reused.
                if (msgCancel)
                    pSolverMessages = GPUtilities.InternalValidate(parameters, paramvalues, false, false, envMgr);
                // Reset so that only the outcome of the latest validation decides whether to stop.
                msgCancel = false;
                pGPMessage = pSolverMessages.GetMessage(0);
                // If the first message is still an error after the possible substitution, neither
                // the user's input nor the configuration supplied a usable table.
                if (pGPMessage.IsError())
                {
                    // The error names the tool parameter rather than the tag: for tag "PCG" the
                    // text is "in_pcg_table not defined properly", and an unknown tag gives
                    // "in_invalid_table not defined properly".
                    msg = VariableFromTagName(tableTagName) + " not defined properly";
                    message.AddError(2, msg);
                    msgCancel = true;
                }

                if (msgCancel)
                    return;

                ESRI.ArcGIS.Geodatabase.ITable pSolverTable = null;
                // Reads the table from parameter 0 and returns its GP value through the out
                // argument. pGPValue2 now holds the table parameter's value, which CheckApLayers
                // links to the layer description.
                pSolverTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out pGPValue2);

                // The file name is unpacked through GPUtilities, while the comments below are read
                // directly from the parameter's Value; both are taken as plain text.
                pSolverParameter = (IGPParameter)paramvalues.get_Element(1);
                pSolverValue = GPUtilities.UnpackGPValue(pSolverParameter);
                string filename = pSolverValue.GetAsText();
                pSolverParameter = (IGPParameter)paramvalues.get_Element(2);
                IGPValue pCommentValue = pSolverParameter.Value;
                string comments = pCommentValue.GetAsText();

                // Get the table fields
                ApFramework9.ApLayers pLayers = new ApFramework9.ApLayersClass();
                // Builds the expected field list for the tag and resolves it against
                // configuration, replacing pLayers through ref. For a tag that matches no branch
                // it returns false without adding a message of its own, so the tool simply stops.
                if (!CheckApLayers(tableTagName, pGPValue2, configNodeName, ahProjName, apProgMgr, 
                    message, ref pLayers))
                    return;

                // Check if the file can be written
                if (!ExportUtils.DeleteExistingTextFile(envMgr, filename, message))
                    return;
#endregion

#region get field indexes
                // Get the field indexes
                int numFields = 0;
                // Zero-length placeholder; GetFieldIndexes replaces both numFields and the array
                // through ref with the size required by the tag.
                int[] fieldIndexes = new int[numFields];
                // Must run after CheckApLayers, because it resolves column positions using the
                // layer collection that call filled in. On success numFields equals
                // fieldIndexes.Length, and both go to the worker along with the tag name.
                if (!GetFieldIndexes(tableTagName, pLayers, pSolverTable, ref numFields, ref fieldIndexes,
                    message))
                    return;
#endregion

                // Export the package file
                if (fnExportSolver(pSolverTable, filename, comments, numFields, fieldIndexes, tableTagName,
                    trackcancel, message) == false)
                {
                    // The worker gives only a boolean result, so this generic error is the only
                    // detail added for a failed write.
                    message.AddError(2, "Could not write Solver file.");
                    return;
                }

                // Save the values the user picked to the .ahd file
                apProgMgr.pXMLMgr.SaveNode2File(ref ahdName, ref configNodeName);

            }
            catch (Exception e)
            {					
				// Catches every exception type and reports only its Message text, as error code 2
				// like the other failures in this method.
				message.AddError(2, e.Message);
            }
        }

        /// <summary>
        /// Maps a solver tag to the name of its tool table parameter, used only to build the error
        /// text in ExecuteSolver. Matching is exact and case-sensitive; any other string, including
        /// an empty one, yields "in_invalid_table".
        /// </summary>
        protected static string VariableFromTagName(string a_TagName)
        {
            string var = "in_invalid_table";
            if (a_TagName == "SIP")
                var = "in_sip_table";
            else if (a_TagName == "GMG")
                var = "in_gmg_table";
            else if (a_TagName == "LMG")
                var = "in_lmg_table";
            else if (a_TagName == "PCG")
                var = "in_pcg_table";
            else if (a_TagName == "DE4")
                var = "in_de4_table";
            else if (a_TagName == "SOR")
                var = "in_sor_table";

            // Returns the default "in_invalid_table" when no branch matched.
            return var;
        }

        /// <summary>
        /// Chooses the layer builder for the tag. The chosen builder replaces apLayers with a new
        /// collection holding one layer named after the tag. An unrecognised tag returns false and
        /// leaves apLayers as the caller passed it.
        /// </summary>
        protected static bool CheckApLayers(string tableTagName,
            IGPValue pSolverValue,
            string configNodeName, 
            string ahProjName, 
            ApFramework9.ApProgWorkMgr apProgMgr,
            IGPMessages message,
            ref ApFramework9.ApLayers apLayers)
        {

            // Each branch passes the builder's false straight through; the builder has already
            // added the error message, so none is added here.
            if (tableTagName == "SIP")
            {
                if (!CheckApLayersSIP(pSolverValue, configNodeName, ahProjName,
                    apProgMgr, message, ref apLayers))
                    return false;
            }
            else if (tableTagName == "GMG")
            {
                if (!CheckApLayersGMG(pSolverValue, configNodeName, ahProjName,
                    apProgMgr, message, ref apLayers))
                    return false;
            }
            else if (tableTagName == "LMG")
            {
                if (!CheckApLayersLMG(pSolverValue, configNodeName, ahProjName,
                    apProgMgr, message, ref apLayers))
                    return false;
            }
            else if (tableTagName == "PCG")
            {
                if (!CheckApLayersPCG(pSolverValue, configNodeName, ahProjName,
                    apProgMgr, message, ref apLayers))
                    return false;
            }
            else if (tableTagName == "DE4")
            {
                if (!CheckApLayersDE4(pSolverValue, configNodeName, ahProjName,
                    apProgMgr, message, ref apLayers))
                    return false;
            }
            else if (tableTagName == "SOR")
            {
                if (!CheckApLayersSOR(pSolverValue, configNodeName, ahProjName,
                    apProgMgr, message, ref apLayers))
                    return false;
            }
            else
                return false;

            // Reached only when a known tag's builder succeeded.
            return true;
        }


        /// <summary>
        /// Describes the SIP table as one input layer tagged "SIP" with seven fields, each with
        /// MustExist = 1. It then asks the configuration layer to resolve that description against
        /// the table value. Any non-empty msg from that call counts as failure and is reported as
        /// an error.
        /// </summary>
        protected static bool CheckApLayersSIP(IGPValue pSolverValue,
            string configNodeName, 
            string ahProjName, 
            ApFramework9.ApProgWorkMgr apProgMgr,
            IGPMessages message,
            ref ApFramework9.ApLayers apLayers)
        {
            // Maps each layer tag to the GP value that supplies its table. Here it gets a single
            // entry, "SIP", pointing at the user's table.
            Hashtable layerHash = new Hashtable();
            // A fresh collection replaces whatever the caller passed, so after this call apLayers
            // holds only the SIP layer.
            apLayers = new ApFramework9.ApLayersClass();
            ApFramework9.ApFields apFields;
            ApFramework9.ApField pField;

            // ForInput marks the layer as being read from, not written to.
            ApFramework9.ApLayer pLayer = new ApFramework9.ApLayerClass();
            string key = "";
            pLayer.TagName = "SIP";
            pLayer.ForInput = true;
            apFields = pLayer.Fields;

            // Each field is registered under a key equal to its own tag name. The same key is
            // passed by ref to Add because the COM collection takes its arguments by reference.
            key = "MXITER";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "NPARM";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "ACCL";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "HCLOSE";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key); 

            key = "IPCALC";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key); 

            key = "WSEED";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "IPRSIP";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            // The layer is keyed by its tag name both in apLayers and in layerHash, which is how
            // the collection call pairs the description with its GP value.
            key = pLayer.TagName;
            apLayers.Add(ref pLayer, ref key);
            layerHash.Add(pLayer.TagName, pSolverValue);
            string msg = "";

            // msg comes back by ref; it stays empty on success, and any text means the configured
            // table or fields could not be matched.
            ApConfigGP.GetApLayersByGPValueCollection(ref apProgMgr, configNodeName, ahProjName, 
                apLayers, layerHash, ref msg);
            // The builder reports the configuration message itself and returns false, so
            // CheckApLayers and ExecuteSolver only have to stop.
            if (msg.Length > 0)
            {
                message.AddError(2, msg);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Builds the GMG description: one layer tagged "GMG" with fourteen fields. Ten are marked
        /// MustExist = 1, and four (IUNITMHC, DUP, DLOW, CHGLIMIT) are marked MustExist = 2.
        /// Resolution and error reporting follow the same steps as CheckApLayersSIP.
        /// </summary>
        protected static bool CheckApLayersGMG(IGPValue pSolverValue,
            string configNodeName, 
            string ahProjName, 
            ApFramework9.ApProgWorkMgr apProgMgr,
            IGPMessages message,
            ref ApFramework9.ApLayers apLayers)
        {
            Hashtable layerHash = new Hashtable();
            apLayers = new ApFramework9.ApLayersClass();
            ApFramework9.ApFields apFields;
            ApFramework9.ApField pField;

            ApFramework9.ApLayer pLayer = new ApFramework9.ApLayerClass();
            string key = "";
            pLayer.TagName = "GMG";
            pLayer.ForInput = true;
            apFields = pLayer.Fields;

            key = "RCLOSE";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "IITER";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "HCLOSE";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key); 

            key = "MXITER";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key); 

            key = "DAMP";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "IADAMP";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "IOUTGMG";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            // IUNITMHC is the first field with MustExist = 2. It sits at position 7 in the list,
            // counting from RCLOSE at 0.
            key = "IUNITMHC";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 2;
            apFields.Add(ref pField, ref key);

            key = "ISM";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "ISC";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            // DUP, DLOW and CHGLIMIT also carry MustExist = 2 and fall at positions 10, 11 and 12
            // in the list order.
            key = "DUP";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 2;
            apFields.Add(ref pField, ref key);

            key = "DLOW";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 2;
            apFields.Add(ref pField, ref key);

            key = "CHGLIMIT";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 2;
            apFields.Add(ref pField, ref key);

            key = "RELAX";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = pLayer.TagName;
            apLayers.Add(ref pLayer, ref key);
            layerHash.Add(pLayer.TagName, pSolverValue);
            string msg = "";

            // Same resolution call as the other builders; only the field list differs from one tag
            // to the next.
            ApConfigGP.GetApLayersByGPValueCollection(ref apProgMgr, configNodeName, ahProjName, 
                apLayers, layerHash, ref msg);
            if (msg.Length > 0)
            {
                message.AddError(2, msg);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Builds the LMG description: one layer tagged "LMG" with eleven fields, all MustExist =
        /// 1. Unlike the GMG list, DUP and DLOW are marked 1 here. Resolution and error reporting
        /// match CheckApLayersSIP.
        /// </summary>
        protected static bool CheckApLayersLMG(IGPValue pSolverValue,
            string configNodeName, 
            string ahProjName, 
            ApFramework9.ApProgWorkMgr apProgMgr,
            IGPMessages message,
            ref ApFramework9.ApLayers apLayers)
        {
            Hashtable layerHash = new Hashtable();
            apLayers = new ApFramework9.ApLayersClass();
            ApFramework9.ApFields apFields;
            ApFramework9.ApField pField;

            ApFramework9.ApLayer pLayer = new ApFramework9.ApLayerClass();
            string key = "";
            pLayer.TagName = "LMG";
            pLayer.ForInput = true;
            apFields = pLayer.Fields;

            key = "STOR1";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "STOR2";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "STOR3";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "ICG";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "MXITER";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "MXCYC";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "BCLOSE";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "DAMP";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "IOUTAMG";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            // DUP and DLOW appear again under the same keys as in the GMG list. They do not
            // collide, because each builder fills a new collection.
            key = "DUP";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "DLOW";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = pLayer.TagName;
            apLayers.Add(ref pLayer, ref key);
            layerHash.Add(pLayer.TagName, pSolverValue);
            string msg = "";

            // A non-empty msg aborts before any field lookup is attempted.
            ApConfigGP.GetApLayersByGPValueCollection(ref apProgMgr, configNodeName, ahProjName, 
                apLayers, layerHash, ref msg);
            if (msg.Length > 0)
            {
                message.AddError(2, msg);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Builds the PCG description: one layer tagged "PCG" with ten fields, all MustExist = 1.
        /// Resolution and error reporting match the other builders.
        /// </summary>
        protected static bool CheckApLayersPCG(IGPValue pSolverValue,
            string configNodeName, 
            string ahProjName, 
            ApFramework9.ApProgWorkMgr apProgMgr,
            IGPMessages message,
            ref ApFramework9.ApLayers apLayers)
        {
            Hashtable layerHash = new Hashtable();
            apLayers = new ApFramework9.ApLayersClass();
            ApFramework9.ApFields apFields;
            ApFramework9.ApField pField;

            ApFramework9.ApLayer pLayer = new ApFramework9.ApLayerClass();
            string key = "";
            pLayer.TagName = "PCG";
            pLayer.ForInput = true;
            apFields = pLayer.Fields;

            key = "MXITER";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "ITER1";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "NPCOND";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "HCLOSE";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "RCLOSE";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "RELAX";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "NBPOL";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "IPRPCG";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "MUTPCG";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "DAMP";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = pLayer.TagName;
            apLayers.Add(ref pLayer, ref key);
            layerHash.Add(pLayer.TagName, pSolverValue);
            string msg = "";

            // Resolves the PCG description against the table value passed in through layerHash.
            ApConfigGP.GetApLayersByGPValueCollection(ref apProgMgr, configNodeName, ahProjName, 
                apLayers, layerHash, ref msg);
            if (msg.Length > 0)
            {
                message.AddError(2, msg);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Builds the DE4 description: one layer tagged "DE4" with nine fields, all MustExist = 1.
        /// Resolution and error reporting match the other builders.
        /// </summary>
        protected static bool CheckApLayersDE4(IGPValue pSolverValue,
            string configNodeName, 
            string ahProjName, 
            ApFramework9.ApProgWorkMgr apProgMgr,
            IGPMessages message,
            ref ApFramework9.ApLayers apLayers)
        {
            Hashtable layerHash = new Hashtable();
            apLayers = new ApFramework9.ApLayersClass();
            ApFramework9.ApFields apFields;
            ApFramework9.ApField pField;

            ApFramework9.ApLayer pLayer = new ApFramework9.ApLayerClass();
            string key = "";
            pLayer.TagName = "DE4";
            pLayer.ForInput = true;
            apFields = pLayer.Fields;

            key = "ITMX";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "MXUP";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "MXLOW";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "MXBW";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);
            
            key = "IFREQ";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "MUTD4";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "ACCL";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "HCLOSE";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "IPRD4";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = pLayer.TagName;
            apLayers.Add(ref pLayer, ref key);
            layerHash.Add(pLayer.TagName, pSolverValue);
            string msg = "";

            // Resolves the DE4 description; any returned text becomes a code 2 error.
            ApConfigGP.GetApLayersByGPValueCollection(ref apProgMgr, configNodeName, ahProjName, 
                apLayers, layerHash, ref msg);
            if (msg.Length > 0)
            {
                message.AddError(2, msg);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Builds the SOR description, the smallest list: one layer tagged "SOR" with four fields,
        /// all MustExist = 1. Resolution and error reporting match the other builders.
        /// </summary>
        protected static bool CheckApLayersSOR(IGPValue pSolverValue,
            string configNodeName, 
            string ahProjName, 
            ApFramework9.ApProgWorkMgr apProgMgr,
            IGPMessages message,
            ref ApFramework9.ApLayers apLayers)
        {
            Hashtable layerHash = new Hashtable();
            apLayers = new ApFramework9.ApLayersClass();
            ApFramework9.ApFields apFields;
            ApFramework9.ApField pField;

            ApFramework9.ApLayer pLayer = new ApFramework9.ApLayerClass();
            string key = "";
            pLayer.TagName = "SOR";
            pLayer.ForInput = true;
            apFields = pLayer.Fields;

            key = "MXITER";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "ACCL";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "HCLOSE";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = "IPRSOR";
            pField = new ApFramework9.ApFieldClass();
            pField.TagName = key;
            pField.MustExist = 1;
            apFields.Add(ref pField, ref key);

            key = pLayer.TagName;
            apLayers.Add(ref pLayer, ref key);
            layerHash.Add(pLayer.TagName, pSolverValue);
            string msg = "";

            // Resolves the SOR description; any returned text becomes a code 2 error.
            ApConfigGP.GetApLayersByGPValueCollection(ref apProgMgr, configNodeName, ahProjName, 
                apLayers, layerHash, ref msg);
            if (msg.Length > 0)
            {
                message.AddError(2, msg);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Fills fieldIndexes with table column positions obtained from the SharedFeatures getter
        /// for the tag, with -1 marking a field that was not found. The array sizes are 7, 14, 11,
        /// 10, 9 and 4, the same as the field counts in the matching builders. An unknown tag
        /// returns false with numFields 0, an empty array and no message.
        /// </summary>
        protected static bool GetFieldIndexes(string tableTagName, ApFramework9.ApLayers apLayers,
            ITable pSolverTable, 
            ref int numFields, 
            ref int[] fieldIndexes,
            IGPMessages message)
        {
            // Reset first, so a caller never keeps stale values when the tag matches no branch.
            numFields = 0;
            fieldIndexes = new int[0];

            if (tableTagName == "SIP")
            {
                numFields = 7;
                fieldIndexes = new int[numFields];
                // Each out argument writes directly into an array slot, so slot order follows the
                // getter's parameter order; this is the order the worker receives.
                SharedFeatures.GetSIPFieldIdx(apLayers, pSolverTable, 
                    out fieldIndexes[0], out fieldIndexes[1], out fieldIndexes[2], out fieldIndexes[3],
                    out fieldIndexes[4], out fieldIndexes[5], out fieldIndexes[6]);
                // A single missing column fails the whole export with one generic message that
                // names the tag but not the field.
                for (int i = 0; i < numFields; i++)
                {
                    if (fieldIndexes[i] == -1)
                    {
                        message.AddError(2, "Could not find SIP table fields.");
                        return false;
                    }
                }
                return true;
            }
            if (tableTagName == "GMG")
            {
                numFields = 14;
                fieldIndexes = new int[numFields];
                SharedFeatures.GetGMGFieldIdx(apLayers, pSolverTable,
                    out fieldIndexes[0], out fieldIndexes[1], out fieldIndexes[2], out fieldIndexes[3],
                    out fieldIndexes[4], out fieldIndexes[5], out fieldIndexes[6], out fieldIndexes[7],
                    out fieldIndexes[8], out fieldIndexes[9], out fieldIndexes[10], out fieldIndexes[11],
                    out fieldIndexes[12], out fieldIndexes[13]);
                for (int i = 0; i < numFields; i++)
                {
                    // Only ten of the fourteen slots are required. Slots 7, 10, 11 and 12 may stay
                    // -1; in the CheckApLayersGMG list order these are IUNITMHC, DUP, DLOW and
                    // CHGLIMIT, the four fields marked MustExist = 2. The condition does not use
                    // i, so one check decides the result.
                    if (fieldIndexes[0] == -1 ||
                        fieldIndexes[1] == -1 ||
                        fieldIndexes[2] == -1 ||
                        fieldIndexes[3] == -1 ||
                        fieldIndexes[4] == -1 ||
                        fieldIndexes[5] == -1 ||
                        fieldIndexes[6] == -1 ||
                        fieldIndexes[8] == -1 ||
                        fieldIndexes[9] == -1 ||
                        fieldIndexes[13] == -1)
                    {
                        message.AddError(2, "Could not find GMG table fields.");
                        return false;
                    }
                }
                return true;
            }
            if (tableTagName == "LMG")
            {
                numFields = 11;
                fieldIndexes = new int[numFields];
                // Eleven slots, checked one by one below; every LMG field is required.
                SharedFeatures.GetLMGFieldIdx(apLayers, pSolverTable,
                    out fieldIndexes[0], out fieldIndexes[1], out fieldIndexes[2], out fieldIndexes[3],
                    out fieldIndexes[4], out fieldIndexes[5], out fieldIndexes[6], out fieldIndexes[7],
                    out fieldIndexes[8], out fieldIndexes[9], out fieldIndexes[10]);
                for (int i = 0; i < numFields; i++)
                {
                    if (fieldIndexes[i] == -1)
                    {
                        message.AddError(2, "Could not find LMG table fields.");
                        return false;
                    }
                }
                return true;
            }
            if (tableTagName == "PCG")
            {
                numFields = 10;
                fieldIndexes = new int[numFields];
                // Ten slots, checked one by one below; every PCG field is required.
                SharedFeatures.GetPCGFieldIdx(apLayers, pSolverTable,
                    out fieldIndexes[0], out fieldIndexes[1], out fieldIndexes[2], out fieldIndexes[3],
                    out fieldIndexes[4], out fieldIndexes[5], out fieldIndexes[6], out fieldIndexes[7],
                    out fieldIndexes[8], out fieldIndexes[9]);
                for (int i = 0; i < numFields; i++)
                {
                    if (fieldIndexes[i] == -1)
                    {
                        message.AddError(2, "Could not find PCG table fields.");
                        return false;
                    }
                }
                return true;
            }
            if (tableTagName == "DE4")
            {
                numFields = 9;
                fieldIndexes = new int[numFields];
                // Nine slots, checked one by one below; every DE4 field is required.
                SharedFeatures.GetDE4FieldIdx(apLayers, pSolverTable,
                    out fieldIndexes[0], out fieldIndexes[1], out fieldIndexes[2], out fieldIndexes[3],
                    out fieldIndexes[4], out fieldIndexes[5], out fieldIndexes[6], out fieldIndexes[7],
                    out fieldIndexes[8]);
                for (int i = 0; i < numFields; i++)
                {
                    if (fieldIndexes[i] == -1)
                    {
                        message.AddError(2, "Could not find DE4 table fields.");
                        return false;
                    }
                }
                return true;
            }
            if (tableTagName == "SOR")
            {
                numFields = 4;
                fieldIndexes = new int[numFields];
                // Four slots, checked one by one below; every SOR field is required.
                SharedFeatures.GetSORFieldIdx(apLayers, pSolverTable,
                    out fieldIndexes[0], out fieldIndexes[1], out fieldIndexes[2], out fieldIndexes[3]);
                for (int i = 0; i < numFields; i++)
                {
                    if (fieldIndexes[i] == -1)
                    {
                        message.AddError(2, "Could not find SOR table fields.");
                        return false;
                    }
                }
                return true;
            }

            // Reached only for a tag outside the six handled above; numFields and fieldIndexes
            // keep the zero values set at the start.
            return false;
        }

    }
}
