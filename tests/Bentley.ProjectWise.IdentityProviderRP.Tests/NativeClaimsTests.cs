/*
 * Exercises the managed side of the relying-party bridge the way native code would call it.
 * NativeModule builds structs in unmanaged memory whose Vtbl points at tables of function pointers
 * backed by managed delegates. Calls the wrappers make through those tables land in lists a test
 * can read: claims per identity, identities added to a list, and identities destroyed. The test
 * class writes a configuration that trusts the TestSts issuer by thumbprint and maps one claim. It
 * then checks token validation, the builder-and-collection path and issuer-based provider
 * selection.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Bentley.ProjectWise.IdentityProviderRelyingParty.ClObjWrappers;
using Bentley.ProjectWise.IdentityProviderRP.Core.Tests;
using Xunit;

namespace Bentley.ProjectWise.IdentityProviderRP.Tests
{
    // What the native relying-party module hands in: claims identities, a list of them and their factory, each a
    // table of functions in unmanaged memory.
    sealed unsafe class NativeModule : IDisposable
    {
        /// <summary>
        /// Each function takes the struct it was called on as its first argument; strings arrive as
        /// pointers to null-terminated UTF-16 text, read with new string(char*).
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)] delegate void AddClaimFn(IClaimsIdentity* self, char* key, char* value);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)] delegate void DestroyFn(IClaimsIdentity* self);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)] delegate void AddFn(IClaimsIdentityList* self, IClaimsIdentity* identity);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)] delegate IClaimsIdentity* CreateFn(IClaimsIdentityFactory* self);

        /// <summary>
        /// Holding every delegate here keeps the garbage collector from reclaiming one whose
        /// function pointer is still stored in a table.
        /// </summary>
        readonly List<Delegate> m_keep = new List<Delegate>();
        /// <summary>
        /// Every allocation is listed so Dispose can free it; any pointer handed out is invalid
        /// after Dispose.
        /// </summary>
        readonly List<IntPtr> m_memory = new List<IntPtr>();
        /// <summary>
        /// One table shared by all identities: slot 0 records a claim as key=value under the
        /// identity's address, and slot 1 records its destruction.
        /// </summary>
        readonly IntPtr* m_identityVtbl;
        /// <summary>
        /// Keyed by struct address. NewIdentity creates the entry, so AddClaim on an identity not
        /// made here throws KeyNotFoundException.
        /// </summary>
        public readonly Dictionary<IntPtr, List<string>> Claims = new Dictionary<IntPtr, List<string>>();
        public readonly List<IntPtr> Destroyed = new List<IntPtr>();
        public readonly List<IntPtr> Listed = new List<IntPtr>();

        public NativeModule()
        {
            m_identityVtbl = Table(new AddClaimFn((self, key, value) => Claims[(IntPtr)self].Add(new string(key) + "=" + new string(value))),
                                   new DestroyFn(self => Destroyed.Add((IntPtr)self)));
        }

        /// <summary>
        /// Slot i holds the pointer for functions[i], so the order the delegates are passed in is
        /// the slot order the wrapper calls through.
        /// </summary>
        IntPtr* Table(params Delegate[] functions)
        {
            var table = (IntPtr*)Alloc(IntPtr.Size * functions.Length);
            for (int i = 0; i < functions.Length; i++)
            {
                m_keep.Add(functions[i]);
                table[i] = Marshal.GetFunctionPointerForDelegate(functions[i]);
            }
            return table;
        }

        IntPtr Alloc(int size) { IntPtr p = Marshal.AllocHGlobal(size); m_memory.Add(p); return p; }

        public IClaimsIdentity* NewIdentity()
        {
            var identity = (IClaimsIdentity*)Alloc(sizeof(IClaimsIdentity));
            identity->Vtbl = m_identityVtbl;
            Claims[(IntPtr)identity] = new List<string>();
            return identity;
        }

        public IClaimsIdentityList* NewList()
        {
            var list = (IClaimsIdentityList*)Alloc(sizeof(IClaimsIdentityList));
            // Each list and factory gets its own one-slot table; the list's add slot records the
            // identity pointer it is given.
            list->Vtbl = Table(new AddFn((self, identity) => Listed.Add((IntPtr)identity)));
            return list;
        }

        public IClaimsIdentityFactory* NewFactory()
        {
            var factory = (IClaimsIdentityFactory*)Alloc(sizeof(IClaimsIdentityFactory));
            // The factory's create slot goes through NewIdentity, so identities the builder makes
            // are tracked in Claims just like those a test makes.
            factory->Vtbl = Table(new CreateFn(self => NewIdentity()));
            return factory;
        }

        public void Dispose() { m_memory.ForEach(Marshal.FreeHGlobal); }
    }

    public unsafe class NativeClaimsTests
    {
        const string ClaimsNs = "http://schemas.xmlsoap.org/ws/2005/05/identity/claims";
        /// <summary>
        /// Static, so openssl runs once for the class and every test trusts the same thumbprint.
        /// </summary>
        static readonly TestSts Sts = new TestSts("https://sts.test/");

        /// <summary>
        /// xUnit makes a new instance for each test, so the configuration is rewritten before every
        /// test. The trusted issuer name must equal TestSts's Issuer exactly, and the ClaimMappings
        /// entry maps the emailaddress claim to the key Email.
        /// </summary>
        public NativeClaimsTests()
        {
            RelyingPartyConfig.Write(
                "<add key=\"DisableBuddiResolve\" value=\"true\"/>",
                "<issuerNameRegistry type=\"Bentley.ProjectWise.IdentityProviderRelyingParty.Core.BentleyIssuerNameRegistry, Bentley.ProjectWise.IdentityProviderRP.Core\">"
                + "<trustedIssuers><trustedIssuer name=\"https://sts.test/\" thumbprint=\"" + Sts.Certificate.Thumbprint + "\">"
                + "<ClaimMappings><add key=\"Email\" uri=\"" + ClaimsNs + "/emailaddress\"/></ClaimMappings>"
                + "</trustedIssuer></trustedIssuers></issuerNameRegistry>");
        }

        [Fact]
        public void ValidatingATokenFillsTheNativeClaimsIdentity()
        {
            using (var native = new NativeModule())
            {
                IClaimsIdentity* identity = native.NewIdentity();
                string token = Sts.Issue("user-1", ClaimsNs + "/emailaddress|ann@example.org");

                Assert.True(new Bentley.GeneralClaimsIdentityProvider().ValidateSecurityToken(token, identity));

                // The identity first receives the issuer, then the mapped attribute under its
                // configured key Email rather than its full claim type.
                Assert.Equal(new[] { "Issuer=https://sts.test/", "Email=ann@example.org" }, native.Claims[(IntPtr)identity]);
                // Editing the value after signing breaks the digest, so validation of the altered
                // token returns false.
                Assert.False(new Bentley.GeneralClaimsIdentityProvider().ValidateSecurityToken(token.Replace("ann@", "eve@"), native.NewIdentity()));
            }
        }

        [Fact]
        public void TheBuilderMakesNativeIdentitiesThatTheCollectionLists()
        {
            using (var native = new NativeModule())
            {
                // The builder obtains a native identity from the factory's create slot and wraps
                // it; the cast shows the wrapper is a ClaimStore.
                var store = (Bentley.ClaimStore)new Bentley.ClaimsIdentityBuilder(native.NewFactory()).CreateClaimsIdentityWrapper();
                IntPtr identity = (IntPtr)store.GetWrappedClaimsIdentity();
                store.AddClaim("Name", "Ann");
                new Bentley.ClaimStoreCollection(native.NewList()).Add(store);
                // Adding the store to the collection passes the same native pointer to the list,
                // and disposing the wrapper destroys that identity exactly once.
                store.Dispose();

                Assert.Equal(new[] { "Name=Ann" }, native.Claims[identity]);
                Assert.Equal(new[] { identity }, native.Listed);
                Assert.Equal(new[] { identity }, native.Destroyed);
            }
        }

        [Fact]
        public void TheTypeResolverPicksTheProviderOfATrustedIssuer()
        {
            var resolver = new Bentley.ClaimsIdentityProviderTypeResolver();

            // The resolver accepts either an issuer name or a whole token from that issuer; a name
            // not in trustedIssuers gives null.
            Assert.IsType<Bentley.GeneralClaimsIdentityProvider>(resolver.GetClaimsIdentityProviderTypeFromIssuer("https://sts.test/"));
            Assert.IsType<Bentley.GeneralClaimsIdentityProvider>(resolver.GetClaimsIdentityProviderType(Sts.Issue("user-1")));
            Assert.Null(resolver.GetClaimsIdentityProviderTypeFromIssuer("https://other.test/"));
        }
    }
}
