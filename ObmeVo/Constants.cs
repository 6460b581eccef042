/*
 * Shared string constants for a WCF service and a custom license security token. They cover the
 * service namespace; the token's name, namespace, prefix and type; a claim-type URI and an XML
 * element name for each license field; an Id attribute name; a fault action; and the WS-Security
 * utility namespace. Being const, their values are compiled into every assembly that uses them.
 */
namespace ObmeVo
{
    public class Constants
    {
        public const string WebServiceNamespace = "http://TorveRio.com";

        public const string GarratixLicenseTokenName = "GarratixLicense";
        public const string GarratixLicenseTokenNamespace = "http://torverio.com/security/tokens/GarratixLicense";
        public const string GarratixLicenseTokenPrefix = "lic";
        public const string GarratixLicenseTokenType = "http://torverio.com/security/tokens/GarratixLicenseInfo";

        /// <summary>
        /// Each claim type is the token-type URI followed by a field name, and each has a matching
        /// element name below.
        /// </summary>
        public const string GarratixLicenseAgencyNameClaimType = "http://torverio.com/security/tokens/GarratixLicenseInfo/AgencyName";
        public const string GarratixLicenseLickeyClaimType = "http://torverio.com/security/tokens/GarratixLicenseInfo/Lickey";
        public const string GarratixLicenseMachineNameClaimType = "http://torverio.com/security/tokens/GarratixLicenseInfo/MachineName";
        public const string GarratixLicenseStationCodeClaimType = "http://torverio.com/security/tokens/GarratixLicenseInfo/StationCode";
        public const string GarratixLicenseClientVersionClaimType = "http://torverio.com/security/tokens/GarratixLicenseInfo/ClientVersion";

        public const string IdAttribute = "Id";

        public const string AgencyNameElementName = "AgencyName";
        public const string LicKeyElementName = "LicKey";
        public const string MachineNameElementName = "MachineName";
        public const string StationCodeElementName = "StationCode";
        public const string ClientVersionElementName = "ClientVersion";

        public const string FaultAction = "http://torverio.com/fault";

        public const string WsUtilityNamespace = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd";
    }
}
