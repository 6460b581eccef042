''' <summary>
''' Policy activity kinds numbered from 1 to 8; NewBus is an alias equal to paCreatePolicy.
''' </summary>
Public Enum enumPolActivity
  paCreatePolicy = 1
  paCopyRenewPolicy
  paDownload
  paImport
  paMove
  paUpdatePolicy
  paWeblink
  paRating
  NewBus = paCreatePolicy
End Enum
