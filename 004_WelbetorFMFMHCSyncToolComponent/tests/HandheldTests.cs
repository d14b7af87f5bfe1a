using System;
using System.IO;
using System.Linq;
using Welbetor.FM.FMHCSyncTool.Component.Comm;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Welbetor.FM.FMHCSyncTool.Component.Tests
{
    /// <summary>
    /// The handheld jobs through the proxy CommunicatorProxyFactory hands out, as App.xaml.cs and the
    /// window's update request use it, on the handheld stand-in.
    /// </summary>
    public class HandheldTests : IClassFixture<HandheldStandIn>
    {
        private readonly HandheldStandIn m_handheld;
        private readonly CommunicatorProxy m_hc = new CommunicatorProxyFactory().CreateHCCommunicatorProxy();

        public HandheldTests(HandheldStandIn _handheld)
        {
            m_handheld = _handheld;
        }

        [Fact]
        public void DcfFilesAreListedCopiedIntoTheWorkspaceAndRead()
        {
            var factory = new CommunicatorProxyFactory();
            IFMHCSyncData root = new FMHCSyncDataFactory().CreateRootData(new[] { m_hc, factory.CreateLocalCommunicatorProxy() });
            IFMHCSyncData hcData = root.GetDataChildren()[0];
            Assert.Equal(0, m_hc.Connect());
            try
            {
                int error = -1;
                string[] files = m_hc.GetFiles(HandheldStandIn.LibraryPath, "*.dcf", SearchOption.AllDirectories, ref error);

                Assert.Equal(0, error);
                Assert.Equal(new[] { HandheldStandIn.LibraryPath + @"\Plant\FT201.dcf", HandheldStandIn.LibraryPath + @"\PT101.dcf" }, files.OrderBy(f => f, StringComparer.Ordinal));
                string workspace = new FMHCSyncDataUtility().GetWorkspaceFolder();
                foreach (string file in files)
                {
                    // The workspace file as the window's update request names it.
                    string folder = workspace + @"\" + Path.GetDirectoryName(file);
                    Directory.CreateDirectory(folder);
                    string local = folder + @"\" + Path.GetFileName(file);
                    Assert.Equal(0, m_hc.CopyFilesFromHC(file, local));
                    IFMHCSyncData dcf = new FMHCSyncDataFactory().CreateDCFData(hcData.DataId);
                    Assert.Equal(FunctionErrorCode.READ_SUCCESS, dcf.Read(local));
                    hcData.AddItem(dcf);
                }
            }
            finally
            {
                m_hc.DisConnect();
                Directory.Delete(new FMHCSyncDataUtility().GetWorkspaceFolder(), true);
            }

            Assert.Equal(new[] { "FT201", "PT101" }, hcData.GetDataChildren().Select(d => d.DeviceTag).OrderBy(t => t));
            Assert.All(hcData.GetDataChildren(), d => Assert.True(d.CanTranslated));
        }

        [Fact]
        public void ConnectAndDisconnectReturnTheDocumentedCodes()
        {
            Assert.Equal(0, m_hc.Connect());
            Assert.True(m_hc.IsConnected);
            // Already open: nothing is done.
            Assert.Equal(-1, m_hc.Connect());
            // Closing an open link returns -1; with no link DisConnect returns 0.
            Assert.Equal(-1, m_hc.DisConnect());
            Assert.False(m_hc.IsConnected);
            Assert.Equal(0, m_hc.DisConnect());
        }

        [Fact]
        public void HandheldThatStopsAnsweringFailsTheListingAndDropsTheLink()
        {
            Assert.Equal(0, m_hc.Connect());
            m_handheld.Freeze(true);
            try
            {
                int error = -1;
                string[] files = m_hc.GetFiles(HandheldStandIn.LibraryPath, "*.dcf", SearchOption.AllDirectories, ref error);

                Assert.Equal(2, error);
                Assert.Equal(new[] { "" }, files);
                Assert.False(m_hc.IsConnected);
                Assert.Equal(2, m_hc.CopyFilesFromHC(HandheldStandIn.LibraryPath + @"\PT101.dcf", Path.Combine(m_handheld.Folder, "copy.dcf")));
            }
            finally
            {
                m_handheld.Freeze(false);
                m_hc.DisConnect();
            }
        }
    }

    /// <summary>No port named "Field Communicator": Connect reports the missing handheld.</summary>
    public class NoHandheldTests
    {
        [Fact]
        public void ConnectWithoutAHandheldReturnsTwo()
        {
            CommunicatorProxy hc = new CommunicatorProxyFactory().CreateHCCommunicatorProxy();

            Assert.Equal(2, hc.Connect());
            Assert.False(hc.IsConnected);
            Assert.Equal(0, hc.DisConnect());
        }
    }
}
