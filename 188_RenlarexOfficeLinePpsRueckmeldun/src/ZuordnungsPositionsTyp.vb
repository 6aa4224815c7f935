''' <summary>
''' Enumeration with four values, from None at 0 to Zugeordnet at 3.
''' </summary>
Public Enum ZuordnungsPositionsTyp
  None = 0
  Info = 1
  Seriennummer = 2
  Zugeordnet = 3
End Enum
