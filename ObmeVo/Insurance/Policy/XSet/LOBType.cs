/*
 * Without explicit values, Personal is 0 and the default; reordering members renumbers them.
 */
namespace ObmeVo.Insurance.Policy.XSet
{
    public enum LOBType
    {
        Personal,
        Commercial,
        Other
    }
}
