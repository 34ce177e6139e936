/// <summary>
/// Bundled package version and upgrade code used to find existing installations.
/// </summary>
internal static class SetupPackage {
	internal const string Version = "1.1.5.0";
	internal const string UpgradeCode = "{38868A38-A0C9-47C5-8F8B-FF91C2E92760}";
}
