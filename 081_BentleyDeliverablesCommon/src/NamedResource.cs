/*
 * Stores the id, name and description of a resource after checking the constructor arguments. A
 * null exception handler or a null name makes the constructor throw an ArgumentException, and the
 * id and name checks are also passed to the handler's LogAndThrow.
 */
using System;

using Bentley.Deliverables.Common.Exceptions;

namespace Bentley.Deliverables.Common {
    /// <summary>    A ProjectWise resource.</summary>
    public class NamedResource {
        int id;
        string name;
        string description;

        /// <summary>    Constructor.</summary>
        ///
        /// <param name="exceptionHandler">    The exception handler.</param>
        /// <param name="resourceId">          The resource identifier.</param>
        /// <param name="resourceName">        Name of the resource.</param>
        public NamedResource(IExceptionHandler exceptionHandler, int resourceId, string resourceName, string resourceDescription) {

            // The handler has to be checked first because the next two calls go through it.
            if (exceptionHandler == null) {
                throw new ArgumentException("Invalid parameter value", "exceptionHandler");
            }

            exceptionHandler.LogAndThrow(resourceId != 0, "Invalid argument", "resourceId");
            exceptionHandler.LogAndThrow(resourceName != null, "Invalid argument", "resourceName");            

            if (resourceName == null) {
                throw new ArgumentException("Invalid argument", "resourceName");
            }
            else
            {               
                // The description is stored without any check, so it may be null.
                id = resourceId;
                name = resourceName;
                description = resourceDescription;
            }
        }
    }
}
