namespace MelviNor
{
	/// <summary>
	/// Summary description for CINIFile.
	/// </summary>
	class CINIFile
	{
		/// <summary>
		/// Holds no state; the constructor does nothing.
		/// </summary>
		public CINIFile()
		{
		}
	}
}
