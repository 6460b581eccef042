// Stand-in for the TALROVEX COM helper library, whose Main class hands out new VB6 Collections.
namespace TALROVEX
{
    public class Main
    {
        public VBA.Collection CreateVBACollection()
        {
            return new VBA.Collection();
        }
    }

    public class MainClass : Main
    {
    }
}
