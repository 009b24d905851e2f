/*
 * Keeps or removes blocks of text marked by named switches. ReplaceContentConditions goes through
 * the entries in list order. A true Value keeps the inner text of its %condition:Name% block and
 * deletes its %condition:!Name% block, and a false Value does the reverse. Afterwards, any block
 * still left whose tag holds only letters, digits, underscores and '!' is removed together with
 * its content.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace Welravia.Library.Utils
{
    public class CContentCondition
    {
        public string Name { get; set; }

        public bool Value { get; set; }
    }

    public class CContentConditions : List<CContentCondition>
    {
        //========================================================================================================================
        // SWITCHES
        //------------------------------------------------------------------------------------------------------------------------
        public String ReplaceContentConditions(String Content)
        {
            foreach (CContentCondition myCCon in this)
            {
                if (myCCon.Value)
                {
                    // Example: with X true, "a%condition:X%b%!condition:X%c" becomes "abc", and
                    // with X false it becomes "ac". The lazy [\S\s]*? pairs each opening tag with
                    // the nearest closing tag, across line breaks, and matching ignores case.
                    Content = Regex.Replace(Content, "(%condition:" + myCCon.Name + "%)([\\S\\s]*?)(%!condition:" + myCCon.Name + "%)", "$2", RegexOptions.IgnoreCase);
                    Content = Regex.Replace(Content, "(%condition:!" + myCCon.Name + "%)([\\S\\s]*?)(%!condition:!" + myCCon.Name + "%)", "", RegexOptions.IgnoreCase);
                }
                else
                {
                    Content = Regex.Replace(Content, "(%condition:" + myCCon.Name + "%)([\\S\\s]*?)(%!condition:" + myCCon.Name + "%)", "", RegexOptions.IgnoreCase);
                    Content = Regex.Replace(Content, "(%condition:!" + myCCon.Name + "%)([\\S\\s]*?)(%!condition:!" + myCCon.Name + "%)", "$2", RegexOptions.IgnoreCase);
                }
            }
            // Blocks for names that have no entry are dropped as if false, and so are their
            // negated blocks.
            Content = Regex.Replace(Content, "%condition:[!A-Z0-9_]*?%[\\S\\s]*?%!condition:[!A-Z0-9_]*?%", "", RegexOptions.IgnoreCase);
            return Content;
        }

    }

}
