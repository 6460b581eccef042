/*
 * Contract for a readable stream: length and position, reads by count or line, seeking, and
 * end-of-data test.
 */
namespace ZENNEZO
{
	public interface IStream
	{
		void Close();

		int Length {
			get;
			set;
		}
		int Position {
			get;
			set;
		}
		int Read(ref string sBuffer, int lOffset, int lCount);
		string ReadLine();
		int StreamSeek(int lOffset);

		bool EOF();
		CStreamFactory.enumStreamType GetType();
	}
}
