' The client property ids of the PPS extensions that 021's BasicFunctions reads (PpsMsSqlProperties), which no folder
' defines; numbered after the other 2502078xx PPS properties (801-835 and 839 are taken).
Public Enum PpsMsSqlProperties As Integer
    ' how sub-orders are treated when an order is ended (abaPpsEnum.FaBeendenBehandlungUnterauftraege)
    FaBeendenBehandlungUnterauftraege = 250207836
    ' sub-orders are found through the batches they consumed
    FaBeendenUnterauftraegeByWareneinsatzCharge = 250207837
End Enum
