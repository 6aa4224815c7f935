' Values of the company property 50861 (tracking of the production feedback) that the pallet processing compares with:
' track the production order's total feedback only for pallets booked from the scanner.
Public Enum PaletteTrackingFilter
    Nur_aus_Scanner_buchen = 1
End Enum
