/*
 * Checks that UpdateVersion.ShouldUpdate expects an update only when the given System.Version is
 * older than 8.5.1.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using BelviTroApi.Models;

namespace UnitTest
{
	[TestClass]
	public class UpdateVersionTests
	{
		[TestMethod]
		public void UpdateVersion_ShouldUpdate_Tests()
		{
			var testVersion = new UpdateVersion
				{
					major = 8,
					minor = 5,
					patch = 1
				};

			Assert.IsTrue(testVersion.ShouldUpdate( new System.Version( 7, 21, 2, 8 ) ));
			Assert.IsTrue(testVersion.ShouldUpdate( new System.Version( 8, 5, 0, 0 ) ));
			// 8.4.21 still counts as older: minor 4 < 5 settles it before the patch is looked at.
			Assert.IsTrue(testVersion.ShouldUpdate( new System.Version( 8, 4, 21, 8 ) ));
			Assert.IsFalse(testVersion.ShouldUpdate( new System.Version( 8, 21, 2, 8 ) ));
			// 8.5.1 with revision 8 is not expected to update, so equal major, minor and patch
			// mean current.
			Assert.IsFalse(testVersion.ShouldUpdate( new System.Version( 8, 5, 1, 8 ) ));
			Assert.IsFalse(testVersion.ShouldUpdate( new System.Version( 8, 5, 1, 8 ) ));
			Assert.IsFalse(testVersion.ShouldUpdate( new System.Version( 9, 1, 1, 8 ) ));

		}
	}
}
