// Stand-in for the SISXMLXSETConv library (XML to XSet converter) and its IXMLConversion
// interface. The callers only construct the converter and hold it through the interface.
namespace IXMLConversion
{
    public interface IXMLConversion
    {
    }
}

namespace SISXMLXSETConv
{
    public class CXml2Xset : IXMLConversion.IXMLConversion
    {
    }
}
