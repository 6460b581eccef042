using VBA;

namespace ZENNEZO
{
    /// <summary>
    /// Keeps a per-instance collection of files. The constructor is private, so only members of
    /// this class can create instances.
    /// </summary>
    class CAL3FileArchiveInfo
    {
        private VBA.Collection m_colFiles;
        
        public bool Load(string strFilePath)
        {
            return true;
        }

        private CAL3FileArchiveInfo()
        {
            m_colFiles = new VBA.Collection();
        }

    }
}
