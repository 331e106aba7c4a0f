/*
 * Checks that the domain manager can load a second application domain, create a Counter in it from
 * an assembly file and a type name, and then reach its methods, properties and callbacks across
 * the domain boundary. Counter reports the name of the domain it runs in, which shows where each
 * call actually ran. It also passes the new total to its callback on every Add. Each test unloads
 * its domain in finally, so a failed assertion does not leave the domain loaded.
 */
using System;
using Xunit;

namespace PWAssemblyHosting.Tests
{
    // The plug-in class that the tests host in a second domain (loaded there from this assembly's file).
    public class Counter
    {
        /// <summary>
        /// Set by Subscribe_Changed. Only Add invokes it, so setting Total directly raises nothing.
        /// </summary>
        Action<int> _changed;
        public int Total { get; set; }
        public string Domain => AppDomain.CurrentDomain.FriendlyName;

        public int Add(int amount, string reason)
        {
            Total += amount;
            _changed?.Invoke(Total);
            return Total;
        }

        public void Subscribe_Changed(Action<int> changed) => _changed = changed;
    }

    public class PWAppDomainManagerTests
    {
        // The plug-in folder, given in full: the test runner may run this assembly and the manager from shadow copies.
        static readonly string Plugins = AppDomain.CurrentDomain.BaseDirectory;

        [Fact]
        public void InvokesAndReadsAPropertyInASecondDomain()
        {
            var manager = new PWAppDomainManager();
            var domain = manager.Load("CounterDomain", "Counter.dll.config", Plugins);
            try
            {
                var proxy = manager.CreateProxy(domain, "PWAssemblyHosting.Tests.dll", "PWAssemblyHosting.Tests.Counter", Plugins);

                // Add(2) returns 2, and Add(3) brings Total to 5; the null is passed through as
                // the string argument.
                Assert.Equal(2, manager.Invoke<int>(domain, proxy, "Add", 2, "first"));
                manager.Invoke(domain, proxy, "Add", 3, null);
                Assert.Equal(5, manager.GetPropertyValue<int>(domain, proxy, "Total"));
                // Domain is evaluated inside the proxy, so it returns the second domain's name,
                // which differs from the current domain's name here.
                Assert.Equal("CounterDomain", manager.GetPropertyValue<string>(domain, proxy, "Domain"));
                Assert.NotEqual("CounterDomain", AppDomain.CurrentDomain.FriendlyName);
            }
            finally { manager.Unload(domain); }
        }

        [Fact]
        public void ListenerHearsTheEventsOfTheSecondDomain()
        {
            var manager = new PWAppDomainManager();
            var domain = manager.Load("ListenerDomain", "Counter.dll.config", Plugins);
            try
            {
                var proxy = manager.CreateProxy(domain, "PWAssemblyHosting.Tests.dll", "PWAssemblyHosting.Tests.Counter", Plugins);
                var heard = 0;
                // The manager subscribes through Subscribe_Changed. The lambda writes a local
                // variable of this domain, so heard changes only if the callback crosses back.
                manager.AddListener<int>(domain, proxy, "Subscribe_Changed", total => heard = total);

                // The setter raises nothing; Add(4) then makes the total 10 + 4 = 14, and the
                // listener receives that value.
                manager.SetPropertyValue(domain, proxy, "Total", 10);
                manager.Invoke(domain, proxy, "Add", 4, "more");
                Assert.Equal(14, heard);
            }
            finally { manager.Unload(domain); }
        }
    }
}
