' Contract for parsers that take a string, name their type and return XML.
Imports PhxLibS
'Parser interface
Public Interface IACORDType
  Function ParseString(ByVal sData As String) As Boolean
  Function TypeName() As String
  Function GetXML() As String
End Interface
