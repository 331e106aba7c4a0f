/*
 * Exposes fixed feature identifiers as GUID properties; each getter parses its literal and returns
 * a new Guid value on every read.
 */
namespace Bentley.CONNECT
{
  using System;

  public static class KnownFeatures
  {
    public static Guid ProjectDashboards { get { return new Guid("{ccc659eb-47d6-4b86-868b-7195550d92b5}"); } }
    public static Guid Transmittals20 { get { return new Guid("{5f928b2c-cd00-40ca-b970-76c11b7ace6b}"); } }
    public static Guid ProjectSharingServices { get { return new Guid("{14278adc-146c-490e-9dab-806e517de635}"); } }
    public static Guid AuditTrailSubscription { get { return new Guid("{d53d2713-c2e4-4e51-8a9b-51c8ce7e9d2c}"); } }
  }
}
