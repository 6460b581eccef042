/*
 * Declares an empty internal class with no members.
 */
namespace ZENNEZO
{
    class CError
    {

    }
}
