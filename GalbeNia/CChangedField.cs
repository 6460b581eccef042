/*
 * Plain data record for one changed field: its name, an integer level, the new value typed as
 * object, and a duplicate-path flag; each property only reads or writes its backing field.
 */
namespace GalbeNia
{
	internal class CChangedField
	{
		private bool mbDuplicatePath;
		private string msFieldName;
		private int miLevel;
		private object mvNewValue;
		public bool DuplicatePath
		{
			get
			{
				return mbDuplicatePath;
			}
			set
			{
				mbDuplicatePath = value;
			}
		}
		public string FieldName
		{
			get
			{
				return msFieldName;
			}
			set
			{
				msFieldName = value;
			}
		}
		public int Level
		{
			get
			{
				return miLevel;
			}
			set
			{
				miLevel = value;
			}
		}
		public object NewValue
		{
			get
			{
				return mvNewValue;
			}
			set
			{
				mvNewValue = value;
			}
		}
	}
}
