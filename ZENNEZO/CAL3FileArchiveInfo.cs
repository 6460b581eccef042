using System.IO;
using Ionic.Zip;
using VBA;

namespace ZENNEZO
{
    /// <summary>
    /// Keeps a per-instance collection of files: the AL3 file loaded, or each file held in a zip
    /// archive, together with the messages about their format.
    /// </summary>
    public class CAL3ArchiveInfo
    {
        /// <summary>
        /// Success is 0, so callers can test for any problem with a comparison to zero.
        /// </summary>
        public enum eAL3LoadResult
        {
            lrSuccess = 0,
            lrInvalidPolicies = 1,
            lrInvalidFormat = 2
        }

        private CAL3FileInfoCollection m_colFiles;
        private CExceptionCollection m_clsExceptions;
        
        public eAL3LoadResult Load(string strFilePath)
        {
            if (ZipFile.IsZipFile(strFilePath))
            {
                // Each file of the archive is extracted to a private folder, loaded, and the folder
                // removed; the policies keep their own text.
                string strFolder = Path.Combine(Path.GetTempPath(), System.Guid.NewGuid().ToString());
                using (ZipFile clsZip = ZipFile.Read(strFilePath))
                {
                    foreach (ZipEntry clsEntry in clsZip)
                    {
                        if (!clsEntry.IsDirectory)
                        {
                            clsEntry.Extract(strFolder, ExtractExistingFileAction.OverwriteSilently);
                            m_colFiles.Load(m_clsExceptions, Path.Combine(strFolder, clsEntry.FileName));
                        }
                    }
                }
                if (Directory.Exists(strFolder))
                {
                    Directory.Delete(strFolder, true);
                }
            }
            else
            {
                m_colFiles.Load(m_clsExceptions, strFilePath);
            }

            if (!m_colFiles.AllFilesValid())
            {
                return eAL3LoadResult.lrInvalidFormat;
            }
            if (m_colFiles.InvalidPolicyCount() > 0)
            {
                return eAL3LoadResult.lrInvalidPolicies;
            }
            return eAL3LoadResult.lrSuccess;
        }

        public int PolicyCount
        {
            get { return m_colFiles.PolicyCount(); }
        }

        public CAL3FileInfoCollection Files
        {
            get { return m_colFiles; }
        }

        public CExceptionCollection GetErrorMessages()
        {
            return m_clsExceptions;
        }

        public CAL3ArchiveInfo()
        {
            m_colFiles = new CAL3FileInfoCollection();
            m_clsExceptions = new CExceptionCollection();
        }

    }
}
