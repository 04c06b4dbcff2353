/*
 * Moves binary data between files and ESRI memory blob streams, and tests for or produces the
 * DBNull value used for a null blob; every method is static and they share no state.
 */
using System;
using ESRI.ArcGIS.esriSystem;

namespace ArcHydroGW.Utilities
{
    class BlobHelper
    {
        public BlobHelper()
        {
        }

        #region Public Methods
        // Saves the MemoryBlobStream to a file given a file name
        public static bool SaveBlobToFile(string a_filename, object a_MemoryBlobStream)
        {
            try
            {
                // A null argument casts to null and returns false; an object that is not a memory
                // blob stream throws on the cast, which also yields false.
                IMemoryBlobStream memBlob = (IMemoryBlobStream)a_MemoryBlobStream;
                if (memBlob == null) return false;
                memBlob.SaveToFile(a_filename);
            }
            catch (Exception e)
            {
                return false;
            }

            return true;
        }

        // Loads the BLOB from a file
        public static object GetBlobFromFilename(string a_filename)
        {
            object missing = System.Type.Missing;
            IMemoryBlobStream memBlob = new MemoryBlobStreamClass();
            if (memBlob == null) return missing;

            // Errors from LoadFromFile are not caught here, so they reach the caller.
            memBlob.LoadFromFile(a_filename);
            if (memBlob == null) return missing;

            return memBlob;
        }

        // Loads the BLOB from a file into a MemoryBlobStream object
        public static IMemoryBlobStream GetBlobStreamFromFilename(string a_filename)
        {
            IMemoryBlobStream memBlob = new MemoryBlobStreamClass();
            if (memBlob == null) return null;

            memBlob.LoadFromFile(a_filename);
            if (memBlob == null) return null;

            return memBlob;
        }

        // Checks if the BLOB is NULL
        public static bool BlobIsNull(object a_blob)
        {
            Type BlobType = typeof(DBNull);

            // Compares exact types, so a null argument throws on GetType rather than returning
            // true.
            if (BlobType == a_blob.GetType())
                return true;
            else
                return false;
        }

        // Returns DBNULL object
        public static object GetNullBlobObject()
        {
            object myBlob = DBNull.Value;
            return myBlob;
        }
        #endregion
    }
}
