/*
 * Reads section lines and geosections from an XML file and writes them into two feature classes.
 * ParameterInfo builds the tool's four parameters from the layer setup in the config document.
 * Validate caches those parameters, and Validate and Execute both refill a layer parameter from
 * the config when its check fails, then validate again. Execute resolves both feature classes and
 * checks their required fields through ApConfigGP. It reads the XML attribute names from config
 * function parameters, then inserts one Z-aware polyline per SectionLine node and one multipatch
 * per GeoSection node. The manager, config node and project fields are shared state: ParameterInfo
 * sets them, and Execute's refill step uses them before Execute loads them again.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using System.Windows.Forms;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesFile;
using System.Collections;
using System.Globalization;
using System.Xml;
using ESRI.ArcGIS.Analyst3D;
using ArcHydroGW.GPFactory;
using ApFramework9;
using ESRI.ArcGIS.Geoprocessor;

using ESRI.APWR.ArcHydroGPTools;


namespace ArcHydroGW.SubsurfaceAnalyst.GPtoolkit.Import3D
{
    /// <summary>
    /// Geoprocessing function exposed to COM under a fixed GUID and ProgId; ClassInterfaceType.None
    /// exposes it only through the interfaces it implements, here IGPFunction.
    /// </summary>
    [Guid("e9f0d579-210c-47a3-92d3-0ef02180ac21")]
    [ProgId("ArcHydroGW.SubsurfaceAnalyst.GPtoolkit.Import3D.XMLToGeoSectionFunction")]
    [ClassInterface(ClassInterfaceType.None)]
    public class ImportGeoSectionFromXMLFunction : IGPFunction
    {
        /// <summary>
        /// Parameter definitions from ParameterInfo, cached by the first Validate call; Execute
        /// validates against these, so it relies on Validate having run first.
        /// </summary>
        IArray m_Parameters;
        /// <summary>
        /// Shared utilities for validating parameters, packing and unpacking values and decoding
        /// layers into feature classes.
        /// </summary>
        IGPUtilities m_GPUtilities;
        /// <summary>
        /// Config manager loaded from the config document; ParameterInfo sets it and Execute
        /// replaces it, and the refill steps in Validate and Execute read layer definitions through
        /// it.
        /// </summary>
        ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Config node name returned by LoadXml; it is the first argument to each config lookup,
        /// including GetFunctionParam.
        /// </summary>
        string m_configNodeName;
        /// <summary>
        /// Project name read from the "ahgwprojectname" environment value; ParameterInfo turns null
        /// into an empty string.
        /// </summary>
        string m_ahProjName;
        /// <summary>
        /// Used only to read the "ahgwdocument" and "ahgwprojectname" environment values.
        /// </summary>
        ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;
        /// <summary>
        /// Path of the config document; when the environment value is null or empty it falls back
        /// to GWConfig.GWXMlFile().
        /// </summary>
        string m_ahdName;

        /// <summary>
        /// Tool name returned by Name and used by FullName to look the function up in
        /// AHFunctionFactory.
        /// </summary>
        string m_ToolName = "ImportGeoSectionFromXML";
        string m_metadatafile = "ImportGeoSectionFromXML.xml";
        int m_HelpContextID = 7340000;
        string m_szHelpFile = "ArcHydroGW.chm";




        /// <summary>
        /// Only the utilities and the geoprocessor are built here; the config fields stay null
        /// until ParameterInfo or Execute fills them.
        /// </summary>
        public ImportGeoSectionFromXMLFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #region dialog (should be) empty

        /// <summary>
        /// Returning null gives the tool no custom dialog class.
        /// </summary>
        public UID DialogCLSID
        {
            get
            {
                return null;
            }
        }

        #endregion

        public string DisplayName
        {
            get { return "Import GeoSection From XML"; }
        }





        /// <summary>
        /// Runs the import. The order is fixed: validate, refill the layer parameters and validate
        /// again, resolve the feature classes, load the config, check the required fields, then
        /// insert section lines before geosections. Any failure before the inserts returns after
        /// adding an error with code 2.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // First validation pass; messages come back indexed by parameter position, so message
            // 1 belongs to the geosection layer and message 2 to the section line layer.
            IGPMessages returnMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

            #region second chance
            bool tryAgain = false;
            if (returnMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
            {
                tryAgain = true;
            }
            IGPParameter chp;
            ApLayer hLayer;
            IGPValue cgpv;
            string ttName = "";
            // An error on parameter 0, the XML file, only forces revalidation; nothing is refilled
            // for it.
            IGPMessage gpmsg = returnMessages.GetMessage(0);
            if (gpmsg.IsError())
            {
                tryAgain = true;
            }
            // If the geosection layer parameter fails, its value is replaced by the GEOSECTION
            // layer from the config, read through the manager fields ParameterInfo set.
            gpmsg = returnMessages.GetMessage(1);
            if (gpmsg.IsError())
            {

                //forces input feature class into paramvalues
                chp = (IGPParameter)paramvalues.get_Element(1);
                m_GPUtilities.UnpackGPValue(chp);
                // ttName is filled by GetApLayer and passed on to GPValueFromApLayer to build the
                // replacement value.
                hLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "GEOSECTION", ref ttName);
                cgpv = ApConfigGP.GPValueFromApLayer(ttName, hLayer, esriGPParameterDirection.esriGPParameterDirectionInput); //getting the paramvalues stuff and stick it in
                m_GPUtilities.PackGPValue(cgpv, chp);
                tryAgain = true;
            }
            // Same refill for parameter 2, using the config's SECTIONLINE layer.
            gpmsg = returnMessages.GetMessage(2);
            if (gpmsg.IsError())
            {
                //forces input feature class into paramvalues
                chp = (IGPParameter)paramvalues.get_Element(2);
                m_GPUtilities.UnpackGPValue(chp);
                hLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "SECTIONLINE", ref ttName);
                cgpv = ApConfigGP.GPValueFromApLayer(ttName, hLayer, esriGPParameterDirection.esriGPParameterDirectionInput); //getting the paramvalues stuff and stick it in
                m_GPUtilities.PackGPValue(cgpv, chp);
                tryAgain = true;
            }
            //if any of the above are true, go into second chance validation...
            if (tryAgain)
            {
                // Second-chance validation runs on the refilled values.
                returnMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            }
            #endregion
            // From here the flag means errors that remain after the second pass; only parameters 1
            // and 2 are checked again, and either failure stops Execute before anything is read or
            // written.
            tryAgain = false;
            gpmsg = returnMessages.GetMessage(1);
            if (gpmsg.IsError())
            {
                message.AddError(2, "in_geosection is not defined properly");
                tryAgain = true;
            }
            gpmsg = returnMessages.GetMessage(2);
            if (gpmsg.IsError())
            {
                message.AddError(2, "in_sectionline is not defined properly");
                tryAgain = true;
            }
            //if gp is still having problems... here's a way out...
            if (tryAgain)
            {
                return;
            }

            //GP.. assignments
            IGPParameter p = (IGPParameter)paramvalues.get_Element(0);
            m_GPUtilities.UnpackGPValue(p);
            // Parameter 0 gives the XML file path as text; XmlDocument.Load opens it further down.
            string XMLPath = p.Value.GetAsText();
            
            p = (IGPParameter)paramvalues.get_Element(1);
            IGPValue geoSectionValue = m_GPUtilities.UnpackGPValue(p);
            IFeatureClass geoSection;
            IQueryFilter qf;
            // DecodeFeatureLayer turns the layer value into its feature class; a null class means
            // the layer could not be opened, and Execute stops.
            m_GPUtilities.DecodeFeatureLayer(geoSectionValue, out geoSection, out qf);
            if (geoSection == null)
            {
                message.AddError(2, "Could not open GeoSection Feature class.");
                return;
            }
            p = (IGPParameter)paramvalues.get_Element(2);
            IGPValue sectionLineValue = m_GPUtilities.UnpackGPValue(p);
            IFeatureClass sectionLine;
            // The same qf variable receives the section line's filter; neither filter is applied
            // to the inserts below.
            m_GPUtilities.DecodeFeatureLayer(sectionLineValue, out sectionLine, out qf);
            if (sectionLine == null)
            {
                message.AddError(2, "Could not open Section Line Feature class.");
                return;
            }
            
            p = (IGPParameter)paramvalues.get_Element(3);
            m_GPUtilities.UnpackGPValue(p);
            
            //GP app setup
            m_ahdName = (string)m_gp.GetEnvironmentValue ("ahgwdocument");
            if (m_ahdName == null || m_ahdName.Length == 0) {
                m_ahdName = GWConfig.GWConfig.GWXMlFile();
            }
            m_ahProjName = (string)m_gp.GetEnvironmentValue ("ahgwprojectname");
            m_apProgMgr = new ApProgWorkMgrClass();
            // LoadXml takes the path by ref and returns the node name that every later config call
            // needs.
            m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

            //cgpv creations

            Hashtable ttGPValues = new Hashtable();
            // ApLayers describes the two layers and their required fields, and ttGPValues maps
            // each layer's tag name to the GP value the user chose, so the config check can match
            // them.
            ApLayers ApLayers = new ApLayersClass ();
            ApFields hFields;
            ApField hField;
            string fName = "";

            //make a ApLayers object of just the GEOSECTION, with fields to match what we are after...
            hLayer = new ApLayerClass ();
            // GEOSECTION is declared as an input layer that must have HydroID, HYDROCODE,
            // SECTIONID, SNAME, HGUID and HGUCODE.
            hLayer.TagName = "GEOSECTION";
            hLayer.ForInput = true;
            //fields setting
            hFields = hLayer.Fields;
            fName = "HydroID";
            hField = new ApFieldClass();
            hField.TagName = fName;
            hField.MustExist = (short)ApFieldMustExist.apFMERequired;
            hFields.Add(ref hField, ref fName);
            fName = "HYDROCODE";
            hField = new ApFieldClass();
            hField.TagName = fName;
            hField.MustExist = (short)ApFieldMustExist.apFMERequired;
            hFields.Add(ref hField, ref fName);
            fName = "SECTIONID";
            hField = new ApFieldClass();
            hField.TagName = fName;
            hField.MustExist = (short)ApFieldMustExist.apFMERequired;
            hFields.Add(ref hField, ref fName);
            fName = "SNAME";
            hField = new ApFieldClass();
            hField.TagName = fName;
            hField.MustExist = (short)ApFieldMustExist.apFMERequired;
            hFields.Add(ref hField, ref fName);
            fName = "HGUID";
            hField = new ApFieldClass();
            hField.TagName = fName;
            hField.MustExist = (short)ApFieldMustExist.apFMERequired;
            hFields.Add(ref hField, ref fName);
            fName = "HGUCODE";
            hField = new ApFieldClass();
            hField.TagName = fName;
            hField.MustExist = (short)ApFieldMustExist.apFMERequired;
            hFields.Add(ref hField, ref fName);
            fName = hLayer.TagName;
            ApLayers.Add(ref hLayer, ref fName);
            // The key must equal the tag name used in ApLayers.Add so the checker can pair the
            // layer with the geoSection value.
            ttGPValues.Add(hLayer.TagName, geoSectionValue);
            //make a ApLayers object of just the SECTIONLINE, with fields to match what we are after...
            hLayer = new ApLayerClass();
            // SECTIONLINE must have HydroID, HYDROCODE and SNAME.
            hLayer.TagName = "SECTIONLINE";
            hLayer.ForInput = true;
            //fields setting
            hFields = hLayer.Fields;
            fName = "HydroID";
            hField = new ApFieldClass();
            hField.TagName = fName;
            hField.MustExist = (short)ApFieldMustExist.apFMERequired;
            hFields.Add(ref hField, ref fName);
            fName = "HYDROCODE";
            hField = new ApFieldClass();
            hField.TagName = fName;
            hField.MustExist = (short)ApFieldMustExist.apFMERequired;
            hFields.Add(ref hField, ref fName);
            fName = "SNAME";
            hField = new ApFieldClass();
            hField.TagName = fName;
            hField.MustExist = (short)ApFieldMustExist.apFMERequired;
            hFields.Add(ref hField, ref fName);
            fName = hLayer.TagName;
            ApLayers.Add(ref hLayer, ref fName);
            ttGPValues.Add(hLayer.TagName, sectionLineValue);


            string lMessage = "";
            // GetApLayersByGPValueCollection reports problems as text in lMessage; any non-empty
            // text stops Execute before the XML is opened or any feature is written.
            ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, ApLayers, ttGPValues, ref lMessage);
            //if something is wrong...
            if (lMessage.Length > 0)
            {
                message.AddError(2, lMessage);
                return;
            }
            
            #region XML1
            XmlDocument myXmlDoc = new XmlDocument();
            // With no resolver, the document loads without fetching external resources such as
            // DTDs.
            myXmlDoc.XmlResolver = null;
            myXmlDoc.Load(XMLPath);
            XmlNodeList sectionLines;
            XmlNodeList geoSections;
            XmlNode sectionLineNode;
            XmlNode sectionLinePointArray;
            XmlNode sectionLinePoint;
            XmlNode geoSectionNode;
            XmlNode geoSectionPointArray;
            XmlNode geoSectionPoint;
            IPointCollection sectionLinePoints;
            IPoint sectionLinePointWkg;
            IPolyline sectionLinePointsPolyline;
            IZAware sectionLinePointZAware;
            string SectionLineNumString;
            string SectionLineIDString;
            string sectionLineXMLName = "SectionLine";
            string geoSectionXMLName = "GeoSection";
            // Name of the function section in the config where the attribute-name parameters below
            // are looked up; it is not an element name in the XML.
            string geoSectionXMLPointsName = "ImportGeosectionFromXML";
            //geosection attributes
            #region geosection attributes
            string geoSectionHYDROCODEAttName = "SL_HYDROCODE";
            // Each GetFunctionParam call returns the XML attribute name to read, or "" when the
            // config has no value. The SL_ pair names the SectionLine attributes stored in
            // HYDROCODE and SNAME, and the GS_ entries name the GeoSection attributes.
            string geoSectionHYDROCODEAtt = m_apProgMgr.GetFunctionParam(ref  m_configNodeName, ref  geoSectionXMLPointsName, ref  geoSectionHYDROCODEAttName, "");
            string geoSectionSNAMEAttName = "SL_SNAME";
            string geoSectionSNAMEAtt = m_apProgMgr.GetFunctionParam(ref  m_configNodeName, ref  geoSectionXMLPointsName, ref  geoSectionSNAMEAttName, "");
            string geoSectionPointHYDROIDAttName = "GS_HYDROID";
            string geoSectionPointHYDROIDAtt = m_apProgMgr.GetFunctionParam(ref  m_configNodeName, ref  geoSectionXMLPointsName, ref  geoSectionPointHYDROIDAttName, "");
            string geoSectionPointHYDROCODEAttName = "GS_HYDROCODE";
            string geoSectionPointHYDROCODEAtt = m_apProgMgr.GetFunctionParam(ref  m_configNodeName, ref  geoSectionXMLPointsName, ref  geoSectionPointHYDROCODEAttName, "");
            string geoSectionPointSECTIONIDAttName = "GS_SECTIONID";
            string geoSectionPointSECTIONIDAtt = m_apProgMgr.GetFunctionParam(ref  m_configNodeName, ref  geoSectionXMLPointsName, ref  geoSectionPointSECTIONIDAttName, "");
            string geoSectionPointSNAMEAttName = "GS_SNAME";
            string geoSectionPointSNAMEAtt = m_apProgMgr.GetFunctionParam(ref  m_configNodeName, ref  geoSectionXMLPointsName, ref  geoSectionPointSNAMEAttName, "");
            string geoSectionPointHGUIDAttName = "GS_HGUID";
            string geoSectionPointHGUIDAtt = m_apProgMgr.GetFunctionParam(ref  m_configNodeName, ref  geoSectionXMLPointsName, ref  geoSectionPointHGUIDAttName, "");
            string geoSectionPointHGUCODEAttName = "GS_HGUCODE";
            string geoSectionPointHGUCODEAtt = m_apProgMgr.GetFunctionParam(ref  m_configNodeName, ref  geoSectionXMLPointsName, ref  geoSectionPointHGUCODEAttName, "");
            #endregion
            #endregion
            #region get the idx values
            // Target field names in the two feature classes; the field check above has already
            // required each of them.
            string sectionLineHYDROCODEFieldName = "HYDROCODE";
            string sectionLineSNAMEFieldName = "SNAME";
            string geoSectionHYDROCODEFieldName = "HYDROCODE";
            string geoSectionSECTIONIDFieldName = "SECTIONID";
            string geoSectionSNAMEFieldName = "SNAME";
            string geoSectionHGUIDFieldName = "HGUID";
            string geoSectionHGUCODEFieldName = "HGUCODE";
            int sectionLineHYDROCODEFieldIdx;
            int sectionLineSNAMEFieldIdx;
            int geoSectionHYDROCODEFieldIdx;
            int geoSectionSECTIONIDFieldIdx;
            int geoSectionSNAMEFieldIdx;
            int geoSectionHGUIDFieldIdx;
            int geoSectionHGUCODEFieldIdx;
            // FindField returns an index, or -1 when the name is absent, and each set_Value call
            // below uses that index.
            sectionLineHYDROCODEFieldIdx = sectionLine.Fields.FindField(sectionLineHYDROCODEFieldName);
            sectionLineSNAMEFieldIdx = sectionLine.Fields.FindField(sectionLineSNAMEFieldName);
            geoSectionHYDROCODEFieldIdx = geoSection.FindField(geoSectionHYDROCODEFieldName);
            geoSectionSECTIONIDFieldIdx = geoSection.FindField(geoSectionSECTIONIDFieldName);
            geoSectionSNAMEFieldIdx = geoSection.FindField(geoSectionSNAMEFieldName);
            geoSectionHGUIDFieldIdx = geoSection.FindField(geoSectionHGUIDFieldName);
            geoSectionHGUCODEFieldIdx = geoSection.FindField(geoSectionHGUCODEFieldName);
            #endregion

            #region enter in the objects
            IFeatureBuffer fBuffer;
            IFeatureCursor fCursor;
            //section line
            fBuffer = sectionLine.CreateFeatureBuffer();
            fCursor = sectionLine.Insert(true);

            // Type.Missing for AddPoint's before and after arguments appends each point at the end
            // of the polyline.
            object oMissing = Type.Missing;
            int nSectionLineCounter = 0;
            int nSectionLineNumber = 0;
            sectionLines = myXmlDoc.GetElementsByTagName(sectionLineXMLName);
            // With no SectionLine elements anywhere in the document, Execute stops before any
            // feature is written.
            if (sectionLines.Count == 0)
            {
                message.AddError(2, "No " + sectionLineXMLName + " nodes in the XML");
                return;
            }
            // XmlNodeList.Item returns null past the last index, which ends the loop; the inner
            // point loop stops the same way.
            sectionLineNode = sectionLines.Item(nSectionLineCounter);
            while (sectionLineNode != null)
            {
                sectionLinePoints = new PolylineClass();
                sectionLinePointZAware = (IZAware)sectionLinePoints;
                // Z-aware geometry keeps the Z read from each point; without it the Z values would
                // not be part of the shape.
                sectionLinePointZAware.ZAware = true;
                //get the attributes
                SectionLineNumString = sectionLineNode.Attributes.GetNamedItem(geoSectionHYDROCODEAtt).Value;
                SectionLineIDString = sectionLineNode.Attributes.GetNamedItem(geoSectionSNAMEAtt).Value;
                //first child node is the node we want, as there is only one node per section line
                sectionLinePointArray = sectionLineNode.ChildNodes.Item(0);

                int nSectionLinePointsCounter = 0;
                //take each node and make into points in a polyline to be put into the featureclass
                sectionLinePoint = sectionLinePointArray.ChildNodes.Item(nSectionLinePointsCounter);
                while (sectionLinePoint != null)
                {
                    sectionLinePointWkg = new PointClass();
                    // The invariant culture means a decimal point is always '.', so X="1000.5"
                    // parses as 1000.5 whatever the machine's locale.
                    sectionLinePointWkg.X = Convert.ToDouble(sectionLinePoint.Attributes.GetNamedItem("X").Value, CultureInfo.InvariantCulture);
                    sectionLinePointWkg.Y = Convert.ToDouble(sectionLinePoint.Attributes.GetNamedItem("Y").Value, CultureInfo.InvariantCulture);
                    sectionLinePointWkg.Z = Convert.ToDouble(sectionLinePoint.Attributes.GetNamedItem("Z").Value, CultureInfo.InvariantCulture);
                    sectionLinePoints.AddPoint(sectionLinePointWkg, ref oMissing, ref oMissing);
                    nSectionLinePointsCounter++;
                    sectionLinePoint = sectionLinePointArray.ChildNodes.Item(nSectionLinePointsCounter);
                }
                nSectionLinePointsCounter = 0;
                // If the shape or attribute assignment or the insert fails, the exception text
                // becomes the error and Execute ends before any geosections are processed.
                try
                {
                    //lets put some attribute data in!
                    sectionLinePointsPolyline = (IPolyline)sectionLinePoints;
                    fBuffer.Shape = sectionLinePointsPolyline;
                    fBuffer.set_Value(sectionLineHYDROCODEFieldIdx, SectionLineNumString);
                    fBuffer.set_Value(sectionLineSNAMEFieldIdx, SectionLineIDString);
                    fCursor.InsertFeature(fBuffer);
                }
                catch (Exception ex)
                {
                    message.AddError(2, ex.Message);
                    return;
                }
                nSectionLineNumber++;
                nSectionLineCounter++;
                sectionLineNode = sectionLines.Item(nSectionLineCounter);
            }

            // Dropping the section-line buffer and cursor references and forcing a collection with
            // pending finalizers lets the runtime release those COM objects before the geosection
            // cursor opens.
            fBuffer = null;
            fCursor = null;
            GC.Collect();
            GC.WaitForPendingFinalizers();
            //geosection
            fBuffer = geoSection.CreateFeatureBuffer();
            fCursor = geoSection.Insert(true);

            nSectionLineCounter = 0;
            nSectionLineNumber = 0;
            geoSections = myXmlDoc.GetElementsByTagName(geoSectionXMLName);
            if (geoSections.Count == 0)
            {
                message.AddError(2, "No " + geoSectionXMLName + " nodes in the XML");
                Marshal.ReleaseComObject(fCursor);
                return;
            }
            // nSectionLineNumber and nSectionLineCounter both start at zero and rise together, so
            // using one here and the other at the end of the loop reads the same element.
            geoSectionNode = geoSections.Item(nSectionLineNumber);
            while (geoSectionNode != null)
            {
                string geoSectionHYDROCODE;
                string geoSectionSECTIONID;
                string geoSectionSNAME;
                string geoSectionHGUID;
                string geoSectionHGUCODE;

                // All five configured attributes must exist on each GeoSection element, or the
                // lookup throws; an attribute with an empty value is allowed and leaves its field
                // unset below.
                geoSectionHYDROCODE = geoSectionNode.Attributes.GetNamedItem(geoSectionPointHYDROCODEAtt).Value;
                geoSectionSECTIONID = geoSectionNode.Attributes.GetNamedItem(geoSectionPointSECTIONIDAtt).Value;
                geoSectionSNAME = geoSectionNode.Attributes.GetNamedItem(geoSectionPointSNAMEAtt).Value;
                geoSectionHGUID = geoSectionNode.Attributes.GetNamedItem(geoSectionPointHGUIDAtt).Value;
                geoSectionHGUCODE = geoSectionNode.Attributes.GetNamedItem(geoSectionPointHGUCODEAtt).Value;


                // As with section lines, the first child holds the vertex elements, and its child
                // count sizes the multipatch.
                geoSectionPointArray = geoSectionNode.ChildNodes.Item(0);

                int nGeoSectionPointsCounter = 0;
                int nGeoSectionArrayLength = geoSectionPointArray.ChildNodes.Count;
                #region "multipatchcreator"
                IGeneralMultiPatchCreator oGeneralMultiPatchCreator;
                oGeneralMultiPatchCreator = new GeneralMultiPatchCreatorClass();
                WKSPointZ oPointZ;
                WKSPointZ oStartPointZ;
                IMultiPatch oMultiPatch;
                esriPatchType testPatchType = esriPatchType.esriPatchTypeFirstRing;

                // The creator is set up for one patch made from all the vertices of this
                // cross-section, with no Ms, IDs on or textures. With 4 point elements the point
                // count given is 5, including the closing copy of the start point.
                oGeneralMultiPatchCreator.Init(nGeoSectionArrayLength + 1, 1, false, false, false, 0, null);
                // The single patch is typed as a first ring, which is why the first vertex is
                // repeated at the end to close it.
                oGeneralMultiPatchCreator.SetPatchType(0, testPatchType);
                // The first vertex is read once more into oStartPointZ so it can be written again
                // as the closing vertex; an empty point array leaves geoSectionPoint null and this
                // line throws.
                geoSectionPoint = geoSectionPointArray.ChildNodes.Item(nGeoSectionPointsCounter);
                oStartPointZ.X = Convert.ToDouble(geoSectionPoint.Attributes.GetNamedItem("X").Value, CultureInfo.InvariantCulture);
                oStartPointZ.Y = Convert.ToDouble(geoSectionPoint.Attributes.GetNamedItem("Y").Value, CultureInfo.InvariantCulture);
                oStartPointZ.Z = Convert.ToDouble(geoSectionPoint.Attributes.GetNamedItem("Z").Value, CultureInfo.InvariantCulture);
                while (geoSectionPoint != null)
                {
                    oPointZ = new WKSPointZ();
                    oPointZ.X = Convert.ToDouble(geoSectionPoint.Attributes.GetNamedItem("X").Value, CultureInfo.InvariantCulture);
                    oPointZ.Y = Convert.ToDouble(geoSectionPoint.Attributes.GetNamedItem("Y").Value, CultureInfo.InvariantCulture);
                    oPointZ.Z = Convert.ToDouble(geoSectionPoint.Attributes.GetNamedItem("Z").Value, CultureInfo.InvariantCulture);
                    // Each vertex goes in at its element index and gets that index as its ID.
                    oGeneralMultiPatchCreator.SetWKSPointZ(nGeoSectionPointsCounter, ref oPointZ);
                    oGeneralMultiPatchCreator.SetID(nGeoSectionPointsCounter, nGeoSectionPointsCounter);
                    nGeoSectionPointsCounter++;
                    geoSectionPoint = geoSectionPointArray.ChildNodes.Item(nGeoSectionPointsCounter);
                }
                // After the loop the counter equals the element count, so the closing vertex goes
                // at the last slot: 4 elements fill indexes 0 to 3 and the start point goes at 4.
                oGeneralMultiPatchCreator.SetWKSPointZ(nGeoSectionPointsCounter, ref oStartPointZ);
                nGeoSectionPointsCounter = 0;
                try
                {
                    oMultiPatch = new MultiPatchClass();
                    // The creator's result replaces the MultiPatchClass made on the previous line.
                    oMultiPatch = (IMultiPatch)oGeneralMultiPatchCreator.CreateMultiPatch();
                    // Unlike the section-line loop, each geosection gets a new buffer.
                    fBuffer = geoSection.CreateFeatureBuffer();
                    fBuffer.Shape = oMultiPatch;
                    // Each attribute is written only when its XML value is non-empty; otherwise
                    // the field keeps the buffer's value.
                    if (geoSectionHYDROCODE != "")
                    {
                        fBuffer.set_Value(geoSectionHYDROCODEFieldIdx, geoSectionHYDROCODE);
                    }
                    if (geoSectionSECTIONID != "")
                    {
                        // SECTIONID and HGUID are stored as integers: "7" becomes 7, and text that
                        // is not an integer throws a FormatException, which the catch below
                        // reports before releasing the cursor.
                        fBuffer.set_Value(geoSectionSECTIONIDFieldIdx, Convert.ToInt32(geoSectionSECTIONID));
                    }
                    if (geoSectionSNAME != "")
                    {
                        fBuffer.set_Value(geoSectionSNAMEFieldIdx, geoSectionSNAME);
                    }
                    if (geoSectionHGUID != "")
                    {
                        fBuffer.set_Value(geoSectionHGUIDFieldIdx, Convert.ToInt32(geoSectionHGUID));
                    }
                    if (geoSectionHGUCODE != "")
                    {
                        fBuffer.set_Value(geoSectionHGUCODEFieldIdx, geoSectionHGUCODE);
                    }
                    fCursor.InsertFeature(fBuffer);

                }
                catch (Exception ex)
                {
                    message.AddError(2, ex.Message);
                    Marshal.ReleaseComObject(fCursor);
                    return;
                }
                #endregion
                nGeoSectionPointsCounter = 0;
                nSectionLineNumber++;
                nSectionLineCounter++;
                geoSectionNode = geoSections.Item(nSectionLineCounter);
            }
            // Flush writes the buffered geosection inserts before the cursor is released.
            fCursor.Flush();
            Marshal.ReleaseComObject(fCursor);
        }
        #endregion

        #region properties

        /// <summary>
        /// Looks up this tool's name object in AHFunctionFactory by m_ToolName.
        /// </summary>
        public IName FullName
        {
            get
            {
                IGPFunctionFactory functionFactory = new AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName(m_ToolName);
            }
        }

        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        public int HelpContext
        {
            get { return m_HelpContextID; }
        }

        public string HelpFile
        {
            get { return m_szHelpFile; }
        }

        /// <summary>
        /// The tool reports itself as licensed without any check.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return m_ToolName; }
        }

        /// <summary>
        /// Builds the parameter list in this order: 0 the XML file, 1 the geosection input, 2 the
        /// section line input and 3 the derived geosection output, whose positions the index-based
        /// code in Validate and Execute depends on. It also sets the manager, config node and
        /// project fields that the refill steps in Validate and Execute use. It returns null when
        /// the config lacks either layer or anything throws.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {

                try
                {
                    //will use this to make parameters of the ah layers and place defaults
                    //as Data objects as the DataType and if possible Values...
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue ("ahgwprojectname");
                    if (m_ahdName == null || m_ahdName.Length == 0) {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    // A missing project name becomes an empty string before it is passed to the
                    // config lookups.
                    if (m_ahProjName == null || m_ahProjName.Length == 0) {
                        m_ahProjName = "";
                    }
                    m_apProgMgr = new ApProgWorkMgrClass();
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);
                    IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();

                    IGPParameterEdit outfc;
                    string ttst = "";
                    ApLayer hLayer;


                    //get the parameters from the config file....start with the XML file
                    IGPParameterEdit inXML = new GPParameterClass();
                    inXML.DataType = new DETextFileType();
                    inXML.Value = new DETextFile();
                    // The file domain limits the text-file parameter to files with the xml
                    // extension.
                    IGPFileDomain pDomain = new GPFileDomainClass();
                    pDomain.AddType("xml");
                    inXML.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    inXML.DisplayName = "GeoSections XML File";
                    inXML.Name = "xml_gs";
                    inXML.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    inXML.Domain = (IGPDomain)pDomain;
                    parameters.Add(inXML);


                    //get a parameter from the config setup..
                    hLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "GEOSECTION", ref ttst);
                    //if fails, just return null
                    if (hLayer == null)
                    {
                        return null;
                    }
                    // The layer parameter's type and default come from the config's GEOSECTION
                    // layer definition.
                    outfc = ApConfigGP.GetGPParameterFromApLayer("", hLayer, "in_geosection", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameters.Add(outfc);
                    //get a parameter from the config setup..
                    hLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "SECTIONLINE", ref ttst);
                    if (hLayer == null)
                    {
                        return null;
                    }
                    // Although named out_sectionline, this parameter is created as a required
                    // input; Execute reads it from index 2.
                    outfc = ApConfigGP.GetGPParameterFromApLayer("", hLayer, "out_sectionline", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameters.Add(outfc);
                    //get a parameter from the config setup..
                    hLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "GEOSECTION", ref ttst);
                    if (hLayer == null)
                    {
                        return null;
                    }
                    // The GEOSECTION layer is fetched again to make a derived output parameter at
                    // index 3.
                    outfc = ApConfigGP.GetGPParameterFromApLayer("", hLayer, "out_geosection", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived);
                    parameters.Add(outfc);

                    return parameters;
                }
                catch (Exception)
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Validates the parameters, refilling the two layer parameters from the config when their
        /// checks fail. The first call caches ParameterInfo in m_Parameters, and any exception
        /// makes the method return null instead of messages.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            try
            {
                //set up the parameters
                if (m_Parameters == null)
                {
                    m_Parameters = ParameterInfo;
                }

                // updateValues is passed through here, unlike in Execute, which always passes
                // false.
                IGPMessages returnMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                IGPParameter chp;
                ApLayer hLayer;
                IGPValue cgpv;
                bool tryAgain = false;
                string ttName = "";
                //some specialized overrides...putting in the feature class paramValues...but keeping the GP defaults
                IGPMessage gpmsg = returnMessages.GetMessage(1);
                if (gpmsg.IsError())
                {
                    //forces input feature class into paramvalues
                    chp = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(chp);
                    hLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "GEOSECTION", ref ttName);
                    cgpv = ApConfigGP.GPValueFromApLayer(ttName, hLayer, esriGPParameterDirection.esriGPParameterDirectionInput); //getting the paramvalues stuff and stick it in
                    m_GPUtilities.PackGPValue(cgpv, chp);
                    tryAgain = true;

                }
                gpmsg = returnMessages.GetMessage(2);
                if (gpmsg.IsError())
                {
                    //forces input feature class into paramvalues
                    chp = (IGPParameter)paramvalues.get_Element(2);
                    m_GPUtilities.UnpackGPValue(chp);
                    hLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "SECTIONLINE", ref ttName);
                    cgpv = ApConfigGP.GPValueFromApLayer(ttName, hLayer, esriGPParameterDirection.esriGPParameterDirectionInput); //getting the paramvalues stuff and stick it in
                    m_GPUtilities.PackGPValue(cgpv, chp);
                    tryAgain = true;

                }
                //if any of the above are true, go into second chance validation...
                if (tryAgain)
                {
                    // Second-chance validation runs only when a parameter was refilled.
                    returnMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }
                if ((int)returnMessages.MaxSeverity < (int)esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    chp = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(chp);
                }
                return returnMessages;
            }
            catch (Exception)
            {
                return null;
            }

        }
        #endregion

    }
}
