namespace Connectivity.Branding.Vault
{
	internal static class NotLocalized
	{
		// Might need to change for each release
		public const string YearVersion					= "2025";
		public const string LicenseYearVersion			= "2025";
		public const string CopyrightYear				= "2024";
		public const string InternalReleaseNumber		= "30.0";
		public const string HelpUrlRelease				= "2025";
		public const string ApiVersionNumber			= "18.0";
		public const string ADLMProdKeyLetter			= "Q";
		public const string AboutBoxTaxonomyLabel		= "";

		// Below are constant strings not to be translated in other project and We are using for unit test case as well #115016

		public const string Autodesk					= "Autodesk";
		public const string AutodeskInc					= "Autodesk, Inc.";
		public const string Copyright					= "Copyright ©";
		public const string CopyrightAutodesk			= "Copyright © Autodesk, Inc.";

		public const string ProductName_VaultBasic				= "Vault Basic";
		public const string ProductName_VaultWorkgroup			= "Vault Workgroup";
		public const string ProductName_VaultCollaboration		= "Vault Collaboration";
		public const string ProductName_VaultProfessional		= "Vault Professional";

		// Below are constant strings not to be translated in other project and We are using for unit test case as well #115016
		public const string CopyrightAutodesk_Year				= "Copyright © Autodesk, Inc. " + CopyrightYear;
		public const string Copyright_Year_Autodesk				= "Copyright ©  " + CopyrightYear + " Autodesk, Inc.";
		public const string ProductName_Autodesk_VaultBasic			= "Autodesk Vault Basic";
		public const string ProductName_Autodesk_VaultWorkgroup		= "Autodesk Vault Workgroup";
		public const string ProductName_Autodesk_VaultCollaboration	= "Autodesk Vault Collaboration";
		public const string ProductName_Autodesk_VaultProfessional	= "Autodesk Vault Professional";
		/// <summary>
		/// Each name in this group is a plain product name followed by one space and YearVersion.
		/// </summary>
		public const string ProductName_VaultBasic_YearVersion			= "Vault Basic " + YearVersion;
		public const string ProductName_VaultWorkgroup_YearVersion		= "Vault Workgroup " + YearVersion;
		public const string ProductName_VaultCollaboration_YearVersion	= "Vault Collaboration " + YearVersion;
		public const string ProductName_VaultProfessional_YearVersion	= "Vault Professional " + YearVersion;
		/// <summary>
		/// Same pattern with the prefixed product names, but it ends in the dotted
		/// InternalReleaseNumber instead of the year.
		/// </summary>
		public const string ProductName_Autodesk_VaultBasic_InternalReleaseNumber			= "Autodesk Vault Basic " + InternalReleaseNumber;
		public const string ProductName_Autodesk_VaultWorkgroup_InternalReleaseNumber		= "Autodesk Vault Workgroup " + InternalReleaseNumber;
		public const string ProductName_Autodesk_VaultCollaboration_InternalReleaseNumber	= "Autodesk Vault Collaboration " + InternalReleaseNumber;
		public const string ProductName_Autodesk_VaultProfessional_InternalReleaseNumber	= "Autodesk Vault Professional " + InternalReleaseNumber;
		/// <summary>
		/// The prefixed product names again, this time ending in YearVersion, so the year-based and
		/// release-number-based strings differ only in their suffix.
		/// </summary>
		public const string ProductName_Autodesk_VaultBasic_YearVersion				= "Autodesk Vault Basic " + YearVersion;
		public const string ProductName_Autodesk_VaultWorkgroup_YearVersion			= "Autodesk Vault Workgroup " + YearVersion;
		public const string ProductName_Autodesk_VaultCollaboration_YearVersion		= "Autodesk Vault Collaboration " + YearVersion;
		public const string ProductName_Autodesk_VaultProfessional_YearVersion		= "Autodesk Vault Professional " + YearVersion;

		public const string Beta = "Beta";
		/// <summary>
		/// Kept static readonly rather than const, so YearVersionWithPostfix reads it when the type
		/// initializes.
		/// </summary>
		private static readonly bool s_isBeta = false;
		/// <summary>
		/// With s_isBeta false this equals YearVersion. If the flag is set to true, it becomes
		/// YearVersion, a space and Beta. It cannot be const because its condition is a readonly
		/// field.
		/// </summary>
		public static readonly string YearVersionWithPostfix = s_isBeta? $"{YearVersion} {Beta}" : YearVersion;
}
}
