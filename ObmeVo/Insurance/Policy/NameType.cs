/*
 * Explicit numbers fix each stored value; Unspecified is 0, the default for an unset field.
 */
namespace ObmeVo.Insurance.Policy
{
    public enum NameType
    {
        Unspecified = 0,
        Personal = 1,
        Commercial = 2,
        Family = 3,
        Generic = 4,
        Declaration = 5
    }
}
