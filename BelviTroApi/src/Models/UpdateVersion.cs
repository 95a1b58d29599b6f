using System;

namespace BelviTroApi.Models
{
    /// <summary> The newest released version. </summary>
    public class UpdateVersion
    {
        public int major;
        public int minor;
        public int patch;

        /// <summary> Whether the running version (major.minor.build) is older than this one. </summary>
        public bool ShouldUpdate(Version current)
        {
            return new Version(major, minor, patch) > new Version(current.Major, current.Minor, Math.Max(0, current.Build));
        }
    }
}
