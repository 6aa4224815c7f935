namespace belnetor.Mde {
	/// <summary>
	/// Names and numeric IDs of the mobile data capture apps, used for licensing.
	/// </summary>
	public static class SecurityParameter {
		/// <summary>belnetorApps.app
		/// Public Visible: name in GUI
		/// </summary>
		public const string SecurityAppNameMobileDatenerfassung = "mobile Datenerfassung";
		public const string SecurityAppNameMobileDatenerfassungHandel = "mobile Datenerfassung Handel";
		public const string SecurityAppNameMobileDatenerfassungProduktion = "mobile Datenerfassung Produktion";


		/// <summary>belnetorApps.revision
		/// Private Visible: inner name for license control
		/// </summary>
		public const short SecurityAppRevision = 4;


		/// <summary>belnetorApps.group
		/// Public Hidden: one or more SecurityApps associated with the same group will deploy the same GUI, under their respective name.
		/// </summary>
		public const bool SecurityAppSupportsLightVersion = false;

		/// <summary>belnetorApps.subscribedPerDevice
		/// License Control
		/// </summary>
		public const bool SecurityAppLicensePerDevice = true;
		public const string SecurityDeviceLicenseName = "Anzahl der mobilen Geräte";

		/// <summary>
		/// Values are explicit and do not follow member order. Each number is what callers receive
		/// for that app.
		/// </summary>
		public enum SecurityApps : short {
			/// <summary> Non-Security App Value </summary>
			None = 0,
			mobileDatenerfassung = 46,
			mobileDatenerfassungHandel = 30,
			mobileDatenerfassungProduktion = 58,
			// names of 074 (the builders' licence checks name the app they check: Handel or Produktion)
			Mde_Erfassung = mobileDatenerfassung,
			MdeHandel = mobileDatenerfassungHandel,
			MdeHandelLok = mobileDatenerfassungHandel,
			InventurDevice = mobileDatenerfassungHandel,
			Kommissionierung = mobileDatenerfassungHandel,
			MdeProduktion = mobileDatenerfassungProduktion,
			MDEProduktion = mobileDatenerfassungProduktion,
			SecurityAppsMDEPPS = mobileDatenerfassungProduktion,
			// name of the MDE release (075)
			MobileDataEntry = mobileDatenerfassung,
		}

		/// <summary>
		/// Returns null for None and for any value not listed.
		/// </summary>
		public static string GetSecurityName(SecurityApps secApId) {
			switch (secApId) {
				case SecurityApps.mobileDatenerfassung: return SecurityAppNameMobileDatenerfassung;
				case SecurityApps.mobileDatenerfassungHandel: return SecurityAppNameMobileDatenerfassungHandel;
				case SecurityApps.mobileDatenerfassungProduktion: return SecurityAppNameMobileDatenerfassungProduktion;
			}
			return null;
		}
	}
}
