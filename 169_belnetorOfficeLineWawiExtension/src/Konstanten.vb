''' <summary>
''' Holds shared constants: the class name under which shipping-method user fields are registered,
''' the Einzelversand/Sammelversand modes, velveNexBereich values and four numeric
''' abaManPropErweiterungen identifiers.
''' </summary>
Public Class Konstanten
	Public Const Class_abaVersandart As String = "abaVersandart"

	Public Enum Versandarten
		Einzelversand = 0
		Sammelversand
	End Enum
	Public Enum velveNexBereich
		WawiBereichEkVk = 1
		WawiBereichLager = 2
		WawiBereichPps = 3
	End Enum
	Public Enum abaManPropErweiterungen
		VerkaufSetzeRestmengeBelegartQuelle = 250204301

		VerkaufSetzeRestmengeBelegartZiel = 250204302

		EinkaufSetzeRestmengeBelegartQuelle = 250204303

		EinkaufSetzeRestmengeBelegartZiel = 250204304
	End Enum
End Class
