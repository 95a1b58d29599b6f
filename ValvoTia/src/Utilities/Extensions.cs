/*
 * Extension helpers turn strings into booleans and booleans into the text True or False.
 */
namespace ValvoTia.Utilities
{
    public static class Extensions
    {
        public static bool ToBoolean(this string value)
        {
            bool returnvalue = false;
            // Null or unparsable text, such as "yes", yields false.
            bool.TryParse(value, out returnvalue);
            return returnvalue;
        }

        public static string ToLorvoniaBoolean(this bool value)
        {
            if (value)
            {
                return "True";
            }
            return "False";
        }        
    }
}
