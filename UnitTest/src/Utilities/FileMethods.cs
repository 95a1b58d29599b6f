/*
 * Reads a test sample compiled into this assembly as an embedded resource named UnitTest.TestData
 * plus the file name, returning an empty string when no such resource exists.
 */
using System.IO;
using System.Reflection;

namespace UnitTest.Utilities
{
	internal static class FileMethods
	{
		public static string GetFileContents( string sampleFile )
		{
			Assembly assembly = Assembly.GetExecutingAssembly();
			string resourceName = string.Format( "UnitTest.TestData.{0}", sampleFile );

			using( Stream stream = assembly.GetManifestResourceStream( resourceName ) )
			{
				if( stream != null )
				{
					return new StreamReader( stream ).ReadToEnd();
				}
			}

			return string.Empty;
		}
	}
}
