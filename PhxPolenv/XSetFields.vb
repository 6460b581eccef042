''' <summary>
''' String constants for element names in policy data, such as PolicyNo, EffDt and ExpDt. The value
''' of NaicCd is spelled NAICCd, so compare against the constant rather than its name.
''' </summary>
Public Class XSetFields
  Public Const BilMethodCd As String = "BilMethodCd"
  Public Const ContractNo As String = "ContractNo"
  Public Const CurTermAmt As String = "CurTermAmt"
  Public Const WrittenAmt As String = "WrittenAmt"
  Public Const EffDt As String = "EffDt"
  Public Const ExpDt As String = "ExpDt"
  Public Const InceptionDt As String = "InceptionDt"
  Public Const NaicCd As String = "NAICCd"
  Public Const LOBSubCd As String = "LOBSubCd"
  Public Const PolicyNo As String = "PolicyNo"
  Public Const PolicyStatusCd As String = "PolicyStatusCd"
  Public Const ProdCd As String = "ProdCd"
  Public Const ProducerSubCd As String = "ProducerSubCd"
End Class
