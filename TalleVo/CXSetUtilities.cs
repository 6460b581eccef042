/*
 * Exposes a policy header fields object read-only; it is created in Class_Intialize, so until that
 * runs the property returns null.
 */
namespace TalleVo
{
    internal class CXSetUtilities
    {
        private CPolicyHeaderFields mclsPolicyHeaderFields;

        public CPolicyHeaderFields PolicyHeaderFields
        {
            get
            {
                return mclsPolicyHeaderFields;
            }
        }

        private void Class_Intialize()
        {
            mclsPolicyHeaderFields = new CPolicyHeaderFields();
        }
    }

}
