using System;

namespace QualeNo.Utilities
{
    public class TPVersion
    {
        /// <summary>
        /// Declared with a long underlying type; the values run Unknown 0, PC 1, Mac 2.
        /// </summary>
        private enum TPPlatform : long
        {
            Unknown = 0,
            PC,
            Mac,
        }

        Version version = new Version(6, 2);
        TPPlatform platform = TPPlatform.PC;

        public TPVersion()
        {
        }

        public TPVersion(string versionData)
        {
            string[] data = versionData.Split(new char[] {' '});
            // The platform comes from the second token, and the generic Enum.TryParse used here is
            // case-sensitive. "6.2 Mac" gives Mac, while "6.2" or "6.2 mac" gives Unknown.
            if (!(data.Length >= 2 && Enum.TryParse(data[1], out platform)))
            {
                platform = TPPlatform.Unknown;
            }

            if (data.Length > 0)
            {
                try
                {
                    // Version(string) needs two to four numeric parts, so "6" or "6.x" throws and
                    // results in 1.0.0.0.
                    this.version = new Version(data[0]);
                }
                catch (Exception)
                {
                    this.version = new Version(1, 0, 0, 0);
                }
            }
            else
            {
                this.version = new Version(1, 0, 0, 0);
            }
        }

        public override string ToString()
        {
            return version.ToString() + " " + Enum.GetName(platform.GetType(), platform);
        }

        public static Boolean operator <(TPVersion item1, TPVersion item2)
        {
            int compatability = 0;
            // When item1 has a known platform that differs from item2's, < returns true without
            // looking at versions. An Unknown item1 is compared by version alone.
            if(item1.platform != TPPlatform.Unknown && item1.platform != item2.platform)
            { 
                compatability = 1;
            }
            else
            {
                // CompareTo is positive when item2 is later, so 6.1 < 6.2 is true and 6.2 < 6.2 is
                // false.
                compatability = item2.version.CompareTo(item1.version);
            }

            return compatability > 0;
        }

        public static Boolean operator >(TPVersion item1, TPVersion item2)
        {
            int compatability = 0;
            // On a platform mismatch with a known item1 platform, > also returns true.
            if(item1.platform != TPPlatform.Unknown && item1.platform != item2.platform)
            {
                compatability = -1;
            }
            else
            {
                // Uses the same operand order as <, so a negative result means item1 is the later
                // version; 6.3 > 6.2 is true.
                compatability = item2.version.CompareTo(item1.version);
            }

            return compatability < 0;
        }
    }
}
