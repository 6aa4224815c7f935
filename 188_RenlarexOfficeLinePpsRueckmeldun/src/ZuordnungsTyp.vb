''' <summary>
''' Enumeration of None, Info and Seriennummer, numbered like ZuordnungsPositionsTyp's first three
''' values.
''' </summary>
Public Enum Zuordnungstyp
  None = 0
  Info = 1
  Seriennummer = 2
End Enum
