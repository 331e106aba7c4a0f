/*
 * Identifies an ECEvent by a fixed application string and event code.
 */
using System.Diagnostics;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    public class ClassFactoryLoadedEvent : ECSystem.Extensibility.ECEvent
        {
        public const string APPLICATION = "Bentley.ECOM.ProjectWiseProvider.ClassFactoryLoadedEvent";

        public const int LOADING = 0;
        public const int LOADED = 1;

        public override string Application
            {
            [DebuggerStepThrough]
            get
                {
                return APPLICATION;
                }
            }

        public override int EventCode
            {
            [DebuggerStepThrough]
            get
                {
                // EventCode returns LOADED whatever the state, so LOADING is not reported through
                // this property.
                return LOADED;
                }
            }
        }
    }
