/*
 * A partial AuditTrail bound to one Datasource: it unregisters audit object types through the
 * native API, throwing PwException when the call returns zero, and forwards typed record creation
 * to an int-based overload.
 */
using System;
using static ProjectWise.NativeMethods;

namespace ProjectWise
{
    public partial class AuditTrail
    {
        private readonly Datasource ds;

        internal AuditTrail(Datasource datasource)
        {
            ds = datasource;
        }

        public void UnregisterAuditTrailObjectType(int actionId)
        {
            unsafe
            {
                if (0 == aaApi_UnregisterAuditTrailObjectType(actionId))
                {
                    throw new PwException();
                }
            }
        }
        
        /// <summary>
        /// Casts the action enum to its int value and delegates to the overload taking an int
        /// action id.
        /// </summary>
        public void CreateAuditTrailRecord(Audit.AuditTrailType objectType, Guid objectGuid, Audit.AuditTrailActions actionId, string comment, int param1, int param2, string stringParam, Guid? guidParam)
        {
            CreateAuditTrailRecord(objectType, objectGuid, (int)actionId, comment, param1, param2, stringParam, guidParam);
        }
    }
}
