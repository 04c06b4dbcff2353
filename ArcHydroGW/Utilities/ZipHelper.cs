using System;
using System.IO;
using ESRI.ArcGIS.esriSystem;

namespace  ArcHydroGW.Utilities
{
    class ZipHelper
    {
        public ZipHelper()
        {
        }

        //Creates a uniquely named zip archive in the temp folder holding the given files
        public static bool GetTempZipArchive(string a_BaseZipName, string[] a_Filenames, out string a_TempZipFile)
        {
            //default value for the output string
            a_TempZipFile = "";

            string strZipFolder;
            string strTempName;
            string strTempNoExt;
            string strZipFilename;
            int iCount;
            try
            {
                //Get the temp folder
                strZipFolder = System.IO.Path.GetTempPath();

                //Get our Zip Archive file name
                strTempName = a_BaseZipName;

                //If we don't have a base name for the zip file
                if (strTempName.Length == 0)
                {
                    //Get a randomly named file
                    strTempName = Path.GetTempFileName();
                }

                //If strTempName has any parent paths, strip them off.
                strTempName = StringHelper.StripPathFromFilename(strTempName);

                //Store a copy without the extension.  We need this if we have to loop through/generate a new name
                strTempNoExt = strTempName;

                //We're going to make this a zip archive, so add the .zip extension
                strTempName += ".zip";

                //Concatenate the strZipFolder with the strTempName to get a full path to our temp file name
                strZipFilename = strZipFolder + @"\" + strTempName;

                //keep a counter
                iCount = 1;

                //We want to make sure our name is unique, so if the file already exists, we'll generate a new file name
                while (System.IO.File.Exists(strZipFilename))
                {
                    //we already have the folder, the \, and the name with the .zip extension, so just
                    //	add .1, .2, .3, etc to generate a new name based on the iCount value
                    //	Note that we are assured to get a unique name
                    strZipFilename = strZipFolder + @"\" + strTempNoExt + "." + iCount.ToString() + ".zip";
                    // The loop only checks existence, so another process could still create the
                    // same name before CreateArchive.
                    iCount++;
                }

                //Setup our zip helper class
                ESRI.ArcGIS.esriSystem.IZipArchive zipHelper = new ESRI.ArcGIS.esriSystem.ZipArchiveClass();
                //Create a new Zip archive
                zipHelper.CreateArchive(strZipFilename);
                //Loop through the filenames passed in, which are the files we want to zip together
                foreach (string file in a_Filenames)
                {
                    //If the filename exists
                    if (System.IO.File.Exists(file))
                    {
                        //Add it to the archive
                        zipHelper.AddFile(file);
                    }
                }
                //Clean up the archive by closing it, done writing to file.
                zipHelper.CloseArchive();

                //Set the return parameter to the fully qualified filename of the zip archive
                a_TempZipFile = strZipFilename;
            }
            catch (Exception)
            {
                a_TempZipFile = "";
                return false;
            }

            return true;
        }

    }
}
