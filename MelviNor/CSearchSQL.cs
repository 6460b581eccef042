namespace MelviNor
{
	/// <summary>
	/// Summary description for CSearchSql.
	/// </summary>
	class CSearchSQL
	{
		public CSearchSQL()
		{
		}
	}
}
