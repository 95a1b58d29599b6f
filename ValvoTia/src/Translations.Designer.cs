namespace ValvoTia
{
    [System.CodeDom.Compiler.GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCode]
    internal class Translations
    {
        private static System.Resources.ResourceManager resourceMan;
        private static System.Globalization.CultureInfo resourceCulture;

        internal Translations()
        {
        }

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    resourceMan = new System.Resources.ResourceManager("ValvoTia.Translations", typeof(Translations).Assembly);
                }
                return resourceMan;
            }
        }

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Globalization.CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static string Correct
        {
            get { return ResourceManager.GetString("Correct", resourceCulture); }
        }

        internal static string CorrectCount
        {
            get { return ResourceManager.GetString("CorrectCount", resourceCulture); }
        }

        internal static string CorrectRangesX
        {
            get { return ResourceManager.GetString("CorrectRangesX", resourceCulture); }
        }

        internal static string CorrectValueX
        {
            get { return ResourceManager.GetString("CorrectValueX", resourceCulture); }
        }

        internal static string Incorrect
        {
            get { return ResourceManager.GetString("Incorrect", resourceCulture); }
        }

        internal static string KeywordsX
        {
            get { return ResourceManager.GetString("KeywordsX", resourceCulture); }
        }

        internal static string NameDisplay
        {
            get { return ResourceManager.GetString("NameDisplay", resourceCulture); }
        }

        internal static string RangeX
        {
            get { return ResourceManager.GetString("RangeX", resourceCulture); }
        }

        internal static string Responses
        {
            get { return ResourceManager.GetString("Responses", resourceCulture); }
        }

        internal static string ValueX
        {
            get { return ResourceManager.GetString("ValueX", resourceCulture); }
        }

        internal static string XtoY
        {
            get { return ResourceManager.GetString("XtoY", resourceCulture); }
        }
    }
}
