/*
 * Returns a new list of the integers 1 through 74 on each call; the bound 75 is excluded.
 */
using System.Collections.Generic;

namespace BelriDex.Dialogs
{
    public class ChannelChoices
    {
       
        public static List<int> PossibleChoices()
        {
            List<int> list = new List<int>();

            for (int i = 1; i < 75; i++)
            {
                list.Add(i);
            }

            return list;
        }
    }
}
