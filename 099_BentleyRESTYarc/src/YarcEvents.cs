using System;
using System.Threading.Tasks;
using Yarc.Events;

namespace Bentley.REST.Yarc
{
    public class YarcEvents
    {
        /// <summary>
        /// Called whenever there is a request about to be made.
        /// </summary>
        public Func<HandleBeforeRequestEventContext, Task> OnBeforeRequest { get; set; } = (context) => { return Task.CompletedTask; };
    }
}
