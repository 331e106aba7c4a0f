using System;
using System.IO;
using DmsApi.Interfaces;
using Xunit;

namespace DmsApi.Tests
{
    public class ProviderFactoryTests
    {
        [Fact]
        public void FindsTheProviderOfTheModuleAndReportsAMissingModule()
        {
            using (var ds = new DataSourceFixture())
            {
                IDmsProvider provider = ProviderFactory.CreateProvider(DataSourceFixture.ProviderModule, "PwIntegrationProvider.Provider");
                Assert.Equal("PwIntegrationProvider.Provider", provider.GetType().FullName);
                Assert.True(provider.Initiliase("DmsApi.Tests", IntPtr.Zero));
                Assert.Equal("alice", provider.CurrentUserName);
                Assert.Equal("ds", provider.ActiveConnection.Datasource);
            }
            string missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "", "idodma_mgd.dll");
            Assert.Throws<InvalidOperationException>(() => ProviderFactory.CreateProvider(missing, "PwIntegrationProvider.Provider"));
            Assert.Throws<InvalidOperationException>(() => ProviderFactory.CreateProvider(null, "PwIntegrationProvider.Provider"));
        }
    }
}
