''' <summary>
''' Print choices starting at 1: application, then ID card (2).
''' </summary>
Public Enum enumPrintType
  pptApplication = 1
  pptIDCard
End Enum
