' note - list is not comprehensive - only includes POLS supported codes
Public Class LOBCodes
  ''' <summary>
  ''' Five-character codes, which fit the varchar(5) LOBCd parameter.
  ''' </summary>
  Public Const CPKGE As String = "CPKGE"
  Public Const PPKGE As String = "PPKGE"
  Public Const INMRC As String = "INMRC"
End Class
