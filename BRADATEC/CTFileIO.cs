namespace BRADATEC;

using System.IO;
using System.Text;

/// <summary>
/// File access shared by the container classes. Positions are 1-based, as the TFile layout counts
/// them (the header's version is at 1, the first index page pointer at 27), so each call seeks to
/// position - 1. Streams share read/write access so the nested opens of one container coexist,
/// and every write is flushed so the other open handles read it at once.
/// </summary>
internal static class CTFileIO
{
    // *** Single-byte code page of every fixed-width text field.
    internal static readonly Encoding Ansi = Encoding.GetEncoding(1252);

    internal static FileStream Open(string sFileSpec, FileMode eMode, FileAccess eAccess)
    {
        return new FileStream(sFileSpec, eMode, eAccess, FileShare.ReadWrite);
    }

    internal static int ReadAt(this Stream oStream, byte[] abtBuffer, long lPosition, int iLength)
    {
        oStream.Position = lPosition - 1;
        return oStream.Read(abtBuffer, 0, iLength);
    }

    internal static void WriteAt(this Stream oStream, byte[] abtBuffer, long lPosition, int iLength)
    {
        oStream.Position = lPosition - 1;
        oStream.Write(abtBuffer, 0, iLength);
        oStream.Flush();
    }

    // *** Writes a text field blank-padded or cut to its fixed width.
    internal static void PutText(this BinaryWriter oWriter, string? sText, int iLength)
    {
        oWriter.Write(Ansi.GetBytes((sText ?? "").PadRight(iLength).Substring(0, iLength)));
    }

    internal static string GetText(this BinaryReader oReader, int iLength)
    {
        return Ansi.GetString(oReader.ReadBytes(iLength));
    }
}
