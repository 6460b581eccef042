/*
 * Builds an ADODB recordset by storing the given CXLink and delegating to its GetRS; the
 * two-argument overload passes null for the field definition and reshape name.
 */
namespace TalleVo
{
    public class CXView
    {
        private CXLink mclsXLink;

        public ADODB.Recordset CreateRS(CXLink clsXlink, bool bDisconnect)
        {
            return CreateRS(clsXlink, bDisconnect, null, null);
        }

        public ADODB.Recordset CreateRS(CXLink clsXlink, bool bDisconnect, object vFieldDefinition, object vReshapeName)
        {
            mclsXLink = clsXlink;
            return mclsXLink.GetRS(bDisconnect, vFieldDefinition, vReshapeName);
        }

    }
}
