// Stand-in for the SISXVBA COM helper library, whose Main class hands out new VB6 Collections.
namespace SISXVBA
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
