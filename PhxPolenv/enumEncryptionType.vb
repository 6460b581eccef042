''' <summary>
''' Selects the encryption scheme: etMS40Bit is 0 and etBlowfish is 1.
''' </summary>
Public Enum enumEncryptionType
  etMS40Bit
  etBlowfish
End Enum
