namespace belnetor.MdeNext.Server
{
    /// <summary>
    /// Platform of an app update file: ".apk" for Android, ".msixbundle" for Windows.
    /// </summary>
    public enum Platform
    {
        ANDROID,
        WINDOWS
    }
}
