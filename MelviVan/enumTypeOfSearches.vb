''' <summary>
''' Numbers search kinds 1 to 4, with short aliases sharing those values.
''' </summary>
Public Enum enumTypeOfSearches
	efuncDSK_Search_Simple = 1
	efuncDSK_Search_Advanced
	efuncDSK_Search_UniqueData
	efuncDSK_Search_ListQuery
	eSimple = efuncDSK_Search_Simple
	eAdvance = efuncDSK_Search_Advanced
	eUnique = efuncDSK_Search_UniqueData
	eList = efuncDSK_Search_ListQuery
End Enum
