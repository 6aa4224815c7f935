' The texts of the rough production plan and its Excel export (Resources.resx): column heads, row names, legend.
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property BedarfGesamt() As String
            Get
                Return ResourceManager.GetString("BedarfGesamt", Culture)
            End Get
        End Property

        Friend ReadOnly Property BestandWochenanfang() As String
            Get
                Return ResourceManager.GetString("BestandWochenanfang", Culture)
            End Get
        End Property

        Friend ReadOnly Property DifferenzZugangFeinplanGrundproduktionsmengeEmpfohlen() As String
            Get
                Return ResourceManager.GetString("DifferenzZugangFeinplanGrundproduktionsmengeEmpfohlen", Culture)
            End Get
        End Property

        Friend ReadOnly Property GrundproduktionsmengeEmpfohlen() As String
            Get
                Return ResourceManager.GetString("GrundproduktionsmengeEmpfohlen", Culture)
            End Get
        End Property

        Friend ReadOnly Property HeaderArbeitsplatz() As String
            Get
                Return ResourceManager.GetString("HeaderArbeitsplatz", Culture)
            End Get
        End Property

        Friend ReadOnly Property HeaderArtikel() As String
            Get
                Return ResourceManager.GetString("HeaderArtikel", Culture)
            End Get
        End Property

        Friend ReadOnly Property HeaderArtikelMatchcode() As String
            Get
                Return ResourceManager.GetString("HeaderArtikelMatchcode", Culture)
            End Get
        End Property

        Friend ReadOnly Property HeaderBedarf() As String
            Get
                Return ResourceManager.GetString("HeaderBedarf", Culture)
            End Get
        End Property

        Friend ReadOnly Property HeaderFertigungsmenge() As String
            Get
                Return ResourceManager.GetString("HeaderFertigungsmenge", Culture)
            End Get
        End Property

        Friend ReadOnly Property HeaderKalenderwoche() As String
            Get
                Return ResourceManager.GetString("HeaderKalenderwoche", Culture)
            End Get
        End Property

        Friend ReadOnly Property HeaderKalenderwocheSumme() As String
            Get
                Return ResourceManager.GetString("HeaderKalenderwocheSumme", Culture)
            End Get
        End Property

        Friend ReadOnly Property HeaderKwAnzahlPaletten() As String
            Get
                Return ResourceManager.GetString("HeaderKwAnzahlPaletten", Culture)
            End Get
        End Property

        Friend ReadOnly Property HeaderKwFertMenge() As String
            Get
                Return ResourceManager.GetString("HeaderKwFertMenge", Culture)
            End Get
        End Property

        Friend ReadOnly Property HeaderKwFertMengeFaMengeneinheit() As String
            Get
                Return ResourceManager.GetString("HeaderKwFertMengeFaMengeneinheit", Culture)
            End Get
        End Property

        Friend ReadOnly Property Legende() As String
            Get
                Return ResourceManager.GetString("Legende", Culture)
            End Get
        End Property

        Friend ReadOnly Property LegendeFaBeendet() As String
            Get
                Return ResourceManager.GetString("LegendeFaBeendet", Culture)
            End Get
        End Property

        Friend ReadOnly Property LegendeFaBegonnen() As String
            Get
                Return ResourceManager.GetString("LegendeFaBegonnen", Culture)
            End Get
        End Property

        Friend ReadOnly Property LegendeFaNeu() As String
            Get
                Return ResourceManager.GetString("LegendeFaNeu", Culture)
            End Get
        End Property

        Friend ReadOnly Property LegendeFaNichtEingelastet() As String
            Get
                Return ResourceManager.GetString("LegendeFaNichtEingelastet", Culture)
            End Get
        End Property

        Friend ReadOnly Property Mindestbestand() As String
            Get
                Return ResourceManager.GetString("Mindestbestand", Culture)
            End Get
        End Property

        Friend ReadOnly Property Produktionskapazitaet() As String
            Get
                Return ResourceManager.GetString("Produktionskapazitaet", Culture)
            End Get
        End Property

        Friend ReadOnly Property ProduktionskapazitaetVerfuegbarMenge() As String
            Get
                Return ResourceManager.GetString("ProduktionskapazitaetVerfuegbarMenge", Culture)
            End Get
        End Property

        Friend ReadOnly Property VerpackungslinieKeine() As String
            Get
                Return ResourceManager.GetString("VerpackungslinieKeine", Culture)
            End Get
        End Property

        Friend ReadOnly Property ZugangFeinplan() As String
            Get
                Return ResourceManager.GetString("ZugangFeinplan", Culture)
            End Get
        End Property

    End Module

End Namespace
