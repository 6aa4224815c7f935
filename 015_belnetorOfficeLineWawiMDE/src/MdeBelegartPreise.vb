' Whether an MDE document type carries prices (abaMdeBelegarten.MitPreis, as MdeBelegarten.MdeBelegartMitPreis reads it).
Public Enum MdeBelegartPreise As Short
    keinPreis = 0
End Enum
