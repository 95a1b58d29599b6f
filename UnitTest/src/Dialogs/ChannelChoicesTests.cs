using System.Linq;
using BelriDex.Dialogs;
using Microsoft.VisualStudio.TestTools.UnitTesting;

namespace UnitTest.Dialogs
{
	[TestClass]
	public class ChannelChoicesTests
	{
		// The settings dialog offers these channels for each clicker receiver
		[TestMethod]
		public void ReceiverChannels_AreOneTo74()
		{
			CollectionAssert.AreEqual(Enumerable.Range(1, 74).ToList(), ChannelChoices.PossibleChoices());
		}
	}
}
