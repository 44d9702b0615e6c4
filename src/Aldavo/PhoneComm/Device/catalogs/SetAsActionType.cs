namespace Aldavo.PhoneComm.Device.catalogs
{
    public sealed class SetAsActionType
    {
        /// <summary>
        /// Supported types of media data
        /// </summary>
        public const string Theme = "theme";
        public const string Wallpaper = "wallpaper";
        public const string Ringtone = "ringtone";
    }
}
