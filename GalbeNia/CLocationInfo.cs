/*
 * Plain data record for one location, holding address lines, city, state, postal and county values
 * plus assorted location codes as strings. Every property simply reads or writes its own backing
 * field, with no validation, trimming or conversion, so callers fill and read it field by field.
 */
namespace GalbeNia
{
	internal class CLocationInfo
	{
		/// <summary>
		/// Every field starts as null rather than empty, so a property that is never set returns
		/// null to its reader.
		/// </summary>
		private string sLocNo;
		private string sAddr1;
		private string sAddr2;
		private string sCity;
		private string sState;
		private string sZipCD;
		private string sCounty;
		private string sTaxCd;
		private string sTownCd;
		private string sRiskCd;
		/// <summary>
		/// Country and CountryCd are kept in separate fields; setting one never updates the other.
		/// </summary>
		private string sCountry;
		private string sFixedID;
		private string sAddr3;
		private string sAddr4;
		/// <summary>
		/// Likewise FireDistrict and FireDistCd are independent strings with no link between them.
		/// </summary>
		private string sFireDistrict;
		private string sFireDistCd;
		private string sLegalDesc;
		private string sPlaceCd;
		private string sSection;
		private string sTownship;
		private string sCountryCd;
		private string sFranchiseNo;
		public string LocNo
		{
			get
			{
				return sLocNo;
			}
			set
			{
				sLocNo = value;
			}
		}
		public string Addr1
		{
			get
			{
				return sAddr1;
			}
			set
			{
				sAddr1 = value;
			}
		}
		public string Addr2
		{
			get
			{
				return sAddr2;
			}
			set
			{
				sAddr2 = value;
			}
		}
		public string City
		{
			get
			{
				return sCity;
			}
			set
			{
				sCity = value;
			}
		}
		public string State
		{
			get
			{
				return sState;
			}
			set
			{
				sState = value;
			}
		}
		/// <summary>
		/// ZipCd is backed by sZipCD; the field's casing differs from the property name, which
		/// matters when searching for uses.
		/// </summary>
		public string ZipCd
		{
			get
			{
				return sZipCD;
			}
			set
			{
				sZipCD = value;
			}
		}
		public string County
		{
			get
			{
				return sCounty;
			}
			set
			{
				sCounty = value;
			}
		}
		public string TaxCd
		{
			get
			{
				return sTaxCd;
			}
			set
			{
				sTaxCd = value;
			}
		}
		public string TownCd
		{
			get
			{
				return sTownCd;
			}
			set
			{
				sTownCd = value;
			}
		}
		public string RiskCd
		{
			get
			{
				return sRiskCd;
			}
			set
			{
				sRiskCd = value;
			}
		}
		public string Country
		{
			get
			{
				return sCountry;
			}
			set
			{
				sCountry = value;
			}
		}
		/// <summary>
		/// Setters accept any string, including null or empty, and store it as given, so code
		/// reading these values must handle both.
		/// </summary>
		public string FixedID
		{
			get
			{
				return sFixedID;
			}
			set
			{
				sFixedID = value;
			}
		}
		public string Addr3
		{
			get
			{
				return sAddr3;
			}
			set
			{
				sAddr3 = value;
			}
		}
		public string Addr4
		{
			get
			{
				return sAddr4;
			}
			set
			{
				sAddr4 = value;
			}
		}
		public string FireDistrict
		{
			get
			{
				return sFireDistrict;
			}
			set
			{
				sFireDistrict = value;
			}
		}
		public string FireDistCd
		{
			get
			{
				return sFireDistCd;
			}
			set
			{
				sFireDistCd = value;
			}
		}
		public string LegalDesc
		{
			get
			{
				return sLegalDesc;
			}
			set
			{
				sLegalDesc = value;
			}
		}
		public string PlaceCd
		{
			get
			{
				return sPlaceCd;
			}
			set
			{
				sPlaceCd = value;
			}
		}
		public string Section
		{
			get
			{
				return sSection;
			}
			set
			{
				sSection = value;
			}
		}
		public string Township
		{
			get
			{
				return sTownship;
			}
			set
			{
				sTownship = value;
			}
		}
		public string CountryCd
		{
			get
			{
				return sCountryCd;
			}
			set
			{
				sCountryCd = value;
			}
		}
		public string FranchiseNo
		{
			get
			{
				return sFranchiseNo;
			}
			set
			{
				sFranchiseNo = value;
			}
		}
	}
}
